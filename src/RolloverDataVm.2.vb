' Imports a prior-year SQLite database into the current one and records progress in the Setting
' table. CheckLastYearDataImport finds a prior-year file and decides, from the SoftwareTitle and
' Status of the Setting row, whether to offer an import. UpdatePriorYearImportWhenExit stores the
' user's answer. The LinkPrevious* methods read tables from the chosen file into shared DataTables
' such as DtPayers, DtRecipients and DtEfile, and CopyToTempTable copies most of them into the
' Temp* tables. The Create* methods then move rows from those tables into BusinessEntity, Filer,
' Recipient and StateCode, either all payers at once or one payer with its recipients. Many of
' these methods also rewrite Setting.Status as a side effect, so the order in which they are
' called changes what the next CheckLastYearDataImport returns.
Imports System.Data.SQLite
Imports System.IO
Imports System.Text
Imports LanraNix.TaxSoftware.Enums
Imports LanraNix.Utilities
Imports LanraNix.Utilities.StringUtil
Imports System.Threading

Public Class RolloverDataVm
	Inherits BaseFormPopupVm

#Region "Properties"
	''' <summary>
	''' Setting and BusinessEntity queries here go through this host instance. The bulk inserts and
	''' the Temp* deletes call DbUtils.ExecuteSqLiteNonQuery with Base.DataConnString instead, so
	''' both routes write to the current database.
	''' </summary>
	Private Property CurrMdiHostVm As New MdiHostVm
	''' <summary>
	''' These titles are returned by GetPriorYearVersion. CheckLastYearDataImport also writes one of
	''' them into Setting.SoftwareTitle when it finds the matching prior-year file.
	''' </summary>
	Protected Property PriorYearTitleAca As String = "2025 ACA Software by LanraNix"
	Protected Property PriorYearTitleTR As String = "TaxRight for 2025"
	Protected Property PriorYearTitleLsl As String = "LaserLink for 2025"
	''' <summary>
	''' This file name ends all three prior-year paths below; only the product folder differs
	''' between them.
	''' </summary>
	Public ReadOnly PriorDb As String = "TaxSoftware_2025.db"
	Public ReadOnly LocalDirectory As String = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86)
	''' <summary>
	''' Each path is built once, when the object is constructed: the 32-bit Program Files folder, a
	''' product folder, Database\DataFile\, then PriorDb. CheckLastYearDataImport tests these paths
	''' with File.Exists.
	''' </summary>
	Public ReadOnly PriorYearLslDir As String = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\LaserLink for 2025\Database\DataFile\" & PriorDb
	Public ReadOnly PriorYearTRDir As String = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\TaxRight for 2025\Database\DataFile\" & PriorDb
	Public ReadOnly PriorYearAcaDir As String = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFilesX86) & "\ACA for 2025\Database\DataFile\" & PriorDb
	''' <summary>
	''' CheckLastYearDataImport sets this to the path it found, or to the literal "NotFound" when no
	''' candidate file exists. It stays empty when SoftwareVersion matches none of the three
	''' compared values.
	''' </summary>
	Public Property DataSource As String = String.Empty
	''' <summary>
	''' Each LinkPrevious* call overwrites this with a connection string for the file it was given,
	''' so it always points at the most recently linked prior-year file.
	''' </summary>
	Private _connectionString As String = String.Empty
#End Region

#Region "Inherited functions from base class, not implemented."
	Public Overrides Function GetData() As String
		Return Nothing
	End Function

	Public Overrides Function IsValid() As Dictionary(Of String, String)
		Return Nothing
	End Function

	Public Overrides Function CancelEdit() As String
		Return Nothing
	End Function

	Public Overrides Function Add() As String
		Return Nothing
	End Function

	Public Overrides Function Delete() As String
		Return Nothing
	End Function

	Public Overrides Function GetData(id As Integer) As String
		Return Nothing
	End Function

	Public Overrides Function GetPayerData(id As Integer) As String
		Return Nothing
	End Function

	Public Overrides Function Update() As Dictionary(Of String, String)
		Return Nothing
	End Function

	Public Overrides Sub GetPayerList()

	End Sub
#End Region

#Region "Database Variables and procedures"
	''' <summary>
	''' Passes the host's integer result straight back; the query text comes from QueryBuilder.
	''' </summary>
	Public Overrides Function UpdateViewTempFilers() As Integer
		Return CurrMdiHostVm.UpdateDetails(QueryBuilder.UpdateViewTempFilers)
	End Function
