' Defines view-model and data-holder types for places, people, phone numbers and state withholding
' amounts. StateOrProvinceInfo is built from a lookup row, and PersonVM composes display names
' from its name parts. Every overridden base operation in these view models throws
' NotImplementedException, so only their properties and constructors can be used.
' StateWithheldInfo inherits nothing and only holds text values.
Imports LanraNix.TaxSoftware.Enums

''' <summary>
''' Copies five fields from a lookup row. Code is taken from the row's StateOrProvinceCode, and the
''' copy does not follow later changes to the row.
''' </summary>
Public Class StateOrProvinceInfo
    Inherits _BaseVM

    Public Property Id As Integer
    Public Property CountryCode As String
    Public Property IrsStateCode As String
    Public Property Code As String
    Public Property Name As String

    Public Sub New(ByVal item As Model.lkupStateOrProvince)
        ' A missing row is rejected at once with an explicit message, instead of failing later on
        ' a property read.
        If item Is Nothing Then
            Throw New NullReferenceException("StateOrProvince item is not set.")
        End If

        Id = item.Id
        CountryCode = item.CountryCode
        IrsStateCode = item.IrsStateCode
        Code = item.StateOrProvinceCode
        Name = item.Name
    End Sub

    ''' <summary>
    ''' Callers must not call any of these operations, because each one throws.
    ''' </summary>
    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Throw New NotImplementedException()
    End Function

    Public Overrides Function CancelEdit() As String
        Throw New NotImplementedException
    End Function

    Public Overrides Function Add() As String
        Throw New NotImplementedException
    End Function

    Public Overrides Function Delete() As String
        Throw New NotImplementedException
    End Function

    Public Overrides Function GetData() As String
        Throw New NotImplementedException
    End Function

    Public Overrides Function GetData(id As Integer) As String
        Throw New NotImplementedException
    End Function

    Public Overrides Function Update() As Dictionary(Of String, String)
        Throw New NotImplementedException
    End Function
End Class

Public Class PersonVM
    Inherits BaseBusinessEntityVm

    Public Property TaxIdentification As TaxIdentificationType
    Public Property NameLast As String
    Public Property NameFirst As String
    Public Property NameMiddle As String
    Public Property NameTitle As String
    Public Property NameSuffix As String
    ''' <summary>
    ''' The four parts are always joined by single spaces, even when a part is empty. For example,
    ''' "Ann", Nothing, "Lee", Nothing gives "Ann  Lee " with a double space and a trailing space.
    ''' </summary>
    Public ReadOnly Property FullName As String
        Get
            Return String.Format("{0} {1} {2} {3}", NameFirst, NameMiddle, NameLast, NameSuffix)
        End Get
    End Property
    Public ReadOnly Property FullNameWithMiddleInitial As String
        Get
            ' The middle name is cut to its first letter and gets a leading space only when
            ' present. For example, "Ann", "Marie", "Lee", "Jr" gives "Ann M Lee Jr". With no
            ' middle name the result starts "Ann Lee".
            Return String.Format("{0}{1} {2} {3}", NameFirst, If(Not String.IsNullOrEmpty(NameMiddle), " " & NameMiddle.Substring(0, 1), String.Empty), NameLast, NameSuffix)
        End Get
    End Property


    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetIrsForms() As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function CancelEdit() As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetData(PersonId As Integer) As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Update() As Dictionary(Of String, String)
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Add() As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Delete() As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function GetData() As String
        Throw New NotImplementedException()
    End Function
End Class

''' <summary>
''' Holds a phone number as text together with its PhoneType. As with the other view models here,
''' its overridden operations all throw.
''' </summary>
Public Class PhoneNumberVM
    Inherits _BaseVM

    Public Property Number As String
    Public Property PhoneType As PhoneType

    Public Sub New()
    End Sub

    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Throw New NotImplementedException()
    End Function

    Public Overrides Function CancelEdit() As String
        Throw New NotImplementedException
    End Function

    Public Overrides Function Add() As String
        Throw New NotImplementedException
    End Function

    Public Overrides Function Delete() As String
        Throw New NotImplementedException
    End Function

    Public Overrides Function GetData() As String
        Throw New NotImplementedException
    End Function

    Public Overrides Function GetData(id As Integer) As String
        Throw New NotImplementedException
    End Function

    Public Overrides Function Update() As Dictionary(Of String, String)
        Throw New NotImplementedException
    End Function
End Class

''' <summary>
''' Plain holder with two numbered slots, 1 and 2. Each slot pairs a state code, a payer state code,
''' an income amount and a withheld amount, all stored as text with no validation.
''' </summary>
Public Class StateWithheldInfo
    Public Property StateCode1 As String
    Public Property StateCode2 As String
    Public Property PayerStateCode1 As String
    Public Property PayerStateCode2 As String
    Public Property StateIncome1 As String
    Public Property StateIncome2 As String
    Public Property StateTaxWithheld1 As String
    Public Property StateTaxWithheld2 As String

    Public Sub New()
    End Sub
End Class
