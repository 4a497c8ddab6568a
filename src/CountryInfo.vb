''' <summary>
''' Holds a country's Id, Code and Name, copied from a country lookup record, as a view model
''' derived from _BaseVM. It can be built empty, with properties set afterwards, or from a record.
''' Only the properties carry data here.
''' </summary>
Public Class CountryInfo
    Inherits _BaseVM

    Public Property Id() As Int32

    Public Property Code() As String

    Public Property Name() As String

    ''' <summary>
    ''' Leaves Id at 0 and Code and Name as Nothing; callers must fill them.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal item As LanraNix.TaxSoftware.Model.lkupCountry)

        ' A missing record is rejected before any property is set, so no partly filled instance
        ' results; it surfaces as a NullReferenceException carrying this message.
        If item Is Nothing Then
            Throw New NullReferenceException("Item for CountryInfo is not set to an instance of an object.")
        End If

        With Me
            .Id = item.Id
            .Code = item.Code
            .Name = item.Name
        End With
    End Sub

    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Throw New System.NotImplementedException()
    End Function

    Public Overrides Function CancelEdit() As String
        Throw New System.NotImplementedException()
    End Function

    Public Overrides Function Add() As String
        Throw New System.NotImplementedException()
    End Function

    Public Overrides Function Delete() As String
        Throw New System.NotImplementedException()
    End Function

    Public Overrides Function Update() As Dictionary(Of String, String)
        Throw New System.NotImplementedException()
    End Function

    Public Overrides Function GetData(ByVal id As Integer) As String
        Throw New System.NotImplementedException()
    End Function

    Public Overrides Function GetData() As String
        Throw New System.NotImplementedException()
    End Function
End Class