#End Region
	''' <summary>
	''' Returns an empty string when GetApplicationSettings comes back empty or when SoftwareVersion
	''' matches none of the three compared values. Otherwise it returns the title constant for that
	''' value.
	''' </summary>
	Public Function GetPriorYearVersion() As String
		Dim PriorYearVersion As String = String.Empty
		' Display Prior Year Software Version from the setting table 
		If CurrMdiHostVm.GetApplicationSettings <> String.Empty Then
			If CurrMdiHostVm.SoftwareVersion = ApplicationPermissionEnum.LaserLink Then
				PriorYearVersion = PriorYearTitleLsl
			ElseIf CurrMdiHostVm.SoftwareVersion = ApplicationPermissionEnum.TaxRight Then
				PriorYearVersion = PriorYearTitleTR
			ElseIf CurrMdiHostVm.SoftwareVersion = ApplicationPermissionEnum.ACA Then
				PriorYearVersion = PriorYearTitleAca
			End If
		End If
		Return PriorYearVersion
	End Function
	Public Overrides Function DisplayPriorYearLocation() As String
		Dim location As String = String.Empty
		' This reads the row with SoftwareId 1. If that row is missing, Rows(0) throws, because
		' the method has no Try.
		Dim sqlString = "SELECT SoftwareTitle, PriorVersion_DirectoryName, Status from Setting WHERE SoftwareId = 1;"
		Dim dtImportLine = CurrMdiHostVm.GetDetails(sqlString)
		Dim title = dtImportLine.Rows(0)("SoftwareTitle").ToString()
		Dim priorYear = dtImportLine.Rows(0)("PriorVersion_DirectoryName").ToString()
		Dim status = dtImportLine.Rows(0)("Status").ToString()
		' Example: a path of " C:\old.db " with Status '' returns "C:\old.db". The same path with
		' Status 'Multiple' returns "". A blank path with the title 'NoName' returns "Not Found".
		If (Trim(priorYear) <> "" AndAlso status <> "Multiple") Then
			location = Trim(priorYear)
		End If
		If Trim(priorYear) = String.Empty AndAlso title = "NoName" Then
			location = "Not Found"
		End If
		Return location
	End Function
	''' <summary>
	''' Get ready to gather data from prior year database.
	''' </summary>
	Public Function CheckLastYearDataImport() As String
		' The result is "NoAction", "Multiple", a prior-year file path, or empty. A path result
		' means the caller should offer an import from that file.
		Dim result As String
		Dim lslDBFilePath As String = String.Empty
		Dim trDBFilePath As String = String.Empty
		Dim acaDBFilePath As String
		Dim projectName As String = String.Empty
		result = String.Empty

		' This block fills in only the path of the running product. The other two path locals stay
		' empty, and later File.Exists checks on an empty path return False.
		If CurrMdiHostVm.GetApplicationSettings <> String.Empty Then
			If CurrMdiHostVm.SoftwareVersion = ApplicationPermissionEnum.LaserLink Then
				lslDBFilePath = PriorYearLslDir
			ElseIf CurrMdiHostVm.SoftwareVersion = ApplicationPermissionEnum.TaxRight Then
				trDBFilePath = PriorYearTRDir
			ElseIf CurrMdiHostVm.SoftwareVersion = ApplicationPermissionEnum.ACA Then
				acaDBFilePath = PriorYearAcaDir
			End If
		End If

		' Search order for this product: its own file first, then the PriorYearTRDir file, then
		' the ACA file. The first file that exists becomes DataSource.
		If CurrMdiHostVm.SoftwareVersion = ApplicationPermissionEnum.LaserLink Then

			If File.Exists(lslDBFilePath) Then
				DataSource = lslDBFilePath
				projectName = PriorYearTitleLsl
			ElseIf File.Exists(PriorYearTRDir) Then
				trDBFilePath = PriorYearTRDir
				DataSource = trDBFilePath
				projectName = PriorYearTitleTR
			ElseIf Not File.Exists(lslDBFilePath) AndAlso Not File.Exists(trDBFilePath) Then
				acaDBFilePath = PriorYearAcaDir
				If File.Exists(acaDBFilePath) Then
					DataSource = acaDBFilePath
					projectName = PriorYearTitleAca
				Else
					DataSource = "NotFound"
					projectName = String.Empty
				End If
			End If

		End If

		' This mirrors the block above with the first two candidates swapped: the PriorYearTRDir
		' file first, then PriorYearLslDir, then the ACA file.
		If CurrMdiHostVm.SoftwareVersion = ApplicationPermissionEnum.TaxRight Then

			If File.Exists(trDBFilePath) Then
				DataSource = trDBFilePath
				projectName = PriorYearTitleTR
			ElseIf File.Exists(PriorYearLslDir) Then
				lslDBFilePath = PriorYearLslDir
				DataSource = lslDBFilePath
				projectName = PriorYearTitleLsl
			ElseIf Not File.Exists(trDBFilePath) AndAlso Not File.Exists(lslDBFilePath) Then
				acaDBFilePath = PriorYearAcaDir
				If File.Exists(acaDBFilePath) Then
					DataSource = acaDBFilePath
					projectName = PriorYearTitleAca
				Else
					DataSource = "NotFound"
					projectName = String.Empty
				End If
			End If

		End If
		' This product checks only its own prior-year file; there is no fallback to the other two.
		If CurrMdiHostVm.SoftwareVersion = ApplicationPermissionEnum.ACA Then

			acaDBFilePath = PriorYearAcaDir
			If File.Exists(acaDBFilePath) Then
				DataSource = acaDBFilePath
				projectName = PriorYearTitleAca
			Else
				DataSource = "NotFound"
				projectName = String.Empty
			End If

		End If

		Dim sqlString As String
		Dim priorYearImportTitle As String = String.Empty
		Dim priorYearImportstatus As String = String.Empty
		' If Setting has no rows, a 'NoName' row is created, but the two locals stay empty in this
		' call. Example: on a first run where a file is found, the blank-title branch below
		' returns the path, and the UPDATE replaces the 'NoName' title with projectName.
		If CurrMdiHostVm.DetailExisted(("Select SoftwareId FROM Setting;")) Then
			' This SELECT has no WHERE clause, so the values come from whichever row comes back
			' first. Every write here targets SoftwareId 1 or all rows.
			sqlString = "SELECT SoftwareTitle, PriorVersion_DirectoryName, Status from Setting;"
			Dim dtImportLine = CurrMdiHostVm.GetDetails(sqlString)
			priorYearImportTitle = dtImportLine.Rows(0)("SoftwareTitle").ToString()
			priorYearImportstatus = dtImportLine.Rows(0)("Status").ToString()
		Else
			CreateBlankRecordForPriorYearImport()
		End If
		' A row that keeps the 'NoName' title, for example after a first run that found no file,
		' makes every later call return NoAction here, even if a prior-year file appears
		' afterwards.
		If priorYearImportTitle = "NoName" Then
			result = "NoAction"
		Else
			If priorYearImportTitle = String.Empty Then
				If DataSource <> "NotFound" AndAlso priorYearImportstatus <> "Not Now" Then
					result = DataSource
				Else
					' The blank-title case with no file, or with Status 'Not Now', marks the row
					' and gives up until the stored values change.
					UpdateBlankRecordForPriorYearImport()
					result = "NoAction"
				End If
			Else
				' Statuses other than the four tested here, such as 'Not Found', leave result
				' empty at this point. The UPDATE below can still store the path and reset the
				' status.
				If priorYearImportstatus = "Imported" Then
					result = "NoAction"
				ElseIf priorYearImportstatus = "Multiple" Then
					result = "Multiple"
				ElseIf priorYearImportstatus = "Not Now" Then
					result = "NoAction"
				ElseIf Trim(priorYearImportstatus) = String.Empty Then
					result = DataSource
				End If
			End If

			' This runs for a blank status and for any other status except 'Imported', 'Multiple'
			' and 'Not Now'. It resets Status to '', so the next call reaches the blank-status
			' branch and returns the stored path again.
			If priorYearImportstatus <> "Imported" AndAlso priorYearImportstatus <> "Multiple" AndAlso DataSource <> "NotFound" AndAlso priorYearImportstatus <> "Not Now" Then
				' Step 1.
				sqlString = "UPDATE Setting SET SoftwareTitle = '" & SqlText(projectName) & "', "
				sqlString &= "PriorVersion_DirectoryName = '" & SqlText(DataSource) & "', "
				sqlString &= "Status = '' "
				sqlString &= "WHERE SoftwareId = 1;"
				CurrMdiHostVm.UpdateDetails(sqlString)
			End If

		End If

		' An empty result is possible, for example when the title is set and the status is one the
		' branches above do not test.
		Return result
	End Function
	''' <summary>
	''' Create a blank record when SW Rollover is presented for the first time. 
	''' </summary>
	Private Sub CreateBlankRecordForPriorYearImport()
		Dim sqlString As String
		' Status starts as 'Not Found' and the title as 'NoName'. CheckLastYearDataImport and
		' UpdatePriorYearImportWhenExit both test for this title.
		sqlString = "INSERT INTO Setting (SoftwareId, SoftwareTitle, PriorVersion_DirectoryName, Status, TitleVersion) VALUES ("
		sqlString &= "1, 'NoName', '', 'Not Found', 'v26.1.0.1');"
		CurrMdiHostVm.UpdateDetails(sqlString)
	End Sub
	''' <summary>
	''' Mark the prior year import record as not found. 
	''' </summary>
	Private Sub UpdateBlankRecordForPriorYearImport()
		Dim sqlString As String
		' This UPDATE has no WHERE clause, so it applies to every Setting row. It writes
		' 'NotFound' without a space, while other methods write 'Not Found'.
		sqlString = "UPDATE Setting SET Status = 'NotFound';"
		CurrMdiHostVm.UpdateDetails(sqlString)
	End Sub
	''' <summary>
	''' Call this when the rollover prompt closes. status "Yes" or BaseVm.BRollover marks the import
	''' done, and status "No" or BRollover False defers it. Example: with status "Yes" and BRollover
	''' False, both blocks run. The first sets 'Imported', and the second skips Imported rows, so
	''' 'Imported' remains. The four Temp* tables are then emptied whatever the answer.
	''' </summary>
	Public Sub UpdatePriorYearImportWhenExit(Optional ByRef datapath As String = "", Optional ByRef status As String = "")
		Dim sqlString As String
		' The path is stored only when one is passed; an empty datapath keeps the stored value.
		If datapath <> String.Empty Then
			sqlString = "UPDATE Setting SET PriorVersion_DirectoryName = '" & SqlText(datapath) & "';"
			CurrMdiHostVm.UpdateDetails(sqlString)
		End If
		sqlString = "UPDATE Setting SET Status = 'Not Found' Where SoftwareTitle = 'NoName';"
		CurrMdiHostVm.UpdateDetails(sqlString)
		If status = "Yes" OrElse BaseVm.BRollover Then
			' Step 1
			sqlString = "UPDATE Setting SET Status = 'Imported';"
			CurrMdiHostVm.UpdateDetails(sqlString)
			' Rows whose title is still empty get the literal 'Unsured' as their title.
			sqlString = "UPDATE Setting SET SoftwareTitle = 'Unsured' Where SoftwareTitle = '';"
			CurrMdiHostVm.UpdateDetails(sqlString)
		End If
		If status = "No" OrElse BaseVm.BRollover = False Then
			' Step 1
			sqlString = "UPDATE Setting SET Status = 'Not Now' Where SoftwareTitle <> 'NoName' AND Status <> 'Imported';"
			CurrMdiHostVm.UpdateDetails(sqlString)
		End If

		' Emptying the staging tables means nothing from this session is left for
		' CreateBusinessEntityAllPayers or the single-payer path to pick up later.
		DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, "DELETE FROM TempBusinessEntity;", Nothing)
		DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, "DELETE FROM TempFiler;", Nothing)
		DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, "DELETE FROM TempRecipient;", Nothing)
		DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, "DELETE FROM TempStateId;", Nothing)
	End Sub
	''' <summary>
	''' Check whether the database already has payer data.
	''' </summary>
	Public Function PayerTableExist() As Boolean
		' Returns whatever DetailExisted reports for a query on Filer, so it asks whether the
		' current database already has filer rows.
		If CurrMdiHostVm.DetailExisted(("Select FilerEntityId FROM Filer;")) Then
			Return True
		Else
			Return False
		End If
	End Function


	''' <summary>
	''' Returns True when DtViewPayers is empty, and on any exception. For example, a payerid with
	''' no matching CompanyId makes Select(...)(0) throw, and the Catch turns that into True. It
	''' returns False only when the payer row is found and no BusinessEntity has both its TaxId and
	''' its OfficeCode.
	''' </summary>
	Public Overrides Function PayerExist(payerid As String) As Boolean
		Try
			'if payer existed in Company and then check existence of payer's taxid in business table
			Dim bPayerExists As Boolean = False
			If DtViewPayers.Rows.Count = 0 Then
				Return True
			End If
			CurrMdiHostVm.UpdateDetails(QueryBuilder.UpdateNullValueBusinessEntity)
			' payerid is placed unquoted into a DataTable filter expression, so it must be a value
			' CompanyId can be compared to, for example "12".
			Dim iFoundIndex = DtViewPayers.Rows.IndexOf(DtViewPayers.Select("CompanyId=" + payerid)(0))
			Dim payerOffice As String = Convert.ToString(DtViewPayers.Rows(iFoundIndex)("OfficeCode"))
			Dim payerTaxID As String = Convert.ToString(DtViewPayers.Rows(iFoundIndex)("TaxId"))
			Dim sqlString As String = "Select Id, EntityName1 FROM BusinessEntity WHERE TaxId = '" & SqlText(payerTaxID) & "' AND CompOfficeCode = '" & SqlText(payerOffice) & "';"
			If CurrMdiHostVm.DetailExisted(sqlString) Then
				Return True
			End If
			Return bPayerExists
		Catch ex As Exception
			Return True
		End Try
	End Function

	''' <summary>
	''' DtPayers is filled from the prior file's Filer table, copied into TempFiler, then cleared.
	''' The payer list is then read back through viewTempFilers into DtViewPayers. The returned
	''' count is the number of source Filer rows. accessPayers ends up referring to DtViewPayers
	''' itself, so rows removed from it later also disappear from the caller's table.
	''' </summary>
	Public Overrides Function LinkPreviousPayers(ByRef accessFilelocation As String, ByRef accessPayers As DataTable
											) As String
		Dim result As String = String.Empty
		_connectionString = "Data source=" + accessFilelocation + ";version=3;new=False"
		Try
			Dim sqlString As String = "Select * FROM Filer ORDER BY Id;"
			Using conn As New SQLiteConnection(_connectionString)
				Try
					conn.Open()
					Using AcessCmd As New SQLiteCommand(sqlString, conn)
						AcessCmd.CommandText = sqlString
						Dim sqliteDb As New SQLiteDataAdapter
						With sqliteDb
							.SelectCommand = AcessCmd
							' Open and fill errors are swallowed by the empty Catch. A missing or
							' unsuitable file therefore shows up only as zero rows, which leads to
							' the "not a correct database" message below.
							.Fill(DtPayers)
						End With
					End Using
				Catch ex As Exception
				Finally
				End Try
			End Using
			If DtPayers.Rows.Count = 0 Then
				accessPayers = Nothing
				result = "This DB file is not a correct database."
			End If
			If DtPayers.Rows.Count > 0 Then
				' Any status other than 'Not Now' is changed to 'Not Now' as soon as a payer list
				' loads. This includes 'Imported'.
				If CurrMdiHostVm.DetailExisted("Select Status FROM Setting WHERE Status <> 'Not Now';") Then
					CurrMdiHostVm.UpdateDetails("Update Setting SET Status = 'Not Now';")
				End If
				result = DtPayers.Rows.Count.ToString()
				CopyToTempTable(DtPayers, "TempFiler")
				DtPayers.Clear()
				' gather data from viewTempFilers
				Dim selectTempTable = "Select * FROM viewTempFilers;"
				' DtViewPayers is cleared before Fill, so a second call does not append the view
				' rows again.
				DtViewPayers.Clear()
				Using conn As New SQLiteConnection(Base.DataConnString)
					Try
						conn.Open()
						Using AcessCmd As New SQLiteCommand(selectTempTable, conn)
							AcessCmd.CommandText = selectTempTable
							Dim sqliteDb As New SQLiteDataAdapter
							With sqliteDb
								.SelectCommand = AcessCmd
								.Fill(DtViewPayers)
							End With
						End Using
					Catch ex As Exception
					Finally
					End Try
				End Using

				Dim temp As String
				For Each row In DtViewPayers.Rows
					temp = row("TaxIdAndName").ToString()

					' The first 24 characters are passed to DataEncryption.Decrypt and the rest is
					' appended unchanged. A value shorter than 24 characters makes Substring
					' throw; the outer Catch shows the message, and result still holds the count.
					temp = DataEncryption.Decrypt(StringUtil.GetLeft(temp, 24)) & temp.Substring(24)
					row("TaxIdAndName") = temp
				Next
				accessPayers = DtViewPayers
			End If
		Catch ex As Exception
			MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Import Prior Year Data")
		End Try
		Return result
	End Function

	''' <summary>
	''' Both tables are cleared first so that a repeated call does not append to an earlier load.
	''' The returned count comes from viewTempRecipients, not from the source Recipient table, so
	''' the two counts can differ.
	''' </summary>
	Public Overrides Function LinkPreviousRecipients(location As String, ByRef accessRecipients As DataTable) As String
		Dim result As String = String.Empty
		DtRecipients.Clear()
		DtViewRecipients.Clear()
		_connectionString = "Data source=" + location + ";version=3;new=False"
		Try
			Dim sqlString As String = "Select * FROM Recipient ORDER BY Id;"
			Using conn As New SQLiteConnection(_connectionString)
				Try
					conn.Open()
					Using AccessCmd As New SQLiteCommand(sqlString, conn)
						AccessCmd.CommandText = sqlString
						Dim sqliteDb As New SQLiteDataAdapter
						With sqliteDb
							.SelectCommand = AccessCmd
							.Fill(DtRecipients)
						End With
					End Using
				Catch ex As Exception
				Finally
				End Try
			End Using
			' The "not a correct database" text comes back for a file that cannot be opened and
			' also for a valid file whose Recipient table is empty.
			If DtRecipients.Rows.Count = 0 Then
				accessRecipients = Nothing
				result = "This DB file is not a correct database."
				Return result
			Else
				CopyToTempTable(DtRecipients, "TempRecipient")
				DtRecipients.Clear()
				Dim selectTempTable = "Select * FROM viewTempRecipients;"
				Using conn As New SQLiteConnection(Base.DataConnString)
					Try
						conn.Open()
						Using AccessCmd As New SQLiteCommand(selectTempTable, conn)
							AccessCmd.CommandText = selectTempTable
							Dim sqliteDb As New SQLiteDataAdapter
							With sqliteDb
								.SelectCommand = AccessCmd
								.Fill(DtViewRecipients)
							End With
						End Using
					Catch ex As Exception
					Finally
					End Try
				End Using
				' Return string of Recipients after filtering.
				accessRecipients = DtViewRecipients
				result = DtViewRecipients.Rows.Count.ToString()
			End If

		Catch ex As Exception
			MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Import Prior Year Data")
		End Try
		Return result
	End Function

	''' <summary>
	''' Loads only Preparer row Id 1 into DtEfile, for CreateEfileAccountforPreparer to use. DtEfile
	''' is not cleared first. On success the method returns an empty string and does not assign
	''' accessEfile.
	''' </summary>
	Public Overrides Function LinkPreviousEfile(location As String, ByRef accessEfile As DataTable) As String
		_connectionString = "Data source=" + location + ";version=3;new=False"
		Try
			Using conn As New SQLiteConnection(_connectionString)
				Try
					conn.Open()
					' Id, AcccountName("Preparer's company name."), Firstname, lastname are admin's infor 
					' and CreateDate ......; 
					Using AccessCmd As New SQLiteCommand("Select PreparerFirstName, PreparerLastName,
										PreparerName2, PreparerAddress1, PreparerAddress2,
										PreparerCity, PreparerState, PreparerZipCode,
										PreparerPhone, PreparerPhoneExt, PreparerFax, PreparerEmail,
                                        UserId, PartnerWebsite, InstallGuid, ErrorLink  
										FROM Preparer WHERE Id = 1;", conn)
						' This CommandText repeats the SQL already given to the constructor, so
						' the command runs the same query either way.
						AccessCmd.CommandText = "Select PreparerFirstName, PreparerLastName,
										PreparerName2, PreparerAddress1, PreparerAddress2,
										PreparerCity, PreparerState, PreparerZipCode,
										PreparerPhone, PreparerPhoneExt, PreparerFax, PreparerEmail,
                                        UserId, PartnerWebsite, InstallGuid, ErrorLink  
										FROM Preparer WHERE Id = 1;"
						Dim sqliteDb As New SQLiteDataAdapter
						With sqliteDb
							.SelectCommand = AccessCmd
							.Fill(DtEfile)
						End With
					End Using
				Catch ex As Exception
				Finally
				End Try
			End Using
			If DtEfile.Rows.Count = 0 Then
				accessEfile = Nothing
				Return "This DB file is not a correct database."
			End If
		Catch ex As Exception
			MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Import Prior Year Data")
		End Try
		Return String.Empty
	End Function

	''' <summary>
	''' Fills DtFormAlignments from the prior file. Here the accessEfile parameter receives Nothing
	''' only when no alignment rows were read; on success it is not assigned.
	''' </summary>
	Public Overrides Function LinkPreviousFormAlignment(location As String, ByRef accessEfile As DataTable) As String
		_connectionString = "Data source=" + location + ";version=3;new=False"
		Try
			Dim sqlString As String = "Select * FROM FormAlignment;"
			Using conn As New SQLiteConnection(_connectionString)
				Try
					conn.Open()
					Using AccessCmd As New SQLiteCommand(sqlString, conn)
						AccessCmd.CommandText = sqlString
						Dim sqliteDb As New SQLiteDataAdapter
						With sqliteDb
							.SelectCommand = AccessCmd
							.Fill(DtFormAlignments)
						End With
					End Using
				Catch ex As Exception
				Finally
				End Try
			End Using
			If DtFormAlignments.Rows.Count = 0 Then
				accessEfile = Nothing
				Return "This DB file is not a correct database."
			End If
		Catch ex As Exception
			MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Import Prior Year Data")
		End Try
		Return String.Empty
	End Function

	''' <summary>
	''' Keeps DtRecipientsPerPayer for CreateBusinessEntityRecipientsOfOnePayer. Example: payerId
	''' "7" filters with "CompFedId = 7", and three matches return "3" and a copy of those rows.
	''' When nothing matches, the table is cleared so that recipients of a previously chosen payer
	''' are not imported under this one.
	''' </summary>
	Public Overrides Function ListOfRecipientsPerPayer(payerId As String, ByRef accessRecipientList As DataTable) As String
		Dim result As String
		Dim filterString As String = "CompFedId = " + payerId
		result = String.Empty
		If DtViewRecipients.Rows.Count = 0 Then
			accessRecipientList = Nothing
			Return result
		Else
			Dim query() As DataRow = DtViewRecipients.Select(filterString)
			If query.Length > 0 Then
				DtRecipientsPerPayer = query.CopyToDataTable()
				result = query.Length
				accessRecipientList = DtRecipientsPerPayer
			Else
				accessRecipientList = Nothing
				DtRecipientsPerPayer.Clear()
				result = String.Empty
			End If
			Return result
		End If

	End Function
	Public Overrides Function LinkPreviousBusinessEntity(ByRef accessFilelocation As String, ByRef accessBusiness As DataTable) As String
		Dim result As String
		' The prior file is accepted only if its first Preparer SoftwareTitle contains
		' SoftwareTaxYear - 1 as text. For example, a tax year of N requires the title to contain
		' the digits of N - 1.
		Dim lastYear As Integer = SoftwareTaxYear - 1
		Dim accessMessageBoxError As String = "Cannot access to " & lastYear.ToString() & " Database at this location."
		' verify to see accessFilelocation has what tax year ?
		result = String.Empty
		_connectionString = "Data source=" & accessFilelocation & ";version=3;new=False"
		Try
			Dim sqlString As String = "Select SoftwareTitle FROM Preparer ORDER BY Id;"
			Using Conn As New SQLiteConnection(_connectionString)
				Try
					Conn.Open()
					' Id, AcccountName("Preparer's company name."), Firstname, lastname are admin's infor 
					' and CreateDate ......; 
					Using AccessCmd As New SQLiteCommand(sqlString, Conn)
						AccessCmd.CommandText = sqlString
						Dim sqliteDb As New SQLiteDataAdapter
						With sqliteDb
							.SelectCommand = AccessCmd
							.Fill(DtAccounts)
						End With
					End Using
				Catch ex As Exception
				Finally
				End Try
			End Using
			' No Preparer rows, and also a file that fails to open (the inner Catch swallows that
			' error), both end here.
			If DtAccounts.Rows.Count = 0 Then
				accessBusiness = Nothing
				result = String.Empty
				result = "This DB file is not a correct database."
				Return result
			Else
				Dim releaseVersion = DtAccounts.Rows(0)("SoftwareTitle").ToString
				If releaseVersion.Contains(CStr(lastYear)) Then
					sqlString = "Select * FROM BusinessEntity ORDER BY Id;"
					Using Conn As New SQLiteConnection(_connectionString)
						Try
							Conn.Open()
							Using AccessCmd As New SQLiteCommand(sqlString, Conn)
								AccessCmd.CommandText = sqlString
								Dim sqliteDb As New SQLiteDataAdapter
								With sqliteDb
									.SelectCommand = AccessCmd
									.Fill(DtBusinessEntity)
								End With
							End Using
						Catch ex As Exception
						Finally
						End Try
					End Using
					If DtBusinessEntity.Rows.Count = 0 Then
						accessBusiness = Nothing
						result = String.Empty
						result = "This DB file is not a correct database."
						Return result
					Else
						' Trim PersNameFirst of all rows.
						result = DtBusinessEntity.Rows.Count.ToString()
						' Trims leading and trailing spaces from each first name before the rows
						' are staged.
						For i = 0 To DtBusinessEntity.Rows.Count - 1
							Dim sFirstName As String = DtBusinessEntity.Rows(i)("PersNameFirst").ToString.Trim()
							DtBusinessEntity.Rows(i)("PersNameFirst") = sFirstName
						Next
						' After staging, every staged entity is marked as not self-comp and null
						' EntityName2 values become empty strings, so the later INSERT ... SELECT
						' * carries those values over.
						CopyToTempTable(DtBusinessEntity, "TempBusinessEntity")
						Dim stringSql As String = "UPDATE TempBusinessEntity SET CompIsSelfComp = '0';
                                    UPDATE TempBusinessEntity SET EntityName2 = '' WHERE EntityName2 IS NULL;"
						CurrMdiHostVm.UpdateDetails(stringSql)
					End If
				Else
					result = "This DB file is not a correct database."
					Return result
				End If
			End If
			DtAccounts.Dispose()
		Catch ex As Exception
			' Any failure outside the inner Catch shows this year-specific message instead of the
			' exception text.
			MsgBox(accessMessageBoxError, MsgBoxStyle.Exclamation, "Import Prior Year Data")
		End Try
		Return result
	End Function

	''' <summary>
	''' Always returns an empty string. accessStateId becomes Nothing when no rows were read or an
	''' error occurs. TempStateId is cleared and refilled even when DtStateId is empty.
	''' </summary>
	Public Overrides Function LinkPreviousStateId(ByRef accessFilelocation As String, ByRef accessStateId As DataTable) As String
		_connectionString = "Data source=" & accessFilelocation & ";version=3;new=False"
		Try
			Dim sqlString = "Select * FROM StateCode ORDER BY Id;"
			Using conn As New SQLiteConnection(_connectionString)
				Try
					conn.Open()
					Using AccessCmd As New SQLiteCommand(sqlString, conn)
						AccessCmd.CommandText = sqlString
						Dim sqliteDb As New SQLiteDataAdapter
						With sqliteDb
							.SelectCommand = AccessCmd
							.Fill(DtStateId)
						End With
					End Using
				Catch ex As Exception
				Finally
				End Try
				SQLiteConnection.ClearAllPools()	 ' Close all connection so it would release the lock
				GC.Collect()	' Caling the garbage collector
				GC.WaitForPendingFinalizers()
				' This one-second pause runs on every call, after the pools are cleared and
				' finalizers have run.
				Thread.Sleep(1000)
			End Using
			If DtStateId.Rows.Count = 0 Then
				accessStateId = Nothing
			End If
			CopyToTempTable(DtStateId, "TempStateId")
		Catch ex As Exception
			accessStateId = Nothing
			MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Import Prior Year Data")
		End Try
		Return String.Empty
	End Function
	''' <summary>
	''' Works only on the rows DtPayers and DtRecipients hold when it is called. LinkPreviousPayers
	''' clears DtPayers after staging, so the payer loop can find no rows. The Finally block sets
	''' every status other than 'Imported' to 'Not Now', even if an error occurred.
	''' </summary>
	Public Overrides Function ArrangeColumns() As String
		Try
			' Standadize the data that comes from 
			' Clean data for all columns of correct order.
			' Convert to Zip code to normal format 
			' Remove the hyphen on the zipcode for Recipient and Company Sheet.
			If Not DtPayers.Columns.Contains("TaxIdAndName") Then
				Dim dc As New DataColumn() With {
					.ColumnName = "TaxIdAndName",
					.DataType = GetType(String)
				}
				DtPayers.Columns.Add(dc)
			End If
			Dim i As Integer
			Dim zipCode, taxId, name1, name2, taxIdAndName As String
			For i = 0 To DtPayers.Rows.Count - 1
				' A hyphen is removed only when the value ends with one, and then every hyphen
				' goes. Examples: "12345-" becomes "12345", "12-34-" becomes "1234", and
				' "12345-6789" is kept.
				If DtPayers.Rows(i)("ZIP").ToString() <> String.Empty Then
					zipCode = DtPayers.Rows(i)("ZIP").ToString()
					If StringUtil.GetRight(zipCode, 1) = "-" Then
						zipCode = Replace(zipCode, "-", "")
					End If
					DtPayers.Rows(i)("ZIP") = zipCode
				End If
				' A non-empty E_SSN replaces COMP_ID and is then blanked, so the combined key
				' below uses the SSN for those rows.
				If DtPayers.Rows(i)("E_SSN").ToString() <> String.Empty Then
					DtPayers.Rows(i)("COMP_ID") = DtPayers.Rows(i)("E_SSN")
					DtPayers.Rows(i)("E_SSN") = String.Empty
				End If
				taxId = DtPayers.Rows(i)("COMP_ID").ToString()
				name1 = DtPayers.Rows(i)("NAME").ToString()
				name2 = DtPayers.Rows(i)("NAME2").ToString()
				' Example: COMP_ID "123", NAME "A" and NAME2 "B" give "123", a tab, "A", a tab,
				' "B".
				taxIdAndName = taxId & vbTab & name1 & vbTab & name2
				DtPayers.Rows(i)("TaxIdAndName") = taxIdAndName
			Next
			Thread.Sleep(100)
			For i = 0 To DtRecipients.Rows.Count - 1
				If DtRecipients.Rows(i)("PROVINCE").ToString() <> String.Empty Then
					DtRecipients.Rows(i)("STATE") = DtRecipients.Rows(i)("PROVINCE")
					DtRecipients.Rows(i)("PROVINCE") = String.Empty
				End If
				If DtRecipients.Rows(i)("ZIP").ToString() <> String.Empty Then
					zipCode = DtRecipients.Rows(i)("ZIP").ToString()
					If StringUtil.GetRight(zipCode, 1) = "-" Then
						zipCode = Replace(zipCode, "-", "")
					End If
					DtRecipients.Rows(i)("ZIP") = zipCode
				End If
				' This runs after the ZIP cleanup, so a non-empty POSTALCODE replaces the ZIP
				' value; the same applies to PROVINCE replacing STATE above.
				If DtRecipients.Rows(i)("POSTALCODE").ToString() <> String.Empty Then
					DtRecipients.Rows(i)("ZIP") = DtRecipients.Rows(i)("POSTALCODE")
					DtRecipients.Rows(i)("POSTALCODE") = String.Empty
				End If
			Next
		Catch ex As Exception
			MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Arrange Columns")
		Finally
			Dim sqlString = "UPDATE Setting SET Status = 'Not Now' "
			sqlString &= "WHERE Status <> 'Imported';"
			CurrMdiHostVm.UpdateDetails(sqlString)
		End Try
		Return String.Empty
	End Function

	''' <summary>
	''' Reset Description field in BusinessEntity table to enable regenerate payerId number in next update of Filer table.
	''' </summary>
	Public Overrides Sub ResetBusinessEntityDescription()
		Dim sqlString As String
		sqlString = "UPDATE BusinessEntity SET Description = '';"
		CurrMdiHostVm.UpdateDetails(sqlString)
	End Sub
	''' <summary>
	''' Call this before CreateBusinessEntityRecipientsOfOnePayer with the same payerid; that method
	''' finds the new Filer through the Description tag set here. It returns False only for an empty
	''' id. Otherwise it returns True, even after an error that the Catch reports.
	''' </summary>
	Public Overrides Function CreateBusinessEntitySinglePayer(ByRef payerid As String) As Boolean
		If payerid = String.Empty Then
			Return False
		End If
		' This lookup runs outside the Try, so a payerid with no matching CompanyId throws to the
		' caller instead of showing a message.
		Dim iFoundIndex = DtViewPayers.Rows.IndexOf(DtViewPayers.Select("CompanyId=" + payerid)(0))
		Dim sqlString, newFilerId As String
		Try
			' Insert into BusinessEntity for current Filer.
			Dim compName1 As String = Convert.ToString(DtViewPayers.Rows(iFoundIndex)("entityname1"))
			Dim compName2 As String = Convert.ToString(DtViewPayers.Rows(iFoundIndex)("entityname2"))
			Dim fedId As String = Convert.ToString(DtViewPayers.Rows(iFoundIndex)("taxid"))
			Dim filerid As String = Convert.ToString(DtViewPayers.Rows(iFoundIndex)("CompanyId"))
			Dim compAddress1 As String = Convert.ToString(DtViewPayers.Rows(iFoundIndex)("addressStreetLine1"))
			Dim compAddress2 As String = Convert.ToString(DtViewPayers.Rows(iFoundIndex)("addressStreetLine2"))
			Dim compCity As String = Convert.ToString(DtViewPayers.Rows(iFoundIndex)("addressCity"))
			Dim compCountry As String = Convert.ToString(DtViewPayers.Rows(iFoundIndex)("addressCountryCode"))
			Dim compState As String = Convert.ToString(DtViewPayers.Rows(iFoundIndex)("addressStateOrProvince")).ToUpper
			Dim compPostalcode As String = Convert.ToString(DtViewPayers.Rows(iFoundIndex)("addressPostalCode"))
			Dim compPhone1 As String = Convert.ToString(DtViewPayers.Rows(iFoundIndex)("phone"))
			Dim compFax As String = Convert.ToString(DtViewPayers.Rows(iFoundIndex)("FAX"))
			Dim contactName As String = Convert.ToString(DtViewPayers.Rows(iFoundIndex)("compContactName"))
			Dim contactEmail As String = Convert.ToString(DtViewPayers.Rows(iFoundIndex)("compContactEmail"))
			Dim compKoP As String = Convert.ToString(DtViewPayers.Rows(iFoundIndex)("compKindOfPayer"))
			Dim compKoE As String = Convert.ToString(DtViewPayers.Rows(iFoundIndex)("compKindOfEmployer"))
			Dim officeCode As String = Convert.ToString(DtViewPayers.Rows(iFoundIndex)("OFFICECODE"))
			Dim bIsTaxIdSSN As String = Convert.ToString(DtViewPayers.Rows(iFoundIndex)("IsTaxIdSSN"))
			Dim personLastName As String = Convert.ToString(DtViewPayers.Rows(iFoundIndex)("persNameLast"))
			Dim personFirstName As String = Convert.ToString(DtViewPayers.Rows(iFoundIndex)("persNameFirst"))
			' converts the True and False, True and True to 1 and 1 
			If bIsTaxIdSSN = "False" Then
				bIsTaxIdSSN = "0"
			Else
				bIsTaxIdSSN = "1"
			End If
			sqlString = "INSERT INTO BusinessEntity (EntityName1, EntityName2, EntityType, Description, " &
			"AddressStreetLine1, AddressStreetLine2, AddressCity, AddressStateOrProvince, " &
			"AddressPostalCode, AddressCountryCode, Phone, Fax, TaxId, " &
			"IsTaxIdSSN, CompOfficeCode, CompContactName, CompContactEmail, " &
			"CompKindOfPayer, CompKindOfEmployer, PersNameLast, PersNameFirst, compIsSelfComp) " &
			"VALUES ('" & SqlText(Trim(compName1)) &
			"', '" & SqlText(Trim(compName2)) &
			"', '" & "C" & "', '" & SqlText(filerid) &
			"', '" & SqlText(compAddress1) & "', '" & SqlText(compAddress2) &
			"', '" & SqlText(compCity) & "', '" & SqlText(compState) &
			"', '" & SqlText(compPostalcode) & "', '" & SqlText(compCountry) &
			"', '" & SqlText(compPhone1) & "', '" & SqlText(compFax) &
			"', '" & SqlText(fedId) & "', '" & bIsTaxIdSSN &
			"', '" & SqlText(officeCode) & "', '" & SqlText(contactName) &
			"', '" & SqlText(contactEmail) & "', '" & SqlText(compKoP) &
			"', '" & SqlText(compKoE) & "', '" & SqlText(personLastName) &
			"', '" & SqlText(personFirstName) & "', '0')"

			DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, sqlString, Nothing)
			' Canvass BusinessEntity, FilerId to update  
			CurrMdiHostVm.UpdateDetails(QueryBuilder.ArrangePayerNameIfSelfComp)

			' Begin to update those BusinessEntityId column for other tables
			'1. Filer: based on the above businessId created for each filer.
			sqlString = "SELECT Id from BusinessEntity WHERE Description = '" & SqlText(payerid) & "';"
			' Rows(0) takes the first entity tagged with this payerid. Stale tags from an earlier
			' import would be found here too, which is why ResetBusinessEntityDescription exists.
			Dim filerEntityId As String = CurrMdiHostVm.GetDetails(sqlString).Rows(0)("Id").ToString()
			sqlString = "Insert into Filer (FilerEntityId) VALUES (" & CType(filerEntityId, Integer) & ");"
			DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, sqlString, Nothing)

			'Hidden state code for selected filer.
			sqlString = "INSERT INTO StateCode (StateCode, StateId) 
				SELECT StateCode, StateId from TempStateID where FilerID = @payerId"
			' The payer's state ids are moved from staging into StateCode without a FilerId and
			' then removed from TempStateId. The UPDATE below gives every StateCode row whose
			' FilerId is null the new Filer id.
			DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, sqlString, {New SQLiteParameter("@payerId", payerid)})
			sqlString = "DELETE FROM TempStateId WHERE FilerID = @payerId"
			DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, sqlString, {New SQLiteParameter("@payerId", payerid)})
			sqlString = "SELECT Id from Filer WHERE FilerEntityId = " & filerEntityId
			newFilerId = CurrMdiHostVm.GetDetails(sqlString).Rows(0)("Id").ToString()
			sqlString = "UPDATE StateCode SET FilerId = " & CType(newFilerId, Integer) & " WHERE FilerId is null;"
			DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, sqlString, Nothing)
		Catch ex As Exception
			MsgBox(ex.Message, MsgBoxStyle.Information, "Import Payer Data")
		End Try
		Return True
	End Function
	''' <summary>
	''' Insert all recipients of the selected payer into BusinessEntity table,
	''' then insert them into Recipient table and link each Recipient to the Filer.
	''' </summary>
	Public Overrides Function CreateBusinessEntityRecipientsOfOnePayer(ByRef payerid As String) As Boolean
		If payerid = String.Empty Then
			Return False
		End If
		Dim sqlString As String
		Try
			' if accessRecipients.Rows.Count > 0 then Insert into BusinessEntity using For-loop.
			Dim i As Integer
			' Then filter DtRecipients 
			For i = 0 To DtRecipientsPerPayer.Rows.Count - 1
				Dim compName2 As String = Convert.ToString(DtRecipientsPerPayer.Rows(i)("entityname2"))
				Dim entityType As String = "P"
				Dim taxId As String = Convert.ToString(DtRecipientsPerPayer.Rows(i)("taxid"))
				Dim filerid As String = payerid
				Dim compAddress1 As String = Convert.ToString(DtRecipientsPerPayer.Rows(i)("addressStreetLine1"))
				Dim compAddress2 As String = Convert.ToString(DtRecipientsPerPayer.Rows(i)("addressStreetLine2"))
				Dim compCity As String = Convert.ToString(DtRecipientsPerPayer.Rows(i)("addressCity"))
				Dim compCountry As String = Convert.ToString(DtRecipientsPerPayer.Rows(i)("addressCountryCode"))
				Dim compState As String = Convert.ToString(DtRecipientsPerPayer.Rows(i)("addressStateOrProvince")).ToUpper
				Dim compPostalcode As String = Convert.ToString(DtRecipientsPerPayer.Rows(i)("addressPostalCode"))
				Dim personLastName As String = Convert.ToString(DtRecipientsPerPayer.Rows(i)("persNameLast"))
				Dim personFirstName As String = Convert.ToString(DtRecipientsPerPayer.Rows(i)("persNameFirst"))
				Dim personMiddleName As String = Convert.ToString(DtRecipientsPerPayer.Rows(i)("persNameMiddle"))
				Dim personNameSuffix As String = Convert.ToString(DtRecipientsPerPayer.Rows(i)("persNameSuffix"))
				Dim bIsTaxIdSSN As String = Convert.ToString(DtRecipientsPerPayer.Rows(i)("IsTaxIdSSN"))
				' converts the True and False, True and True to 1 and 1.
				If bIsTaxIdSSN = "False" Then
					bIsTaxIdSSN = "0"
				Else
					bIsTaxIdSSN = "1"
				End If
				' Remove the special characters for string 
				compName2 = Replace(compName2, "'", "")
				personLastName = Replace(personLastName.Trim, "'", "")
				personFirstName = Replace(personFirstName.Trim, "'", "")
				personNameSuffix = Replace(personNameSuffix, "'", "")
				compAddress1 = Replace(compAddress1, "'", "")
				compAddress2 = Replace(compAddress2, "'", "")
				compCity = Replace(compCity, "'", "")

				' Add the recipient to BusinessEntity table.
				sqlString = "INSERT INTO BusinessEntity (EntityName2, EntityType, Description, " &
					"AddressStreetLine1, AddressStreetLine2, AddressCity, AddressStateOrProvince, " &
					"AddressPostalCode, AddressCountryCode, TaxId, " &
					"IsTaxIdSSN, PersNameLast, PersNameFirst, PersNameMiddle, PersNameSuffix, compIsSelfComp) " &
					"VALUES ('" & Trim(compName2) &
					"', '" & entityType &
					"', '" & SqlText(filerid) &
					"', '" & compAddress1 & "', '" & compAddress2 &
					"', '" & compCity & "', '" & SqlText(compState) &
					"', '" & SqlText(compPostalcode) & "', '" & SqlText(compCountry) &
					"', '" & SqlText(taxId) & "', '" & bIsTaxIdSSN &
					"', '" & personLastName &
					"', '" & personFirstName & "', '" & SqlText(personMiddleName.Trim.ToUpper) & "', '" & personNameSuffix & "', '0');"

				' Execute the command for adding the recipient
				DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, sqlString, Nothing)
			Next
			' Insert into recipient table 
			sqlString = "select filer.id as currentFiler from filer inner join BusinessEntity bus 
									on filer.FilerEntityId = bus.id And bus.Description = '" & SqlText(payerid) & "';"
			Dim currentFilerID = CurrMdiHostVm.GetDetails(sqlString).Rows(0)("currentFiler").ToString()
			Dim readOnlyRecipients As DataTable
			' Every 'P' entity tagged with this payer gets one Recipient row. This includes the
			' rows inserted by the loop above.
			sqlString = "select bus.id as RecipId from BusinessEntity bus where bus.EntityType = 'P' and bus.Description = '" & SqlText(payerid) & "';"
			readOnlyRecipients = CurrMdiHostVm.GetDetails(sqlString)
			' Insert all recipients into Recipient of Recipient table
			' then link Recipient to Filer
			If readOnlyRecipients.Rows.Count > 0 Then
				For i = 0 To readOnlyRecipients.Rows.Count - 1
					Dim businessId As String = Convert.ToString(readOnlyRecipients.Rows(i)("RecipId"))
					sqlString = "Insert into Recipient (RecipientEntityId, FilerId) VALUES (" & businessId & ", " & CType(currentFilerID, Integer) & ");"

					DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, sqlString, Nothing)
				Next
			End If
		Catch ex As Exception
			MsgBox(ex.Message, MsgBoxStyle.Information, "Import Payer Data")
		Finally
			Dim i As Integer
			' The loop runs backwards so that RemoveAt does not shift rows that have not been
			' checked yet.
			For i = DtViewPayers.Rows.Count - 1 To 0 Step -1
				If DtViewPayers.Rows(i)("CompanyId") = payerid Then
					DtViewPayers.Rows.RemoveAt(i)
				End If
			Next
			sqlString = "UPDATE Setting SET Status = 'Imported';"
			CurrMdiHostVm.UpdateDetails(sqlString)
			sqlString = "UPDATE BusinessEntity SET Description = '';"
			CurrMdiHostVm.UpdateDetails(sqlString)
		End Try
		Return True
	End Function

	Public Overrides Function CreateBusinessEntityAllPayers() As Boolean
		Try
			' Handle creating all payers from the beginning.
			Dim sqlString As String = "INSERT INTO BusinessEntity SELECT * FROM TempBusinessEntity;"
			DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, sqlString, Nothing)
			sqlString = "INSERT INTO Filer SELECT * FROM TempFiler;"
			DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, sqlString, Nothing)
			' State codes copied in bulk keep the FilerId they had in staging and are marked
			' 'Fixed'.
			sqlString = "INSERT INTO StateCode (StateCode, StateId, FilerId, Status) SELECT StateCode, StateId, FilerId, 'Fixed' FROM TempStateId;"
			DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, sqlString, Nothing)
			' Canvass BusinessEntity, FilerId to update  
			CurrMdiHostVm.UpdateDetails(QueryBuilder.ArrangePayerNameIfSelfComp)
		Catch ex As Exception
			MsgBox(ex.Message, MsgBoxStyle.Information, "Import Payer Data")
		End Try
		Return True
	End Function

	Public Overrides Function CreateBusinessEntityAllRecipients() As Boolean
		Try
			' Handle creating all recipients from the beginning.
			Dim sqlstring As String = "INSERT INTO Recipient SELECT * FROM TempRecipient;"
			DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, sqlstring, Nothing)
		Catch ex As Exception
			MsgBox(ex.Message, MsgBoxStyle.Information, "Import Payee Data")
		Finally
			' The Finally block runs even if the insert failed. It marks the import 'Imported' and
			' upper-cases middle names and state values across every BusinessEntity row, not only
			' the imported ones.
			Dim sqlString As String = "UPDATE Setting SET Status = 'Imported';"
			CurrMdiHostVm.UpdateDetails(sqlString)
			sqlString = "UPDATE BusinessEntity SET Description = '';"
			CurrMdiHostVm.UpdateDetails(sqlString)
			sqlString = "UPDATE BusinessEntity SET PersNameMiddle = upper(PersNameMiddle);"
			CurrMdiHostVm.UpdateDetails(sqlString)
			sqlString = "UPDATE BusinessEntity SET addressStateOrProvince = upper(addressStateOrProvince);"
			CurrMdiHostVm.UpdateDetails(sqlString)
		End Try
		Return True
	End Function

	Public Overrides Sub CreateEfileAccountforPreparer()
		' update Preparer table in taxyear admin to create account for partner if 
		' has not been created.
		If DtEfile.Rows.Count > 0 Then
			Dim sqlNotPartnerName As String
			Dim sqlPartnerName As String
			Dim sqlString As String = "SELECT PartnerWebsite From Preparer;"
			' The current PartnerWebsite is read outside the Try, so an empty Preparer table
			' throws to the caller.
			Dim PartnerName As String = CurrMdiHostVm.GetDetails(sqlString).Rows(0)("PartnerWebsite").ToString()
			Try
				Dim preparerFirstName As String = Convert.ToString(DtEfile.Rows(0)("PreparerFirstName"))
				Dim preparerLastName As String = Convert.ToString(DtEfile.Rows(0)("PreparerLastName"))
				Dim preparerName2 As String = Convert.ToString(DtEfile.Rows(0)("PreparerName2"))
				Dim preparerAddress1 As String = Convert.ToString(DtEfile.Rows(0)("PreparerAddress1"))
				Dim preparerAddress2 As String = Convert.ToString(DtEfile.Rows(0)("PreparerAddress2"))
				Dim preparerCity As String = Convert.ToString(DtEfile.Rows(0)("PreparerCity"))
				Dim preparerState As String = Convert.ToString(DtEfile.Rows(0)("PreparerState"))
				Dim preparerZipcode As String = Convert.ToString(DtEfile.Rows(0)("PreparerZipCode"))
				Dim preparerPhone As String = Convert.ToString(DtEfile.Rows(0)("PreparerPhone"))
				Dim preparerPhoneExt As String = Convert.ToString(DtEfile.Rows(0)("PreparerPhoneExt"))
				Dim preparerFax As String = Convert.ToString(DtEfile.Rows(0)("PreparerFax"))
				Dim preparerEmail As String = Convert.ToString(DtEfile.Rows(0)("PreparerEmail"))
				Dim contactUserId As String = Convert.ToString(DtEfile.Rows(0)("UserId"))
				Dim partnerWebsite As String = Convert.ToString(DtEfile.Rows(0)("PartnerWebsite"))
				Dim contactEfin = Convert.ToString(DtEfile.Rows(0)("InstallGuid"))
				Dim errorLink As String = Convert.ToString(DtEfile.Rows(0)("ErrorLink"))

				' The account fields are copied only when the prior and current partner websites
				' match, ignoring case; for example "Example.com" matches "example.com". Otherwise
				' only the contact fields are updated.
				If String.Compare(partnerWebsite, PartnerName, StringComparison.InvariantCultureIgnoreCase) = 0 Then
					sqlPartnerName = ", UserId = '" & SqlText(contactUserId) & "', " &
										 "PartnerWebsite = '" & SqlText(partnerWebsite) & "', " &
										 "InstallGuid = '" & SqlText(contactEfin) & "', " &
										 "IsUsed = 1, ErrorLink = '" & SqlText(errorLink) & "', " &
											  "IsAccountCreated = 1;"
				Else
					sqlPartnerName = ";"
				End If
				sqlNotPartnerName = "UPDATE Preparer SET PreparerFirstName = '" & SqlText(preparerFirstName) & "', " &
								"PreparerLastName = '" & SqlText(preparerLastName) & "', " &
								"PreparerName2 = '" & SqlText(preparerName2) & "', " &
								"PreparerAddress1 = '" & SqlText(preparerAddress1) & "', " &
								"PreparerAddress2 = '" & SqlText(preparerAddress2) & "', " &
								"PreparerCity = '" & SqlText(preparerCity) & "', " &
								"PreparerState = '" & SqlText(preparerState) & "', " &
								"PreparerZipCode = '" & SqlText(preparerZipcode) & "', " &
								"PreparerPhone = '" & SqlText(preparerPhone) & "', " &
								"PreparerPhoneExt = '" & SqlText(preparerPhoneExt) & "', " &
								"PreparerFax = '" & SqlText(preparerFax) & "', " &
								"PreparerEmail = '" & SqlText(preparerEmail) & "'"
				' The combined UPDATE has no WHERE clause, so it writes every Preparer row.
				' Nothing is written when the prior email is empty.
				If Not String.IsNullOrEmpty(preparerEmail) Then ' Required
					DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, sqlNotPartnerName & sqlPartnerName, Nothing)
				End If
			Catch ex As Exception
				MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Import Prior Year Data")
			End Try
		End If
	End Sub

	Public Overrides Sub UpdateFormAlignments()
		Dim startingRowMin As Integer = DtFormAlignments.Rows.Count
	End Sub

	Public Overrides Sub UpdateStateOrProvince()
		' Replaces a state or province name with its code when the country and the full name match
		' a lkupStateOrProvince row. Values already stored as codes do not match a name and stay
		' as they are.
		Dim sqlString As String = "Update Bus SET Bus.AddressStateOrProvince = stpr.StateOrProvinceCode from BusinessEntity Bus inner join lkupStateOrProvince stpr on Bus.AddressCountryCode = stpr.CountryCode and Bus.AddressStateOrProvince = stpr.Name;"
		CurrMdiHostVm.UpdateDetails(sqlString)
	End Sub
	Public Overrides Function CheckIsRegistration() As String
		Return CurrMdiHostVm.CheckRegistration()
	End Function

	''' <summary>
	''' Copy Record from Access file to Sqlite file. 
	''' </summary>
	Private Sub CopyToTempTable(ByRef source As DataTable, ByRef destination As String)
		Try
			DbUtils.ExecuteSqLiteNonQuery(Base.DataConnString, "DELETE FROM " & destination & ";", Nothing)
			Dim columnNames As String = ""
			Dim sqliteColumnNames As String = ""
			For Each dc As DataColumn In source.Columns
				columnNames &= dc.ColumnName & ", "
				sqliteColumnNames &= "@" & dc.ColumnName & ", "
			Next
			' Removes last comma
			columnNames = columnNames.Substring(0, columnNames.Length - 2)
			sqliteColumnNames = sqliteColumnNames.Substring(0, sqliteColumnNames.Length - 2)
			Dim sqlString As String = "INSERT INTO " & destination & "(" & columnNames & ") values ( " & sqliteColumnNames & " )"

			Using conn As New SQLiteConnection(Base.DataConnString)
				Try
					conn.Open()
					' All rows commit together. An insert error skips Commit, so nothing from this
					' call is kept, and its message is shown.
					Dim tr As SQLiteTransaction = conn.BeginTransaction(IsolationLevel.ReadCommitted)
					Using AccessCmd As New SQLiteCommand(sqlString, conn)
						AccessCmd.CommandText = sqlString
						For Each dc As DataColumn In source.Columns
							Dim param As New SQLiteParameter("@" & dc.ColumnName)
							AccessCmd.Parameters.Add(param)
						Next
						For Each dr As DataRow In source.Rows
							Dim i As Integer = 0
							For Each param As SQLiteParameter In AccessCmd.Parameters
								param.Value = dr(i)
								i += 1
							Next
							AccessCmd.ExecuteNonQuery()
						Next
						tr.Commit()
					End Using
				Catch ex As Exception
					MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Import Prior Year Data")
				Finally
				End Try
			End Using
			' The database is compacted after each copy, including one that was rolled back.
			CurrMdiHostVm.CompactDb()
		Catch ex As Exception
			MsgBox(ex.Message, MsgBoxStyle.Exclamation, "Import Prior Year Data")
		End Try
	End Sub
	''' <summary>
	''' A SQLite database file begins with the ASCII text "SQLite format 3". A missing, unreadable
	''' or too-short file returns False instead of throwing.
	''' </summary>
	Public Overrides Function IsSqliteDb(uPath As String) As Boolean
		Try
			Using fs As New FileStream(uPath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
				Dim header = New Byte(16) {}
				fs.Read(header, 0, 16)
				fs.Close()
				Return Encoding.ASCII.GetString(header).Contains("SQLite format")
			End Using
		Catch : Return False
		End Try
	End Function

	''' <summary>
	''' Doubles single quotes so a value can be placed inside a SQL string literal.
	''' </summary>
	Private Shared Function SqlText(value As String) As String
		' Example: O'Neil becomes O''Neil, which SQL reads back as O'Neil inside quotes.
		Return Replace(value, "'", "''")
	End Function

End Class
