' Maps query results into typed lists and runs lookups against the SQLite database. DataAccess
' sends every query through DbUtils.ExecuteSqLiteDataset and uses only the first table of the
' result, with query text taken from QueryBuilder members with bound parameters or assembled
' inline. Rows become objects by reflection: GetItem copies column values into same-named
' properties as they are, while BindList converts each value through GetValue before setting a
' same-named field. The existence checks and ID lookups catch every exception and return False or
' an empty string, whereas the list methods let exceptions reach the caller.
Imports System.Data.Common
Imports System.Reflection
Imports LanraNix.TaxSoftware.Enums

Public Class Base
    ''' <summary>
    ''' Returns a fixed absolute file path that does not follow CurrentDbPath; Version=3 is the
    ''' SQLite connection-string key for the version 3 file format.
    ''' </summary>
    Public Shared ReadOnly Property DbModelConnString() As String
        Get
            Return "data source=C:\Repos\taxsoftware2026\Main\TaxSoftware-2026\LanraNix.TaxSoftware.View\bin\Debug\net8.0-windows10.0.17763.0\Database\DataFile\TaxSoftware_2026.db;Version=3;"
        End Get
    End Property
    ''' <summary>
    ''' Built on each read, so a new BaseVm.CurrentDbPath is used by the next query.
    ''' </summary>
    Public Shared ReadOnly Property DataConnString() As String
        Get
            Return "Data source=" + BaseVm.CurrentDbPath
        End Get
    End Property
End Class

Public Class DataAccess

    ''' <summary>
    ''' Convert a DataTable to List(Of T)
    ''' </summary>
    Public Shared Function ConvertDataTableToList(Of T)(ByVal dt As DataTable) As List(Of T)
        ' One item per row, in row order; an empty table gives an empty list, and the first
        ' failing row aborts the whole conversion.
        Dim list As New List(Of T)()
        For Each row As DataRow In dt.Rows
            Dim item As T = GetItem(Of T)(row)
            list.Add(item)
        Next
        Return list
    End Function
    Public Shared Function ConvertIntegertoList(Of T)(ByVal dt As DataTable) As List(Of Integer)
        Dim list As New List(Of Integer)()
        For Each row As DataRow In dt.Rows
            ' Only the first column is read, and GetValue turns text that does not parse as an
            ' Integer into 0: "12" gives 12, while "1.5" and "abc" both give 0.
            Dim item As Integer = CInt(GetValue(row(0), GetType(Integer)))
            list.Add(item)
        Next
        Return list
    End Function
    ''' <summary>
    ''' Copies each column into the public property with exactly the same name. Columns with no
    ''' matching property, and properties with no matching column, are left alone. An exception, such
    ''' as a value that cannot be assigned to its property, goes on to the caller.
    ''' </summary>
    Private Shared Function GetItem(Of T)(ByVal dr As DataRow) As T
        Try
            Dim temp As Type = GetType(T)
            ' T needs a public parameterless constructor; without one, this throws.
            Dim obj As T = Activator.CreateInstance(Of T)()

            For Each column As DataColumn In dr.Table.Columns
                For Each pro As PropertyInfo In temp.GetProperties()
                    If pro.Name = column.ColumnName Then
                        ' The raw column value is assigned without passing through GetValue, so
                        ' its runtime type must already fit the property type, unlike in BindList.
                        pro.SetValue(obj, dr(column.ColumnName), Nothing)
                    End If
                Next
            Next
            Return obj
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Fills public fields rather than properties, and the New constraint guarantees a
    ''' parameterless constructor. For each field the first column with the same name wins because
    ''' of Exit For; a field whose type GetValue does not handle receives Nothing, and a field with
    ''' no matching column keeps its initial value.
    ''' </summary>
    Public Shared Function BindList(Of T As New)(ByVal dt As DataTable) As List(Of T)
        Dim fields As FieldInfo() = GetType(T).GetFields()
        Dim lst As List(Of T) = New List(Of T)()
        For Each dr As DataRow In dt.Rows
            Dim ob As T = New T()
            For Each fieldInfo As FieldInfo In fields
                For Each column As DataColumn In dt.Columns
                    If fieldInfo.Name = column.ColumnName Then
                        Dim value As Object = GetValue(dr(column.ColumnName), fieldInfo.FieldType)
                        fieldInfo.SetValue(ob, value)
                        Exit For
                    End If
                Next
            Next

            lst.Add(ob)
        Next

        Return lst
    End Function

    ''' <summary>
    ''' Strings, Booleans, dates and the listed integer and floating types get converted values.
    ''' SByte gets the raw value unchanged. Every other type, and any exception, gives Nothing.
    ''' </summary>
    Private Shared Function GetValue(ob As Object, targetType As Type) As Object
        ' Each numeric branch turns the value into text with & "" and then calls TryParse, so text
        ' that fails to parse yields zero rather than an error; parsing follows the current
        ' culture's number and date formats.
        Try
            If targetType Is Nothing Then
                Return Nothing
            ElseIf targetType = GetType(String) Then
                Return ob & ""
            ElseIf targetType = GetType(Integer) Then
                Dim output As Integer = 0
                Integer.TryParse(ob & "", output)
                Return output
            ElseIf targetType = GetType(Short) Then
                Dim output As Short = 0
                Short.TryParse(ob & "", output)
                Return output
            ElseIf targetType = GetType(Long) Then
                Dim output As Long = 0
                Long.TryParse(ob & "", output)
                Return output
            ElseIf targetType = GetType(UShort) Then
                Dim output As UShort = 0
                UShort.TryParse(ob & "", output)
                Return output
            ElseIf targetType = GetType(UInteger) Then
                Dim output As UInteger = 0
                UInteger.TryParse(ob & "", output)
                Return output
            ElseIf targetType = GetType(ULong) Then
                Dim output As ULong = 0
                ULong.TryParse(ob & "", output)
                Return output
            ElseIf targetType = GetType(Double) Then
                Dim output As Double = 0.0
                Double.TryParse(ob & "", output)
                Return output
            ElseIf targetType = GetType(DateTime) Then
                If TypeOf ob Is DateTime Then Return ob
                Dim output As DateTime = DateTime.MinValue
                DateTime.TryParse(ob & "", output)
                Return output
            ElseIf targetType = GetType(Boolean) Then
                Dim output As Boolean = False
                ' Boolean text is tried first, then any whole number: "True" gives True, "2" and
                ' "-1" give True, "0" gives False, and "yes" or "1.0" fail both parses and give
                ' False.
                If Not Boolean.TryParse(ob & "", output) Then
                    Dim number As Long = 0
                    If Long.TryParse(ob & "", number) Then output = (number <> 0)
                End If
                Return output
            ElseIf targetType = GetType([Decimal]) Then
                Dim output As Decimal = 0D
                Decimal.TryParse(ob & "", output)
                Return output
            ElseIf targetType = GetType([Single]) Then
                Dim output As Single = 0.0F
                Single.TryParse(ob & "", output)
                Return output
            ElseIf targetType = GetType([Byte]) Then
                Dim output As Byte = 0
                Byte.TryParse(ob & "", output)
                Return output
            ElseIf targetType = GetType(SByte) Then
                Return ob
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Checking the country existed in database
    ''' </summary>
    ''' <param name="countryCode">Country Code</param>
    Public Shared Function ACACountryExisted(ByVal countryCode As String) As Boolean
        Try

            Dim params(1) As SQLite.SQLiteParameter
            params(0) = New SQLite.SQLiteParameter("@CountryCode", countryCode)

            Dim dt As DataTable
            ' Any returned row counts as found; zero rows and any exception both give False, so a
            ' caller cannot tell an unknown code from a failed query.
            dt = LanraNix.Utilities.DbUtils.ExecuteSqLiteDataset(Base.DataConnString, LanraNix.Utilities.QueryBuilder.GetAcaCountryName, params).Tables(0)
            If dt.Rows.Count > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checking the state existed in database
    ''' </summary>
    ''' <param name="stateCode">State Code</param>
    Public Shared Function StateExisted(ByVal stateCode As String) As Boolean
        Try

            Dim params(1) As SQLite.SQLiteParameter
            params(0) = New SQLite.SQLiteParameter("@StateCode", stateCode)

            Dim dt As DataTable
            ' Same pattern as ACACountryExisted, binding @StateCode to the query from
            ' QueryBuilder.GetUSstateRecordByCode.
            dt = LanraNix.Utilities.DbUtils.ExecuteSqLiteDataset(Base.DataConnString, LanraNix.Utilities.QueryBuilder.GetUSstateRecordByCode, params).Tables(0)
            If dt.Rows.Count > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Unlike the existence checks, the list methods have no Try block, so a query failure reaches
    ''' the caller.
    ''' </summary>
    Public Shared Function CountryList() As DataTable
        Dim dt As DataSet = LanraNix.Utilities.DbUtils.ExecuteSqLiteDataset(Base.DataConnString, LanraNix.Utilities.QueryBuilder.GetCountryList)
        Return dt.Tables(0)
    End Function

    Public Shared Function IRSCountryList() As DataTable
        Dim dt As DataSet = LanraNix.Utilities.DbUtils.ExecuteSqLiteDataset(Base.DataConnString, LanraNix.Utilities.QueryBuilder.GetIRSCountryList)
        Return dt.Tables(0)
    End Function

    Public Shared Function StateProvinceList() As DataTable
        Dim dt As DataSet = LanraNix.Utilities.DbUtils.ExecuteSqLiteDataset(Base.DataConnString, LanraNix.Utilities.QueryBuilder.GetStateProvinceList)
        Return dt.Tables(0)
    End Function

    Public Shared Function USStateList() As DataTable
        Dim dt As DataSet = LanraNix.Utilities.DbUtils.ExecuteSqLiteDataset(Base.DataConnString, LanraNix.Utilities.QueryBuilder.GetStateListOfUS)
        Return dt.Tables(0)
    End Function

    Public Shared Function CanadaProvinceList() As DataTable
        Dim dt As DataSet = LanraNix.Utilities.DbUtils.ExecuteSqLiteDataset(Base.DataConnString, LanraNix.Utilities.QueryBuilder.GetCanadaProvinceList)
        Return dt.Tables(0)
    End Function


    Public Shared Function GetMaxTransaction(ByVal form As String, ByVal id As Integer) As String
        Try
            ' The form argument is inserted as the table name and id as the RecipientId filter;
            ' ordering by Id descending makes the first row the one with the highest Id, so rows
            ' with Id 3 and 7 give the ClientId of row 7.
            Dim sql As String = "SELECT * FROM " & form & " WHERE " & form & ".RecipientId = " & id
            sql = sql & " Order By " & form & ".Id DESC;"
            Dim ds As DataSet = LanraNix.Utilities.DbUtils.ExecuteSqLiteDataset(Base.DataConnString, sql, Nothing)

            If ds.Tables(0).Rows.Count > 0 Then
                ' A null ClientId makes Field(Of String) return Nothing, and calling ToString on
                ' it throws, which the Catch turns into the same empty string as no rows.
                Return (From r In ds.Tables(0)
                        Select r.Field(Of String)("ClientId")).FirstOrDefault.ToString
            Else
                Return String.Empty
            End If

        Catch ex As Exception
            Return String.Empty
        End Try
    End Function
    Public Shared Function GetNewlyCreatedID(ByVal firstname As String,
                                             ByVal lastname As String,
                                             ByVal name2 As String,
                                             ByVal taxid As String) As String
        Try
            ' Doubling each single quote keeps the value inside its quoted SQL literal: a'b
            ' becomes a''b, which SQLite reads back as a'b.
            firstname = Replace(firstname, "'", "''")
            lastname = Replace(lastname, "'", "''")
            name2 = Replace(name2, "'", "''")
            taxid = Replace(taxid, "'", "''")

            ' All four columns must match exactly; the literal spans a line break, which SQLite
            ' treats as whitespace. With no ORDER BY, when several rows match, the first row
            ' returned supplies the Id.
            Dim sql As String = "Select Id FROM BusinessEntity WHERE PersNameFirst = '" & firstname & "' AND PersNameLast = '" & lastname & "' 
                                                        AND EntityName2 = '" & name2 & "' AND TaxId = '" & taxid & "';"
            Dim ds As DataSet = LanraNix.Utilities.DbUtils.ExecuteSqLiteDataset(Base.DataConnString, sql, Nothing)

            If ds.Tables(0).Rows.Count > 0 Then
                ' An Id that CInt cannot convert throws and is caught, giving the same empty
                ' string as no match.
                Return CInt(ds.Tables(0)(0)("Id")).ToString
            Else
                Return String.Empty
            End If
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

End Class
