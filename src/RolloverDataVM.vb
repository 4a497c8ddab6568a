' Imports last year's payer, recipient and e-file account data from a password-protected Access
' database into the current SQL database, and records the state of the import prompt in the
' Setting table. CheckLastYearDataImport finds the old data path in VB registry settings and
' decides whether to offer the import. The Link methods fill the shared tables DtPayers,
' DtRecipients and DtEfile, and ArrangeColumns normalizes them. The Create methods then write
' BusinessEntity, Filer and Recipient rows. During an import, BusinessEntity.Description holds the
' Access CompanyId so payers and their recipients can be joined, and it is blanked afterward.
Imports LanraNix.Utilities
Imports System.IO
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.TaxSoftware.Model
Imports System.IO.Directory
Imports System.Data.SqlClient
Imports LanraNix.TaxSoftware.ExcelConvertor
Imports System.Data.OleDb
Imports System.Configuration
Public Class RolloverDataVM
    Inherits BaseFormPopup

    ''' <summary>
    ''' Each instance gets its own MdiHostVM. Every raw SQL read (GetDetails) and write
    ''' (UpdateDetails) in this class, and the registration check, go through it.
    ''' </summary>
    Private Property CurrMdiHostVm As New MdiHostVM

    Protected Property CountOfPayers As Int32
    Protected Property CountOfRecipients As Int32
    ''' <summary>
    ''' These three values are the application names passed to GetSetting when looking up the old
    ''' data path. The one that supplies the path is also written to Setting.SoftwareTitle, which
    ''' records where the path came from.
    ''' </summary>
    Protected Property PriorYearAca As String = "ACA for 2016"
    Protected Property PriorYearTfp As String = "TFP for 2016"
    Protected Property PriorYearLsl As String = "LaserLink for 2016"

    Public Function GetPayerData(ByVal accessFileLocation As String, ByRef accessPayerData As DataTable) As String

    End Function
    Public Function GetRecipientData(ByVal accessFileLocation As String, ByRef accessRecipientData As DataTable) As String

    End Function
    Public Function GetEfileAccountData(ByVal accessFileLocation As String, ByRef accessAccountData As DataTable) As String

    End Function

    Public Overrides Sub GetPayerList()

    End Sub

    ''' <summary>
    ''' Reads the Setting row with SoftwareId 1. It returns the trimmed directory when one is stored
    ''' and Status is not Multiple, "Not Found" when no directory is stored and the title is still
    ''' the NoName placeholder, and an empty string otherwise. Rows(0) needs that row to exist; with
    ''' no row the indexer throws.
    ''' </summary>
    Public Overrides Function DisplayPriorYearLocation() As String
        Dim rtnValue As String
        Dim SoftwareTitle As String = String.Empty
        Dim PriorVersion_DirectoryName As String = String.Empty
        Dim Status As String = String.Empty
        rtnValue = String.Empty
        Dim sqlQuery As String
        sqlQuery = "SELECT SoftwareTitle, PriorVersion_DirectoryName, Status from Setting WHERE SoftwareId = 1"
        Dim dtAppSetting As DataTable = CurrMdiHostVm.GetDetails(sqlQuery)
        SoftwareTitle = dtAppSetting.Rows(0).Item("SoftwareTitle").ToString()
        PriorVersion_DirectoryName = dtAppSetting.Rows(0).Item("PriorVersion_DirectoryName").ToString()
        Status = dtAppSetting.Rows(0).Item("Status").ToString()
        If Trim(PriorVersion_DirectoryName) <> "" AndAlso Status <> "Multiple" Then
            rtnValue = Trim(PriorVersion_DirectoryName)
        End If
        ' The two tests are independent. With a blank directory and a real title, neither applies
        ' and the result stays empty.
        If Trim(PriorVersion_DirectoryName) = String.Empty AndAlso SoftwareTitle = "NoName" Then
            rtnValue = "Not Found"
        End If
        Return rtnValue
    End Function

    ''' <summary>
    ''' Returns one of four things: the prior-year path to offer for import, "Multiple", "NoAction",
    ''' or an empty string when the stored Status matches none of its cases. The path comes from the
    ''' registry entry of the running edition, falling back to the other editions' entries. The
    ''' decision then depends on the Setting row, which is created as a NoName placeholder if
    ''' missing.
    ''' </summary>
    Public Function CheckLastYearDataImport() As String
        Dim rtnValue As String
        Dim PriorPathName As String = String.Empty
        Dim PriorPathNameACA As String = String.Empty
        Dim PriorPathNameTFP As String = String.Empty
        Dim PriorLocation As String = String.Empty
        Dim PriorSoftware As String = String.Empty
        rtnValue = String.Empty
        ' The edition's own registry entry is read only when the host reports application
        ' settings. Otherwise all three paths start empty and the fallbacks below do the reading.
        If CurrMdiHostVm.GetApplicationSettings <> String.Empty Then
            If CurrMdiHostVm.SoftwareVersion = ApplicationPermissionEnum.Ebinder Then
                PriorPathName = GetSetting(PriorYearLsl, "Settings", "dataPath", "")
            ElseIf CurrMdiHostVm.SoftwareVersion = ApplicationPermissionEnum.Tfp Then
                PriorPathNameTFP = GetSetting(PriorYearTfp, "Settings", "dataPath", "")
            ElseIf CurrMdiHostVm.SoftwareVersion = ApplicationPermissionEnum.A1095 Then
                PriorPathNameACA = GetSetting(PriorYearAca, "Settings", "dataPath", "")
            End If
        End If

        ' Ebinder looks in this order: LaserLink entry, then TFP entry, then ACA entry, and
        ' otherwise the NotFound marker.
        If CurrMdiHostVm.SoftwareVersion = ApplicationPermissionEnum.Ebinder Then
            If PriorPathName <> String.Empty Then
                PriorLocation = PriorPathName
                PriorSoftware = PriorYearLsl
            ElseIf PriorPathName = String.Empty Then
                PriorPathNameTFP = GetSetting(PriorYearTfp, "Settings", "dataPath", "")
                ' Only TFP paths go through this substring replacement, here and in the Tfp
                ' branch. LaserLink and ACA paths are used as read.
                PriorPathNameTFP = Replace(PriorPathNameTFP, "2015", "2016")
                PriorLocation = PriorPathNameTFP
                PriorSoftware = PriorYearTfp
            End If
            ' At this point both variables are empty only if neither the LaserLink nor the TFP
            ' registry entry held a path, so ACA is the last source before NotFound.
            If PriorPathName = String.Empty AndAlso PriorPathNameTFP = String.Empty Then
                PriorPathNameACA = GetSetting(PriorYearAca, "Settings", "dataPath", "")
                If PriorPathNameACA <> String.Empty Then
                    PriorLocation = PriorPathNameACA
                    PriorSoftware = PriorYearAca
                Else
                    PriorLocation = "NotFound"
                    PriorSoftware = String.Empty
                End If
            End If
        End If
        ' Tfp looks in this order: TFP entry, then LaserLink entry, then ACA entry.
        If CurrMdiHostVm.SoftwareVersion = ApplicationPermissionEnum.Tfp Then
            If PriorPathNameTFP <> String.Empty Then
                PriorPathNameTFP = Replace(PriorPathNameTFP, "2015", "2016")
                PriorLocation = PriorPathNameTFP
                PriorSoftware = PriorYearTfp
            ElseIf PriorPathNameTFP = String.Empty Then
                ' The LaserLink path is taken even when empty. The check that follows then moves
                ' on to ACA.
                PriorPathName = GetSetting(PriorYearLsl, "Settings", "dataPath", "")
                PriorLocation = PriorPathName
                PriorSoftware = PriorYearLsl
            End If
            If PriorPathName = String.Empty AndAlso PriorPathNameTFP = String.Empty Then
                PriorPathNameACA = GetSetting(PriorYearAca, "Settings", "dataPath", "")
                If PriorPathNameACA <> String.Empty Then
                    PriorLocation = PriorPathNameACA
                    PriorSoftware = PriorYearAca
                Else
                    PriorLocation = "NotFound"
                    PriorSoftware = String.Empty
                End If
            End If
        End If
        ' A1095 has no fallback to the other editions' entries. An edition matching none of the
        ' three branches leaves PriorLocation and PriorSoftware empty. An empty PriorLocation is
        ' not the NotFound marker, so it passes the checks below like a found path.
        If CurrMdiHostVm.SoftwareVersion = ApplicationPermissionEnum.A1095 Then
            If PriorPathNameACA <> String.Empty Then
                PriorLocation = PriorPathNameACA
                PriorSoftware = PriorYearAca
            Else
                PriorLocation = "NotFound"
                PriorSoftware = String.Empty
            End If
        End If
        Dim sqlquery As String
        Dim SoftwareTitle As String = String.Empty
        Dim Status As String = String.Empty
        ' Creates the placeholder row (SoftwareId 1, title NoName, status Not Found) when Settings
        ' is null or has no rows, so the query below has a row to read.
        If Not (_Context.Settings IsNot Nothing AndAlso _Context.Settings.Select(Function(x) x.SoftwareId).ToList.Count > 0) Then
            CreateBlankRecordForPriorYearImport()
        End If
        ' There is no WHERE clause, so only the first returned row is examined. That is the
        ' SoftwareId 1 row when it is the only one.
        sqlquery = "SELECT SoftwareTitle, PriorVersion_DirectoryName, Status from Setting"
        Dim dtAppSetting As DataTable = CurrMdiHostVm.GetDetails(sqlquery)
        SoftwareTitle = dtAppSetting.Rows(0).Item("SoftwareTitle").ToString()
        Status = dtAppSetting.Rows(0).Item("Status").ToString()
        ' The update that replaces the title sits inside the Else. So while the title stays NoName
        ' this method returns NoAction and writes nothing, including on the first call after the
        ' placeholder is created.
        If SoftwareTitle = "NoName" Then
            rtnValue = "NoAction"
        Else
            ' With a blank title, the path is offered unless none was found or the user chose Not
            ' Now. Otherwise the row is marked so the prompt is skipped.
            If SoftwareTitle = String.Empty Then
                If PriorLocation <> "NotFound" AndAlso Status <> "Not Now" Then
                    rtnValue = PriorLocation
                Else
                    UpdateBlankRecordForPriorYearImport()
                    rtnValue = "NoAction"
                End If
            ElseIf Status = "Imported" Then
                rtnValue = "NoAction"
            ElseIf Status = "Multiple" Then
                rtnValue = "Multiple"
            ElseIf Status = "Not Now" Then
                rtnValue = "NoAction"
            ElseIf Trim(Status) = String.Empty Then
                rtnValue = PriorLocation
            End If
            ' Rewrites row 1 with the chosen source and path and blanks Status, so a later call
            ' with the same registry state reaches the blank-Status branch again. Example: Tfp
            ' edition, empty TFP entry, LaserLink entry set. The title becomes the LaserLink name
            ' and the directory becomes the LaserLink path.
            If PriorLocation <> "NotFound" AndAlso Status <> "Not Now" AndAlso Status <> "Imported" AndAlso Status <> "Multiple" Then
                sqlquery = "UPDATE Setting SET SoftwareTitle = '" & SqlText(PriorSoftware) & "', "
                sqlquery &= "PriorVersion_DirectoryName = '" & SqlText(PriorLocation) & "', "
                sqlquery &= "Status = '' "
                sqlquery &= "WHERE SoftwareId = 1"
                CurrMdiHostVm.UpdateDetails(sqlquery)
            End If
        End If
        Return rtnValue
    End Function
    ''' <summary>
    ''' Inserts the NoName placeholder that CheckLastYearDataImport and DisplayPriorYearLocation
    ''' treat as "no prior-year record yet".
    ''' </summary>
    Private Sub CreateBlankRecordForPriorYearImport()
        Dim sqlquery As String
        sqlquery = "INSERT INTO Setting (SoftwareId, SoftwareTitle, PriorVersion_DirectoryName, Status) VALUES ("
        sqlquery &= "1, 'NoName', '', " & "'Not Found'" & ")"
        CurrMdiHostVm.UpdateDetails(sqlquery)
    End Sub
    ''' <summary>
    ''' Applies to every Setting row, since there is no WHERE clause.
    ''' </summary>
    Private Sub UpdateBlankRecordForPriorYearImport()
        Dim sqlquery As String
        sqlquery = "UPDATE Setting SET Status = 'NotFound'"
        CurrMdiHostVm.UpdateDetails(sqlquery)
    End Sub
    ''' <summary>
    ''' Run when the prompt is dismissed. Placeholder rows get Not Found and real ones get Not Now,
    ''' so CheckLastYearDataImport returns NoAction afterward. A non-empty datapath is stored on
    ''' every row; the ByRef argument itself is not changed.
    ''' </summary>
    Public Sub UpdatePriorYearImportWhenExit(Optional ByRef datapath As String = "")
        Dim sqlquery As String
        sqlquery = "UPDATE Setting SET Status = 'Not Found' Where SoftwareTitle = 'NoName'"
        CurrMdiHostVm.UpdateDetails(sqlquery)
        sqlquery = "UPDATE Setting SET Status = 'Not Now' Where SoftwareTitle <> 'NoName'"
        CurrMdiHostVm.UpdateDetails(sqlquery)
        If datapath <> String.Empty Then
            sqlquery = "UPDATE Setting SET PriorVersion_DirectoryName = '" & SqlText(datapath) & "'"
            CurrMdiHostVm.UpdateDetails(sqlquery)
        End If
    End Sub
    ''' <summary>
    ''' True when at least one Filer row exists in the context, counted by projecting FilerEntityId.
    ''' </summary>
    Public Function PayerTableExist() As Boolean
        Dim rtnValue As Boolean = False
        If _Context.Filers.Select(Function(x) x.FilerEntityId).ToList.Count > 0 Then
            rtnValue = True
        Else
            rtnValue = False
        End If
        Return rtnValue
    End Function

    ''' <summary>
    ''' Checks whether a BusinessEntity already matches the Access payer's two names, tax ID and
    ''' office code. The payer is found through a DataTable filter with payerid inserted unquoted,
    ''' so it must be a valid literal for the CompanyId column. If no row matches, indexing with (0)
    ''' throws.
    ''' </summary>
    Public Overrides Function PayerExist(ByVal payerid As String) As Boolean
        Dim rtnValue As Boolean = False
        Dim dataIndex As Int32 = DtPayers.Rows.IndexOf(DtPayers.Select("CompanyId=" & payerid)(0))
        Dim Name As String = Convert.ToString(DtPayers.Rows(dataIndex)("Name"))
        Dim Name2 As String = Convert.ToString(DtPayers.Rows(dataIndex)("Name2"))
        ' Comp_Id is encrypted before comparing because the create methods store
        ' DataEncryption.Encrypt of the tax ID in BusinessEntity.TaxId. A match therefore needs
        ' Encrypt to give the same output for the same input.
        Dim Comp_Id As String = DataEncryption.Encrypt(Convert.ToString(DtPayers.Rows(dataIndex)("Comp_Id")))
        Dim OfficeCode As String = Convert.ToString(DtPayers.Rows(dataIndex)("OfficeCode"))
        'Compare for SSN
        Dim sqlQuery As String
        sqlQuery = "SELECT EntityName1 from BusinessEntity WHERE EntityName1 = '" & SqlText(Name) & "' AND "
        sqlQuery &= "EntityName2 = '" & SqlText(Name2) & "' AND TaxId = '" & SqlText(Comp_Id) & "' AND "
        sqlQuery &= "CompOfficecode = '" & SqlText(OfficeCode) & "'"
        Dim drSearchResult As DataTable = CurrMdiHostVm.GetDetails(sqlQuery)
        If drSearchResult.Rows.Count > 0 Then
            rtnValue = True
        Else
            rtnValue = False
        End If
        Return rtnValue
    End Function

    ''' <summary>
    ''' Fills DtPayers from the Access Company table and returns the row count as text. It returns
    ''' an error message when the table is empty, or whatever rtnValue held once an exception has
    ''' been shown. The adapter opens and closes the Jet connection itself, and Fill adds to
    ''' whatever rows DtPayers already holds.
    ''' </summary>
    Public Overrides Function LinkPreviousPayers(ByRef accessFilelocation As String, ByRef accessPayers As DataTable) As String
        Dim rtnValue As String = String.Empty
        Dim connectionString As String
        Dim accPwd As String = "<ACCESS_DB_PASSWORD>"
        ' The Jet 4.0 OLE DB provider opens the Access file at the given location. The database
        ' password is passed in the connection string.
        connectionString = "Provider = Microsoft.Jet.OLEDB.4.0;Data Source=" & accessFilelocation
        connectionString &= ";Jet OLEDB:Database Password = " & accPwd & ";"
        Dim conn As New OleDbConnection(connectionString)
        Try
            Dim da As New OleDbDataAdapter("Select * FROM Company ORDER BY COMPANYID", conn)
            da.Fill(DtPayers)
            ' An empty Company table is treated as a sign that the chosen file is the wrong
            ' database.
            If DtPayers.Rows.Count = 0 Then
                accessPayers = Nothing
                rtnValue = "This DB file is not a corrrect database."
            End If
            If DtPayers.Rows.Count > 0 Then
                accessPayers = DtPayers
                'To avoid getting again this option, workflow status
                Dim settings As Setting = _Context.Settings.SingleOrDefault(Function(b) b.Status <> "Not Now")
                If settings IsNot Nothing Then
                    settings.Status = "Not Now"
                    _Context.SaveChanges()
                End If
                rtnValue = DtPayers.Rows.Count.ToString()
            End If
        Catch ex As Exception
            MsgBox(ex.Message, , "Import Prior Year Data")
        End Try
        Return rtnValue
    End Function

    ''' <summary>
    ''' Fills DtRecipients from the Access PERSON table, ordered by company and then person. It
    ''' returns the error text when no rows are read, and an empty string on success or after an
    ''' exception has been shown. accessRecipients is left unchanged in both failure cases.
    ''' </summary>
    Public Overrides Function LinkPreviousRecipients(ByVal location As String, ByRef accessRecipients As DataTable) As String
        Dim rtnMessage As String
        Dim connectionString As String
        Dim accPwd As String = "<ACCESS_DB_PASSWORD>"
        connectionString = "Provider = Microsoft.Jet.OLEDB.4.0;Data Source=" & location
        connectionString &= ";Jet OLEDB:Database Password = " & accPwd & ";"
        Dim conn As New OleDbConnection(connectionString)
        Try
            Dim da As New OleDbDataAdapter("Select * FROM PERSON ORDER BY PERSON.COMPANYID, PERSON.PERSID", conn)
            da.Fill(DtRecipients)
            If DtRecipients.Rows.Count = 0 Then
                rtnMessage = "This DB file is not a corrrect database."
                Return rtnMessage
            Else
                accessRecipients = DtRecipients
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        rtnMessage = String.Empty
        Return rtnMessage
    End Function

    ''' <summary>
    ''' Loads the EfileAccount table into DtEfile. It always returns an empty string, so a failure
    ''' shows only as a message box and as DtEfile not gaining rows.
    ''' </summary>
    Public Overrides Function LinkPreviousEfile(location As String, ByRef accessEfile As DataTable) As String
        Dim connectionString As String
        Dim accPwd As String = "<ACCESS_DB_PASSWORD>"
        connectionString = "Provider = Microsoft.Jet.OLEDB.4.0;Data Source=" & location
        connectionString &= ";Jet OLEDB:Database Password = " & accPwd & ";"
        Dim conn As New OleDbConnection(connectionString)
        Try
            Dim da As New OleDbDataAdapter("Select * FROM EfileAccount", conn)
            da.Fill(DtEfile)
            accessEfile = DtEfile
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
        Return String.Empty
    End Function

    ''' <summary>
    ''' Builds DtRecipientsPerPayer from the DtRecipients rows whose CompanyId equals payerId.
    ''' CreateBusinessEntityRecipientsOfOnePayer works from that table.
    ''' </summary>
    Public Overrides Function ListOfRecipientsPerPayer(payerId As String, ByRef accessRecipientList As DataTable) As String
        Dim strExpression As String
        strExpression = "CompanyId=" & payerId
        Dim foundRecipients() As DataRow
        foundRecipients = DtRecipients.Select(strExpression)
        ' CopyToDataTable throws on an empty sequence. With no matches, an empty Clone keeps the
        ' column schema instead.
        If foundRecipients.Length > 0 Then
            DtRecipientsPerPayer = foundRecipients.CopyToDataTable
        Else
            DtRecipientsPerPayer = DtRecipients.Clone()
        End If
        accessRecipientList = DtRecipientsPerPayer
    End Function

    ''' <summary>
    ''' Normalizes the loaded Access tables in place before any Create method reads them. Payer
    ''' ZIPs, tax IDs and a display column come first, then recipient state and postal fields. The
    ''' Finally block runs on success and failure alike.
    ''' </summary>
    Public Overrides Function ArrangeColumns() As String
        Try
            ' This guard lets the method run again on the same DtPayers without a duplicate-column
            ' error.
            If DtPayers.Columns.Contains("TaxIdAndName") = False Then
                Dim dtcTaxIdAndName As New DataColumn
                dtcTaxIdAndName.DataType = GetType(String)
                dtcTaxIdAndName.ColumnName = "TaxIdAndName"
                DtPayers.Columns.Add(dtcTaxIdAndName)
            End If
            Dim zip As String
            Dim taxID As String
            Dim Name1 As String
            Dim Name2 As String
            Dim TaxIdAndName As String
            For i As Int32 = 0 To DtPayers.Rows.Count - 1
                If DtPayers.Rows(i).Item("ZIP").ToString <> String.Empty Then
                    zip = DtPayers.Rows(i).Item("ZIP").ToString
                    ' Once a value ends with a hyphen, Replace strips every hyphen, not just the
                    ' last. For example, 12345- gives 12345 and 12345-6789- gives 123456789. A
                    ' value like 12345-6789 with no trailing hyphen is left alone.
                    If StringUtil.GetRight(zip, 1) = "-" Then
                        zip = Replace(zip, "-", "")
                    End If
                    DtPayers.Rows(i).Item("ZIP") = zip
                End If
                ' A non-empty E_SSN overwrites COMP_ID and is then blanked, so later code reads
                ' the tax ID only from COMP_ID.
                If DtPayers.Rows(i).Item("E_SSN").ToString <> String.Empty Then
                    DtPayers.Rows(i).Item("COMP_ID") = DtPayers.Rows(i).Item("E_SSN")
                    DtPayers.Rows(i).Item("E_SSN") = String.Empty
                End If
                taxID = DtPayers.Rows(i).Item("COMP_ID").ToString
                Name1 = DtPayers.Rows(i).Item("NAME").ToString
                Name2 = DtPayers.Rows(i).Item("NAME2").ToString
                ' The padding aligns the names. A 10-character tax ID plus 4 spaces and an
                ' 11-character one plus 3 spaces both put Name1 at character 15.
                If taxID.Length = 10 Then
                    TaxIdAndName = taxID & "    " & Name1 & "  " & Name2
                Else
                    TaxIdAndName = taxID & "   " & Name1 & "  " & Name2
                End If
                DtPayers.Rows(i).Item("TaxIdAndName") = TaxIdAndName
            Next
            Threading.Thread.Sleep(100)
            For i As Int32 = 0 To DtRecipients.Rows.Count - 1
                ' A non-empty PROVINCE moves into STATE and is cleared, because the recipient
                ' create methods read only STATE.
                If DtRecipients.Rows(i).Item("PROVINCE").ToString <> String.Empty Then
                    DtRecipients.Rows(i).Item("STATE") = DtRecipients.Rows(i).Item("PROVINCE")
                    DtRecipients.Rows(i).Item("PROVINCE") = String.Empty
                End If
                If DtRecipients.Rows(i).Item("ZIP").ToString <> String.Empty Then
                    zip = DtRecipients.Rows(i).Item("ZIP").ToString
                    If StringUtil.GetRight(zip, 1) = "-" Then
                        zip = Replace(zip, "-", "")
                    End If
                    DtRecipients.Rows(i).Item("ZIP") = zip
                End If
                ' This runs after the ZIP cleanup, so a POSTALCODE copied into ZIP keeps any
                ' hyphens.
                If DtRecipients.Rows(i).Item("POSTALCODE").ToString <> String.Empty Then
                    DtRecipients.Rows(i).Item("ZIP") = DtRecipients.Rows(i).Item("POSTALCODE")
                    DtRecipients.Rows(i).Item("POSTALCODE") = String.Empty
                End If
            Next
        Catch ex As Exception
            MsgBox(ex.Message, , "Arrange Columns")
        Finally
            ' Every Setting row not already Imported becomes Not Now, whether or not normalization
            ' succeeded, so the import prompt is not offered again.
            Dim sqlQuery As String
            sqlQuery = "UPDATE Setting SET Status = 'Not Now' "
            sqlQuery &= "WHERE Status <> 'Imported'"
            CurrMdiHostVm.UpdateDetails(sqlQuery)
        End Try

    End Function

    ''' <summary>
    ''' Blanks Description on every BusinessEntity row. The create methods use Description to carry
    ''' the Access CompanyId while linking payers, filers and recipients. Leftover values would let
    ''' those Description lookups match rows from an earlier import.
    ''' </summary>
    Public Overrides Sub ResetBusinessEntityDescription()
        Dim sqlQuery As String
        sqlQuery = "UPDATE BusinessEntity SET Description = ''"
        CurrMdiHostVm.UpdateDetails(sqlQuery)
    End Sub

    ''' <summary>
    ''' Imports one Access payer. It inserts a type C BusinessEntity whose Description holds the
    ''' payer's CompanyId, then a Filer row pointing at it. The Description is left in place because
    ''' CreateBusinessEntityRecipientsOfOnePayer finds this filer through it.
    ''' </summary>
    Public Overrides Function CreateBusinessEntitySinglePayer(ByRef payerid As String) As Boolean
        If payerid = String.Empty Then
            CreateBusinessEntitySinglePayer = False
        End If
        Dim sCommand As SqlCommand
        Dim SQL As String
        Dim dataIndex As Int32 = DtPayers.Rows.IndexOf(DtPayers.Select("CompanyId=" & payerid)(0))
        Try
            _Context.Database.Connection.Open()
            'Mandatory
            Dim _EntityName1 As String = Convert.ToString(DtPayers.Rows(dataIndex)("Name"))
            Dim _EntityName2 As String = Convert.ToString(DtPayers.Rows(dataIndex)("Name2"))
            Dim _EntityType As String = "C"
            Dim _TaxId As String = Convert.ToString(DtPayers.Rows(dataIndex)("COMP_ID"))
            Dim _Description As String = Convert.ToString(DtPayers.Rows(dataIndex)("CompanyId"))
            'Optional
            Dim _AddressStreetLine1 As String = Convert.ToString(DtPayers.Rows(dataIndex)("ADDRESS1"))
            Dim _AddressStreetLine2 As String = Convert.ToString(DtPayers.Rows(dataIndex)("ADDRESS2"))
            Dim _AddressCity As String = Convert.ToString(DtPayers.Rows(dataIndex)("CITY"))
            Dim _AddressCountryCode As String = Convert.ToString(DtPayers.Rows(dataIndex)("COUNTRYCODE"))
            Dim _AddressStateOrProvince As String
            Dim _AddressPostalCode As String
            ' US payers use STATE and ZIP. Every other country code, blank included, uses PROVINCE
            ' and POSTALCODE.
            If UCase(_AddressCountryCode) = "US" Then
                _AddressStateOrProvince = Convert.ToString(DtPayers.Rows(dataIndex)("STATE"))
                _AddressPostalCode = Convert.ToString(DtPayers.Rows(dataIndex)("ZIP"))
            Else
                _AddressStateOrProvince = Convert.ToString(DtPayers.Rows(dataIndex)("PROVINCE"))
                _AddressPostalCode = Convert.ToString(DtPayers.Rows(dataIndex)("POSTALCODE"))
            End If
            Dim _Phone As String = Convert.ToString(DtPayers.Rows(dataIndex)("TELEPHONE"))
            Dim _Fax As String = Convert.ToString(DtPayers.Rows(dataIndex)("FAX"))
            Dim _CompContactName As String = Convert.ToString(DtPayers.Rows(dataIndex)("CONTACTNAME"))
            Dim _CompContactEmail As String = Convert.ToString(DtPayers.Rows(dataIndex)("Email"))
            Dim _CompKindOfReturn As String = Convert.ToString(DtPayers.Rows(dataIndex)("TYPE"))
            Dim _CompKindOfPayer As String = Convert.ToString(DtPayers.Rows(dataIndex)("KIND"))
            Dim _CompOfficeCode As String = Convert.ToString(DtPayers.Rows(dataIndex)("OFFICECODE"))
            ' The flag is set by length alone: 10 characters gives False, 11 gives True, and
            ' anything else, blank included, leaves it empty. For example, 12-3456789 is 10 long,
            ' so False; 123-45-6789 is 11 long, so True.
            Dim _IsTaxIdSSN As String = String.Empty
            If _TaxId <> String.Empty AndAlso _TaxId.Length = 10 Then
                _IsTaxIdSSN = "False"
            ElseIf _TaxId <> String.Empty AndAlso _TaxId.Length = 11 Then
                _IsTaxIdSSN = "True"
            End If

            'Insert BusinessEntity record
            SQL = "INSERT INTO BusinessEntity (EntityName1, EntityName2, EntityType, Description, AddressStreetLine1, AddressStreetLine2, AddressCity, AddressStateOrProvince, AddressPostalCode, AddressCountryCode, Phone, Fax, TaxId, IsTaxIdSSN" &
                    ", CompOfficeCode, CompContactName, CompContactEmail, CompKindOfPayer, CompKindOfEmployer) " &
                    "VALUES ('" & SqlText(Trim(_EntityName1)) & "', '" & SqlText(Trim(_EntityName2)) & "', '" & _EntityType & "', '" & SqlText(_Description) & "', '" & SqlText(_AddressStreetLine1) & "', '" & SqlText(_AddressStreetLine2) & "', '" &
                    SqlText(_AddressCity) & "', '" & SqlText(_AddressStateOrProvince) & "', '" & SqlText(_AddressPostalCode) & "', '" & SqlText(_AddressCountryCode) & "', '" & SqlText(_Phone) & "', '" & SqlText(_Fax) & "', '" & SqlText(DataEncryption.Encrypt(_TaxId)) & "', '" & _IsTaxIdSSN & "', '" &
                    SqlText(_CompOfficeCode) & "', " & "'" & SqlText(_CompContactName) & "', '" & SqlText(_CompContactEmail) & "', '" & SqlText(_CompKindOfReturn) & "', " & "'" & SqlText(_CompKindOfPayer) & "')"

            ' Values map to columns by position, so TYPE lands in CompKindOfPayer and KIND in
            ' CompKindOfEmployer. TaxId is stored encrypted, and each text value passes through
            ' SqlText.
            sCommand = New SqlCommand(SQL, _Context.Database.Connection)
            sCommand.ExecuteNonQuery()
            _Context.Database.Connection.Close()

            'Insert FILER record
            Dim sqlQuery As String
            ' Only the first matching row is used, so this relies on no other BusinessEntity still
            ' holding the same Description. With no match, Rows(0) throws and the Catch shows the
            ' message.
            sqlQuery = "SELECT Id from BusinessEntity WHERE Description = '" & SqlText(payerid) & "'"
            Dim dt1 As DataTable = CurrMdiHostVm.GetDetails(sqlQuery)
            Dim EntityId As String = dt1.Rows(0).Item("Id").ToString()

            _Context.Database.Connection.Open()
            ' CInt turns the Id text back into a number for the unquoted VALUES list.
            SQL = "Insert into Filer (FilerEntityId) VALUES (" & CInt(EntityId) & ")"
            sCommand = New SqlCommand(SQL, _Context.Database.Connection)
            sCommand.ExecuteNonQuery()
            _Context.Database.Connection.Close()


        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Import Payer Data", MyMsg.FlagType.Information, MyMsg.DefaultButton.Button3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        Finally
            ' Closing an already closed connection has no effect, so this matters only when an
            ' exception left the connection open.
            _Context.Database.Connection.Close()
        End Try
    End Function


    ''' <summary>
    ''' Imports the recipients in DtRecipientsPerPayer for one payer and links them to that payer's
    ''' filer. ListOfRecipientsPerPayer and CreateBusinessEntitySinglePayer must already have run
    ''' for the same payerid, because the filer is found through the Description the latter set.
    ''' </summary>
    Public Overrides Function CreateBusinessEntityRecipientsOfOnePayer(ByRef payerid As String) As Boolean
        If payerid = String.Empty Then
            CreateBusinessEntityRecipientsOfOnePayer = False
        End If
        Dim sCommand As SqlCommand
        Dim SQL As String
        Dim sqlQuery As String
        'Insert BusinessEntity record
        Try
            _Context.Database.Connection.Open()
            ' One open connection serves all the recipient inserts; it is closed before the
            ' lookups, which go through the host view model.
            For i As Int32 = 0 To DtRecipientsPerPayer.Rows.Count - 1
                'Mandatory
                Dim _EntityName2 As String = Convert.ToString(DtRecipientsPerPayer.Rows(i)("Name2"))
                ' A Name2 of zzz, in any letter case and after trimming, is stored as blank.
                If Trim(_EntityName2).ToLower = "zzz" Then _EntityName2 = String.Empty
                Dim _EntityType As String = "P"
                Dim _TaxId As String = Convert.ToString(DtRecipientsPerPayer.Rows(i)("SSN"))
                ' Each recipient's Description is set to payerid, which the queries below use to
                ' collect this batch.
                Dim _Description As String = payerid
                'Optional
                Dim _AddressStreetLine1 As String = Convert.ToString(DtRecipientsPerPayer.Rows(i)("ADDRESS1"))
                Dim _AddressStreetLine2 As String = Convert.ToString(DtRecipientsPerPayer.Rows(i)("ADDRESS2"))
                Dim _AddressCity As String = Convert.ToString(DtRecipientsPerPayer.Rows(i)("CITY"))
                Dim _AddressCountryCode As String = Convert.ToString(DtRecipientsPerPayer.Rows(i)("COUNTRYCODE"))
                Dim _AddressStateOrProvince As String = Convert.ToString(DtRecipientsPerPayer.Rows(i)("STATE"))
                Dim _AddressPostalCode As String = Convert.ToString(DtRecipientsPerPayer.Rows(i)("ZIP"))
                Dim _Phone As String = Convert.ToString(DtRecipientsPerPayer.Rows(i)("PHONE"))
                Dim _PersNameLast As String = Convert.ToString(DtRecipientsPerPayer.Rows(i)("LNAME"))
                Dim _PersNameFirst As String = Convert.ToString(DtRecipientsPerPayer.Rows(i)("FNAME"))
                Dim _PersNameMiddle As String = Convert.ToString(DtRecipientsPerPayer.Rows(i)("MNAME"))
                Dim _PersNameSuffix As String = Convert.ToString(DtRecipientsPerPayer.Rows(i)("SUFFIX"))
                Dim _IsTaxIdSSN As String = String.Empty
                If _TaxId <> String.Empty AndAlso _TaxId.Length = 10 Then
                    _IsTaxIdSSN = "False"
                ElseIf _TaxId <> String.Empty AndAlso _TaxId.Length = 11 Then
                    _IsTaxIdSSN = "True"
                End If
                'Insert BusinessEntity record
                SQL = "INSERT INTO BusinessEntity (EntityName2, EntityType, Description, AddressStreetLine1, AddressStreetLine2, AddressCity, AddressStateOrProvince, AddressPostalCode, AddressCountryCode, Phone, TaxId, IsTaxIdSSN" &
                        ", PersNameLast, PersNameFirst, PersNameMiddle, PersNameSuffix" &
                        ") " &
                        "VALUES (" & "'" & SqlText(Trim(_EntityName2)) & "', '" & _EntityType & "', '" & SqlText(_Description) & "', '" & SqlText(_AddressStreetLine1) & "', '" & SqlText(_AddressStreetLine2) & "', '" &
                        SqlText(_AddressCity) & "', '" & SqlText(_AddressStateOrProvince) & "', '" & SqlText(_AddressPostalCode) & "', '" & SqlText(_AddressCountryCode) & "', '" & SqlText(_Phone) & "', '" & SqlText(DataEncryption.Encrypt(_TaxId)) & "', '" & _IsTaxIdSSN & "', " &
                        "'" & SqlText(_PersNameLast) & "', '" & SqlText(_PersNameFirst) & "', " & "'" & SqlText(_PersNameMiddle) & "', '" & SqlText(_PersNameSuffix) & "')"
                sCommand = New SqlCommand(SQL, _Context.Database.Connection)
                sCommand.ExecuteNonQuery()
            Next
            _Context.Database.Connection.Close()

            'Insert Recipient record
            sqlQuery = "select filer.id as currentFiler from filer inner join BusinessEntity bus on filer.FilerEntityId = bus.id And bus.Description = '" & SqlText(payerid) & "'"
            ' Finds the Filer created for this payer by joining on the BusinessEntity whose
            ' Description equals payerid. Only the first row is used.
            Dim dt1 As DataTable = CurrMdiHostVm.GetDetails(sqlQuery)
            Dim filerId As String = dt1.Rows(0).Item("currentFiler").ToString()

            ' Every type P entity carrying this Description gets a Recipient row for that filer.
            sqlQuery = "select bus.id as RecipId from BusinessEntity bus where bus.EntityType = 'P' and bus.Description = '" & SqlText(payerid) & "'"
            Dim dt As DataTable = CurrMdiHostVm.GetDetails(sqlQuery)

            If dt.Rows.Count > 0 Then
                _Context.Database.Connection.Open()
                For i As Int32 = 0 To dt.Rows.Count - 1
                    Dim RecipId As String = Convert.ToString(dt.Rows(i)("RecipId"))
                    SQL = "Insert into Recipient (RecipientEntityId, FilerId) VALUES (" & RecipId & ", " & CInt(filerId) & ")"
                    sCommand = New SqlCommand(SQL, _Context.Database.Connection)
                    sCommand.ExecuteNonQuery()
                Next
                _Context.Database.Connection.Close()
            End If

        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Import Payer Data", MyMsg.FlagType.Information, MyMsg.DefaultButton.Button3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        Finally
            _Context.Database.Connection.Close()
            ' This Finally block runs whether or not the inserts succeeded. It drops the payer
            ' from DtPayers, sets every Setting row to Imported and blanks every Description. The
            ' loop runs backward so RemoveAt does not shift rows that are still to be checked.
            For i As Int32 = DtPayers.Rows.Count - 1 To 0 Step -1
                If DtPayers.Rows(i).Item("CompanyId") = payerid Then DtPayers.Rows.RemoveAt(i)
            Next
            sqlQuery = "UPDATE Setting SET Status = 'Imported'"
            CurrMdiHostVm.UpdateDetails(sqlQuery)
            sqlQuery = "UPDATE BusinessEntity SET Description = ''"
            CurrMdiHostVm.UpdateDetails(sqlQuery)
        End Try
    End Function

    ''' <summary>
    ''' Bulk version of CreateBusinessEntitySinglePayer. It inserts a type C BusinessEntity for each
    ''' DtPayers row, with Description holding the CompanyId. It then creates one Filer for each
    ''' type C entity whose Description is not blank. Descriptions stay set for
    ''' CreateBusinessEntityAllRecipients.
    ''' </summary>
    Public Overrides Function CreateBusinessEntityAllPayers() As Boolean
        ' This is the same object as _Context.Database.Connection, so opening it through one name
        ' and closing it through the other act on one connection.
        Dim connection As System.Data.Common.DbConnection = _Context.Database.Connection
        If DtPayers.Rows.Count = 0 Then
            CreateBusinessEntityAllPayers = False
        End If
        Dim sCommand As SqlCommand
        Dim SQL As String
        'Insert BusinessEntity record
        Try
            _Context.Database.Connection.Open()
            For i As Int32 = 0 To DtPayers.Rows.Count - 1
                'Mandatory
                Dim _EntityName1 As String = Convert.ToString(DtPayers.Rows(i)("Name"))
                Dim _EntityName2 As String = Convert.ToString(DtPayers.Rows(i)("Name2"))
                Dim _EntityType As String = "C"
                Dim _TaxId As String = Convert.ToString(DtPayers.Rows(i)("COMP_ID"))
                Dim _Description As String = Convert.ToString(DtPayers.Rows(i)("CompanyId"))
                'Optional
                Dim _AddressStreetLine1 As String = Convert.ToString(DtPayers.Rows(i)("ADDRESS1"))
                Dim _AddressStreetLine2 As String = Convert.ToString(DtPayers.Rows(i)("ADDRESS2"))
                Dim _AddressCity As String = Convert.ToString(DtPayers.Rows(i)("CITY"))
                Dim _AddressCountryCode As String = Convert.ToString(DtPayers.Rows(i)("COUNTRYCODE"))
                Dim _AddressStateOrProvince As String
                Dim _AddressPostalCode As String
                If UCase(_AddressCountryCode) = "US" Then
                    _AddressStateOrProvince = Convert.ToString(DtPayers.Rows(i)("STATE"))
                    _AddressPostalCode = Convert.ToString(DtPayers.Rows(i)("ZIP"))
                Else
                    _AddressStateOrProvince = Convert.ToString(DtPayers.Rows(i)("PROVINCE"))
                    _AddressPostalCode = Convert.ToString(DtPayers.Rows(i)("POSTALCODE"))
                End If
                Dim _Phone As String = Convert.ToString(DtPayers.Rows(i)("TELEPHONE"))
                Dim _Fax As String = Convert.ToString(DtPayers.Rows(i)("FAX"))
                Dim _CompContactName As String = Convert.ToString(DtPayers.Rows(i)("CONTACTNAME"))
                Dim _CompContactEmail As String = Convert.ToString(DtPayers.Rows(i)("Email"))
                Dim _CompKindOfReturn As String = Convert.ToString(DtPayers.Rows(i)("TYPE"))
                Dim _CompKindOfPayer As String = Convert.ToString(DtPayers.Rows(i)("KIND"))
                Dim _CompOfficeCode As String = Convert.ToString(DtPayers.Rows(i)("OFFICECODE"))
                Dim _IsTaxIdSSN As String = String.Empty
                If _TaxId <> String.Empty AndAlso _TaxId.Length = 10 Then
                    _IsTaxIdSSN = "False"
                ElseIf _TaxId <> String.Empty AndAlso _TaxId.Length = 11 Then
                    _IsTaxIdSSN = "True"
                End If
                'Insert BusinessEntity record
                SQL = "INSERT INTO BusinessEntity (EntityName1, EntityName2, EntityType, Description, AddressStreetLine1, AddressStreetLine2, AddressCity, AddressStateOrProvince, AddressPostalCode, AddressCountryCode, Phone, Fax, TaxId, IsTaxIdSSN" &
                    ", CompOfficeCode, CompContactName, CompContactEmail, CompKindOfPayer, CompKindOfEmployer) " &
                    "VALUES ('" & SqlText(Trim(_EntityName1)) & "', '" & SqlText(Trim(_EntityName2)) & "', '" & _EntityType & "', '" & SqlText(_Description) & "', '" & SqlText(_AddressStreetLine1) & "', '" & SqlText(_AddressStreetLine2) & "', '" &
                    SqlText(_AddressCity) & "', '" & SqlText(_AddressStateOrProvince) & "', '" & SqlText(_AddressPostalCode) & "', '" & SqlText(_AddressCountryCode) & "', '" & SqlText(_Phone) & "', '" & SqlText(_Fax) & "', '" & SqlText(DataEncryption.Encrypt(_TaxId)) & "', '" & _IsTaxIdSSN & "', '" &
                    SqlText(_CompOfficeCode) & "', " & "'" & SqlText(_CompContactName) & "', '" & SqlText(_CompContactEmail) & "', '" & SqlText(_CompKindOfReturn) & "', " & "'" & SqlText(_CompKindOfPayer) & "')"
                sCommand = New SqlCommand(SQL, _Context.Database.Connection)
                sCommand.ExecuteNonQuery()
            Next
            _Context.Database.Connection.Close()
            'Insert Filer record
            Dim sqlQuery As String
            ' Description <> '' picks only entities from this batch, as long as rows from earlier
            ' imports had their Descriptions blanked.
            sqlQuery = "SELECT Id from BusinessEntity WHERE Description <> '' AND EntityType = 'C'"
            Dim dt As DataTable = CurrMdiHostVm.GetDetails(sqlQuery)
            For i As Int32 = 0 To dt.Rows.Count - 1
                Dim EntityId As String = dt.Rows(i).Item("Id").ToString()
                ' The connection is opened and closed for each Filer insert, unlike the single
                ' open around the BusinessEntity loop.
                connection.Open()
                SQL = "Insert into Filer (FilerEntityId) VALUES (" & CInt(EntityId) & ")"
                sCommand = New SqlCommand(SQL, connection)
                sCommand.ExecuteNonQuery()
                connection.Close()
            Next
        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Import Payer Data", MyMsg.FlagType.Information, MyMsg.DefaultButton.Button3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        Finally
            connection.Close()
        End Try
    End Function

    ''' <summary>
    ''' Inserts every DtRecipients row as a type P BusinessEntity with Description holding its
    ''' COMPANYID. It then links each one to a filer by matching that Description against the type C
    ''' entities from CreateBusinessEntityAllPayers. Example: payer CompanyId 7 becomes an entity
    ''' with Description 7 and Filer Id 42, and each person with COMPANYID 7 gets a Recipient row
    ''' with FilerId 42.
    ''' </summary>
    Public Overrides Function CreateBusinessEntityAllRecipients() As Boolean
        Dim connection As System.Data.Common.DbConnection = _Context.Database.Connection
        If DtRecipientsPerPayer.Rows.Count = 0 Then
            CreateBusinessEntityAllRecipients = False
        End If
        Dim sCommand As SqlCommand
        Dim SQL As String
        Dim sqlQuery As String
        'Insert BusinessEntity record
        Try
            _Context.Database.Connection.Open()
            ' The loop covers all of DtRecipients. A person whose company has no filer still gets
            ' a BusinessEntity, but no Recipient row is made for it below.
            For i As Int32 = 0 To DtRecipients.Rows.Count - 1
                'Mandatory
                Dim _EntityName2 As String = Convert.ToString(DtRecipients.Rows(i)("Name2"))
                If Trim(_EntityName2).ToLower = "zzz" Then _EntityName2 = String.Empty
                Dim _EntityType As String = "P"
                Dim _TaxId As String = Convert.ToString(DtRecipients.Rows(i)("SSN"))
                Dim _Description As String = Convert.ToString(DtRecipients.Rows(i)("COMPANYID"))
                'Optional
                Dim _AddressStreetLine1 As String = Convert.ToString(DtRecipients.Rows(i)("ADDRESS1"))
                Dim _AddressStreetLine2 As String = Convert.ToString(DtRecipients.Rows(i)("ADDRESS2"))
                Dim _AddressCity As String = Convert.ToString(DtRecipients.Rows(i)("CITY"))
                Dim _AddressCountryCode As String = Convert.ToString(DtRecipients.Rows(i)("COUNTRYCODE"))
                Dim _AddressStateOrProvince As String = Convert.ToString(DtRecipients.Rows(i)("STATE"))
                Dim _AddressPostalCode As String = Convert.ToString(DtRecipients.Rows(i)("ZIP"))
                Dim _Phone As String = Convert.ToString(DtRecipients.Rows(i)("PHONE"))
                Dim _PersNameLast As String = Convert.ToString(DtRecipients.Rows(i)("LNAME"))
                Dim _PersNameFirst As String = Convert.ToString(DtRecipients.Rows(i)("FNAME"))
                Dim _PersNameMiddle As String = Convert.ToString(DtRecipients.Rows(i)("MNAME"))
                Dim _PersNameSuffix As String = Convert.ToString(DtRecipients.Rows(i)("SUFFIX"))
                Dim _IsTaxIdSSN As String = String.Empty
                If _TaxId <> String.Empty AndAlso _TaxId.Length = 10 Then
                    _IsTaxIdSSN = "False"
                ElseIf _TaxId <> String.Empty AndAlso _TaxId.Length = 11 Then
                    _IsTaxIdSSN = "True"
                End If
                'Insert BusinessEntity record
                SQL = "INSERT INTO BusinessEntity (EntityName2, EntityType, Description, AddressStreetLine1, AddressStreetLine2, AddressCity, AddressStateOrProvince, AddressPostalCode, AddressCountryCode, Phone, TaxId, IsTaxIdSSN" &
                        ", PersNameLast, PersNameFirst, PersNameMiddle, PersNameSuffix" &
                        ") " &
                        "VALUES (" & "'" & SqlText(Trim(_EntityName2)) & "', '" & _EntityType & "', '" & SqlText(_Description) & "', '" & SqlText(_AddressStreetLine1) & "', '" & SqlText(_AddressStreetLine2) & "', '" &
                        SqlText(_AddressCity) & "', '" & SqlText(_AddressStateOrProvince) & "', '" & SqlText(_AddressPostalCode) & "', '" & SqlText(_AddressCountryCode) & "', '" & SqlText(_Phone) & "', '" & SqlText(DataEncryption.Encrypt(_TaxId)) & "', '" & _IsTaxIdSSN & "', " &
                        "'" & SqlText(_PersNameLast) & "', '" & SqlText(_PersNameFirst) & "', " & "'" & SqlText(_PersNameMiddle) & "', '" & SqlText(_PersNameSuffix) & "')"
                sCommand = New SqlCommand(SQL, _Context.Database.Connection)
                sCommand.ExecuteNonQuery()
            Next
            _Context.Database.Connection.Close()

            'Insert Recipient record
            sqlQuery = "select bus.Description as ImportedFiler, Filer.Id as NewFiler from BusinessEntity bus inner join Filer on filer.FilerEntityId = bus.id and bus.EntityType = 'C' And bus.Description <> ''"
            ' Each row pairs an imported CompanyId with the new Filer Id created for it.
            Dim dtFiler As DataTable = CurrMdiHostVm.GetDetails(sqlQuery)
            For i As Int32 = 0 To dtFiler.Rows.Count - 1
                Dim _ImportedFiler As String = dtFiler.Rows(i)("ImportedFiler").ToString()
                Dim _NewFiler As String = dtFiler.Rows(i)("NewFiler").ToString()
                sqlQuery = "select bus.id as RecipId from BusinessEntity bus where bus.EntityType = 'P' and bus.Description = '" & SqlText(_ImportedFiler) & "'"
                Dim dt As DataTable = CurrMdiHostVm.GetDetails(sqlQuery)
                If dt.Rows.Count > 0 Then
                    connection.Open()

                    For j As Int32 = 0 To dt.Rows.Count - 1
                        Dim _RecipientEntityId As String = Convert.ToString(dt.Rows(j)("RecipId"))
                        SQL = "Insert into Recipient (RecipientEntityId, FilerId) VALUES (" & _RecipientEntityId & ", " & CInt(_NewFiler) & ")"
                        sCommand = New SqlCommand(SQL, _Context.Database.Connection)
                        sCommand.ExecuteNonQuery()
                    Next
                    connection.Close()
                End If
            Next

        Catch ex As Exception
            StringUtil.RetVar = MyMsg.xMsgBox(ex.Message, "Import Payer Data", MyMsg.FlagType.Information, MyMsg.DefaultButton.Button3, 0, 0, Nothing, Nothing, "OK", Nothing, 0)
        Finally
            ' As in the single-payer path, Status becomes Imported and all Descriptions are
            ' blanked even after an error. That ends the link between imported company IDs and the
            ' new rows.
            connection.Close()
            sqlQuery = "UPDATE Setting SET Status = 'Imported'"
            CurrMdiHostVm.UpdateDetails(sqlQuery)
            sqlQuery = "UPDATE BusinessEntity SET Description = ''"
            CurrMdiHostVm.UpdateDetails(sqlQuery)
        End Try

    End Function

    ''' <summary>
    ''' Copies the first EfileAccount row onto the Preparer table. Any further rows are ignored, and
    ''' with no rows nothing is written.
    ''' </summary>
    Public Overrides Sub CreateEfileAccountforPreparer()
        Dim sqlquery As String
        If DtEfile.Rows.Count > 0 Then
            Try
                _Context.Database.Connection.Open()
                Dim ProductName As String = Convert.ToString(DtEfile.Rows(0)("PRODUCTNAME"))
                Dim PreparerFirstName As String = Convert.ToString(DtEfile.Rows(0)("Efile_FIRSTNAME"))
                Dim PreparerLastName As String = Convert.ToString(DtEfile.Rows(0)("Efile_LASTNAME"))
                Dim PreparerName2 As String = Convert.ToString(DtEfile.Rows(0)("Efile_COMPANY"))
                Dim PreparerAddress1 As String = Convert.ToString(DtEfile.Rows(0)("Efile_ADDRESS1"))
                Dim PreparerAddress2 As String = Convert.ToString(DtEfile.Rows(0)("Efile_ADDRESS2"))
                Dim PreparerCity As String = Convert.ToString(DtEfile.Rows(0)("Efile_CITY"))
                Dim PreparerState As String = Convert.ToString(DtEfile.Rows(0)("Efile_STATE"))
                Dim PreparerZipCode As String = Convert.ToString(DtEfile.Rows(0)("Efile_ZIP"))
                Dim PreparerPhone As String = Convert.ToString(DtEfile.Rows(0)("Efile_PHONE"))
                Dim PreparerPhoneExt As String = Convert.ToString(DtEfile.Rows(0)("Efile_PHONE_EXT"))
                Dim PreparerFax As String = Convert.ToString(DtEfile.Rows(0)("Efile_FAX"))
                Dim PreparerEmail As String = Convert.ToString(DtEfile.Rows(0)("Efile_EMAIL"))
                Dim UserId As String = Convert.ToString(DtEfile.Rows(0)("UserID"))
                Dim PartnerWebsite As String = Convert.ToString(DtEfile.Rows(0)("PartnerWebAddress"))
                Dim IsAccountCreated As String = Convert.ToString(DtEfile.Rows(0)("AccountCreated"))
                ' An AccountCreated of 0 becomes the text False and anything else becomes True,
                ' because assigning a Boolean to this String variable stores its name.
                If IsAccountCreated = "0" Then
                    IsAccountCreated = False
                Else
                    IsAccountCreated = True
                End If
                ' There is no WHERE clause, so every Preparer row receives these values.
                sqlquery = "UPDATE Preparer SET ProductName = '" & SqlText(ProductName) & "', PreparerFirstName = '" & SqlText(PreparerFirstName) &
                    "', PreparerLastName = '" & SqlText(PreparerLastName) & "', PreparerName2 = '" & SqlText(PreparerName2) & "', PreparerAddress1 = '" & SqlText(PreparerAddress1) & "', PreparerAddress2 = '" & SqlText(PreparerAddress2) &
                    "', PreparerCity = '" & SqlText(PreparerCity) & "', PreparerState = '" & SqlText(PreparerState) & "', PreparerZipCode = '" & SqlText(PreparerZipCode) & "', PreparerPhone = '" & SqlText(PreparerPhone) &
                    "', PreparerPhoneExt = '" & SqlText(PreparerPhoneExt) & "', PreparerFax = '" & SqlText(PreparerFax) & "', PreparerEmail = '" & SqlText(PreparerEmail) & "', UserId = '" & SqlText(UserId) &
                    "', PartnerWebsite = '" & SqlText(PartnerWebsite) & "', IsAccountCreated = '" & IsAccountCreated & "'"
                Dim sCommand As New SqlCommand(sqlquery, _Context.Database.Connection)
                sCommand.ExecuteNonQuery()
            Catch ex As Exception
                MsgBox(ex.Message, , )
            Finally
                _Context.Database.Connection.Close()
            End Try
        End If
    End Sub


    ''' <summary>
    ''' Replaces full state or province names with their codes wherever lkupStateOrProvince has that
    ''' Name for the same CountryCode. Values already stored as codes, or with no match, stay
    ''' unchanged.
    ''' </summary>
    Public Overrides Sub UpdateStateOrProvince()
        Dim SQL As String
        SQL = "Update Bus SET Bus.AddressStateOrProvince = stpr.StateOrProvinceCode from BusinessEntity Bus " &
            "inner join lkupStateOrProvince stpr on Bus.AddressCountryCode = stpr.CountryCode and Bus.AddressStateOrProvince = stpr.Name"
        CurrMdiHostVm.UpdateDetails(SQL)
    End Sub

    ''' <summary>
    ''' Delegates to the host view model's registration check.
    ''' </summary>
    Public Overrides Sub CheckIsRegistration()
        CurrMdiHostVm.CheckRegistration()
    End Sub

    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a quoted SQL literal; for example, it's
    ''' becomes it''s. Nothing converts to an empty string. Each text value concatenated into SQL in
    ''' this class passes through here.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        Return Convert.ToString(value).Replace("'", "''")
    End Function
End Class
