' Builds the recipient lists shown in a pair of data grids for one selected IRS form type, and
' keeps the host's shared filer list refreshed. Each Populate method builds a SQL string around
' the per-form table name from GetFormTable and runs it through the host view model's GetDetails.
' It then decrypts the TaxId column into RecipientTIN, may drop some rows, binds the DataTable to
' the passed grid and clears its selection. The NotFill methods list a filer's recipients that
' have no row yet in the form table, and the Filled methods list recipients that have a finished
' form row. The Change variants add a case-insensitive text search done in memory. SetRecordCount
' reads the grids' current row counts, so its labels reflect whatever was last bound.
Imports System.Windows.Forms
Imports LanraNix.Utilities
Imports LanraNix.TaxSoftware.Enums

Public Class DataListVm
    Inherits _BaseVM

    ''' <summary>
    ''' Host view model supplied at construction; every query goes through its GetDetails, and it is
    ''' handed to each FilerVm built in GetFilers.
    ''' </summary>
    Private ReadOnly _currMdiHostVm As MdiHostVM
    ''' <summary>
    ''' The New BindingList here is replaced in the constructor by the host's own list, so this view
    ''' model and the host share one collection and changes made through either are seen by both.
    ''' </summary>
    Property Filers As New System.ComponentModel.BindingList(Of FilerVm)
    ''' <summary>
    ''' Chooses the form table in GetFormTable, plus the extra SQL filters, row removals and label
    ''' wording in every Populate method and in SetRecordCount.
    ''' </summary>
    Property SelectedIrsForm As IrsFormType

    ''' <summary>
    ''' Needs a non-null host, since its Filers list is read here and it serves every query
    ''' afterwards.
    ''' </summary>
    Sub New(currentMdiHostVm As MdiHostVM, formType As IrsFormType)
        _currMdiHostVm = currentMdiHostVm
        Filers = currentMdiHostVm.Filers
        SelectedIrsForm = formType
    End Sub

    ''' <summary>
    ''' Always returns an empty dictionary, so callers find no entries for this view model.
    ''' </summary>
    Public Overrides Function IsValid() As Dictionary(Of String, String)
        Return New Dictionary(Of String, String)
    End Function

    ''' <summary>
    ''' Reloads the shared Filers list from the context and returns a message for the caller to
    ''' show. It returns an empty string when at least one filer was loaded.
    ''' </summary>
    Function GetFilers() As String
        ' The query is deferred, so it runs once for Any below and again for the For Each loop.
        Dim filerIds = (From f In _Context.Filers Select f.Id)
        ' Clearing happens before the empty check, so with no filers the shared list is left empty
        ' rather than holding earlier entries.
        Filers.Clear()

        If Not filerIds.Any Then
            Return "There are no filers/payers"
        End If
        ' Each FilerVm is built from the host and an id; with filer ids 4, 7 and 9 the list ends
        ' with three items in query order.
        For Each filerId As Integer In filerIds
            Filers.Add(New FilerVm(_currMdiHostVm, filerId))
        Next
        Return String.Empty
    End Function

    Public Overrides Function CancelEdit() As String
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


    Public Overrides Function GetData(id As Integer) As String
        Throw New NotImplementedException()
    End Function

    Public Overrides Function Update() As Dictionary(Of String, String)
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Fills the grid with the filer's recipients that have no row in the current form table,
    ''' limited to recipients whose address country code appears in ACACountry.
    ''' </summary>
    Public Sub PopulateACANotFillRecipients(id As Integer, dgv As DataGridView)
        ' The NOT EXISTS subquery excludes recipients that already have a row in the form table.
        ' The join on ACACountry.Code keeps only matching countries, and DISTINCT removes
        ' duplicates the join could produce. No ORDER BY is added here.
        Dim sSQL As String = "Select distinct recip.RecipientEntityId As Id," & _
                " bus.TaxId as RecipientTIN, bus.PersNameFirst as RecipientFirstName, bus.PersNameLast as RecipientLastName," &
                " bus.EntityName2 as RecipientCompanyName, recip.Id as RecipId" &
                " From Recipient recip, BusinessEntity bus, ACACountry" &
                " Where Not exists (select * from " & GetFormTable() & " where " & GetFormTable() & ".RecipientId = recip.Id )" &
                " And bus.id = recip.RecipientEntityId" &
                " And bus.AddressCountryCode = ACACountry.Code" &
                " And recip.FilerId = " & id


        ' The id parameter is concatenated into the SQL as a number compared with recip.FilerId,
        ' so it must be the filer's Id.
        Dim dt As DataTable = _currMdiHostVm.GetDetails(sSQL)

        ' TaxId is stored encrypted; it is decrypted in place so the grid and the removal step
        ' below both work on the plain value.
        For i As Integer = 0 To dt.Rows.Count - 1
            dt.Rows(i)("RecipientTIN") = DataEncryption.Decrypt(CType(dt.Rows(i)("RecipientTIN"), String))
        Next


        ' Only for these nine form types, rows with an empty TIN or a TIN starting with "9" are
        ' removed after decryption.
        If SelectedIrsForm = IrsFormType.W2 Or SelectedIrsForm = IrsFormType.W2C Or SelectedIrsForm = IrsFormType.Employee1095 Or SelectedIrsForm = IrsFormType.FormVariant1095C Or
                SelectedIrsForm = IrsFormType.Variant5498 Or SelectedIrsForm = IrsFormType.FormVariant5498SA Or SelectedIrsForm = IrsFormType.HealthCoverageTaxCredit3921 Or
                SelectedIrsForm = IrsFormType.HealthCoverageTaxCredit3922 Or SelectedIrsForm = IrsFormType.FormVariant1098E Then

            ' Walks from the last row to the first so that RemoveAt does not shift the rows still
            ' to be visited; a forward loop would skip the row after each removal.
            For i As Integer = dt.Rows.Count - 1 To 0 Step -1
                Dim employeeTIN As String = dt.Rows(i)("RecipientTIN").ToString
                If String.IsNullOrEmpty(employeeTIN) Then
                    dt.Rows.RemoveAt(i)
                Else
                    ' Checks only the first character of the decrypted value; with "912345678" the
                    ' row is dropped, with "123456789" it stays.
                    If employeeTIN.Substring(0, 1) = "9" Then
                        dt.Rows.RemoveAt(i)
                    End If
                End If
            Next
        End If

        ' The grid is bound to the whole table, so every selected column, including RecipId,
        ' reaches the grid.
        dgv.DataSource = dt
        dgv.ClearSelection()
    End Sub


    ''' <summary>
    ''' Same not-yet-filed listing without the country join, with extra per-form restrictions and
    ''' ordering by Id descending.
    ''' </summary>
    Public Sub PopulateNotFillRecipients(id As Integer, dgv As DataGridView)
        Dim ssql As String = "Select distinct recip.RecipientEntityId As Id," &
                " bus.TaxId as RecipientTIN, bus.PersNameFirst as RecipientFirstName, bus.PersNameLast as RecipientLastName," &
                " bus.EntityName2 as RecipientCompanyName, recip.Id as RecipId" &
                " From Recipient recip, BusinessEntity bus" &
                " Where Not exists (select * from " & GetFormTable() & " where " & GetFormTable() & ".RecipientId = recip.Id )" &
                " And bus.id = recip.RecipientEntityId" &
                " And recip.FilerId = " & id

        ' For these types only recipients with an empty EntityName2 and IsTaxIdSSN = 1 are listed.
        ' ORDER BY is part of every branch's text because it must come after all WHERE conditions.
        If Me.SelectedIrsForm = IrsFormType.W2 Then
            ssql &= " And bus.EntityName2 = '' And IsTaxIdSSN = 1 order by id desc"
        ElseIf Me.SelectedIrsForm = IrsFormType.FormTuitionPayments Then
            ssql &= " And bus.EntityName2 = '' And IsTaxIdSSN = 1 order by id desc"
        ElseIf Me.SelectedIrsForm = IrsFormType.W2C Then
            ssql &= " And bus.EntityName2 = '' And IsTaxIdSSN = 1 order by id desc"
        ElseIf Me.SelectedIrsForm = IrsFormType.FormVariant5498ESA Then
            ssql &= " And bus.EntityName2 = '' order by id desc"
        ElseIf Me.SelectedIrsForm = IrsFormType.W2G Then
            ssql &= " And bus.EntityName2 = '' And IsTaxIdSSN = 1 order by id desc"
        ElseIf Me.SelectedIrsForm = IrsFormType.HealthCoverageTaxCredit3921 Then
            ssql &= " And bus.EntityName2 = '' And IsTaxIdSSN = 1 order by id desc"
        ElseIf Me.SelectedIrsForm = IrsFormType.HealthCoverageTaxCredit3922 Then
            ssql &= " And bus.EntityName2 = '' And IsTaxIdSSN = 1 order by id desc"
        ElseIf Me.SelectedIrsForm = IrsFormType.FormVariant5498SA Then
            ssql &= " And bus.EntityName2 = '' And IsTaxIdSSN = 1 order by id desc"
        ElseIf SelectedIrsForm = IrsFormType.FormVariant1098E Then
            ssql &= " And bus.EntityName2 = '' And IsTaxIdSSN = 1 order by id desc"
        Else
            ssql &= " order by id desc"
        End If

        ' Decryption must run before the removal loop, which reads RecipientTIN as plain text.
        Dim dt As DataTable = _currMdiHostVm.GetDetails(ssql)
        For i As Integer = 0 To dt.Rows.Count - 1
            dt.Rows(i)("RecipientTIN") = DataEncryption.Decrypt(CType(dt.Rows(i)("RecipientTIN"), String))
        Next
        If SelectedIrsForm = IrsFormType.W2 Or SelectedIrsForm = IrsFormType.W2C Or SelectedIrsForm = IrsFormType.Employee1095 Or SelectedIrsForm = IrsFormType.FormVariant1095C Or
                SelectedIrsForm = IrsFormType.Variant5498 Or SelectedIrsForm = IrsFormType.FormVariant5498SA Or SelectedIrsForm = IrsFormType.HealthCoverageTaxCredit3921 Or
                SelectedIrsForm = IrsFormType.HealthCoverageTaxCredit3922 Or SelectedIrsForm = IrsFormType.FormVariant1098E Then

            For i As Integer = dt.Rows.Count - 1 To 0 Step -1
                Dim employeeTIN As String = dt.Rows(i)("RecipientTIN").ToString
                If String.IsNullOrEmpty(employeeTIN) Then
                    dt.Rows.RemoveAt(i)
                Else
                    If employeeTIN.Substring(0, 1) = "9" Then
                        dt.Rows.RemoveAt(i)
                    End If
                End If
            Next
        End If

        dgv.DataSource = dt
        dgv.ClearSelection()
    End Sub

    ''' <summary>
    ''' Search version of PopulateNotFillRecipients: same base query, then it keeps rows whose text
    ''' contains hasText, ignoring case, and copies them into a new table.
    ''' </summary>
    Public Sub PopulateNotFillRecipientsChange(id As Integer, dgv As DataGridView, hasText As String)

        Dim ssql As String = "Select distinct recip.RecipientEntityId As Id," &
        " bus.TaxId as RecipientTIN, bus.PersNameFirst as RecipientFirstName, bus.PersNameLast as RecipientLastName," &
        " bus.EntityName2 as RecipientCompanyName, recip.Id as RecipId" &
        " From Recipient recip, BusinessEntity bus" &
        " Where Not exists (select * from " & GetFormTable() & " where " & GetFormTable() & ".RecipientId = recip.Id )" &
        " And bus.id = recip.RecipientEntityId" &
        " And recip.FilerId = " & id

        ' The branch list here covers more types than PopulateNotFillRecipients (5498 and the 1095
        ' types) and requires IsTaxIdSSN = 1 for 5498-ESA. Search results can therefore be
        ' narrower than the unfiltered list for those types.
        If Me.SelectedIrsForm = IrsFormType.W2 Then
            ssql &= " And bus.EntityName2 = '' And IsTaxIdSSN = 1 order by id desc"
        ElseIf Me.SelectedIrsForm = IrsFormType.FormTuitionPayments Then
            ssql &= " And bus.EntityName2 = '' And IsTaxIdSSN = 1 order by id desc"
        ElseIf Me.SelectedIrsForm = IrsFormType.FormVariant5498ESA Then
            ssql &= " And bus.EntityName2 = '' And IsTaxIdSSN = 1 order by id desc"
        ElseIf Me.SelectedIrsForm = IrsFormType.FormVariant1098E Then
            ssql &= " And bus.EntityName2 = '' And IsTaxIdSSN = 1 order by id desc"
        ElseIf Me.SelectedIrsForm = IrsFormType.HealthCoverageTaxCredit3921 Then
            ssql &= " And bus.EntityName2 = '' And IsTaxIdSSN = 1 order by id desc"
        ElseIf Me.SelectedIrsForm = IrsFormType.W2C Then
            ssql &= " And bus.EntityName2 = '' And IsTaxIdSSN = 1 order by id desc"
        ElseIf Me.SelectedIrsForm = IrsFormType.HealthCoverageTaxCredit3922 Then
            ssql &= " And bus.EntityName2 = '' And IsTaxIdSSN = 1 order by id desc"
        ElseIf Me.SelectedIrsForm = IrsFormType.W2G Then
            ssql &= " And bus.EntityName2 = '' And IsTaxIdSSN = 1 order by id desc"
        ElseIf SelectedIrsForm = IrsFormType.Variant5498 Then
            ssql &= " And bus.EntityName2 = '' And IsTaxIdSSN = 1 order by id desc"
        ElseIf SelectedIrsForm = IrsFormType.FormVariant5498SA Then
            ssql &= " And bus.EntityName2 = '' And IsTaxIdSSN = 1 order by id desc"
        ElseIf SelectedIrsForm = IrsFormType.Employee1095 Then
            ssql &= " And bus.EntityName2 = '' And IsTaxIdSSN = 1 order by id desc"
        ElseIf SelectedIrsForm = IrsFormType.FormVariant1095C Then
            ssql &= " And bus.EntityName2 = '' And IsTaxIdSSN = 1 order by id desc"
        Else
            ssql &= " order by id desc"
        End If

        ' Each row is turned into "TIN last first company", with the names lowercased, and kept
        ' when the lowercased search text occurs anywhere in it. With last name "Smith" and first
        ' name "Ann", "smith a" matches across the space. An empty hasText matches every row
        ' because the built string is never empty.
        Dim matchingRows = _currMdiHostVm.GetDetails(ssql) _
            .AsEnumerable.Where(Function(i) (DataEncryption.Decrypt(i("RecipientTIN")).ToString +
                                       " " + i("RecipientLastName").ToLower +
                                       " " + i("RecipientFirstName").ToLower +
                                       " " + i("RecipientCompanyName").ToLower).ToString.LastIndexOf(hasText.ToLower) > -1).ToList
        ' A fresh table is built because matchingRows is a list of rows that still belong to the
        ' query's table; its columns are untyped and receive string values.
        Dim dt As New DataTable
        dt.Columns.Add("Id")
        dt.Columns.Add("RecipientTIN")
        dt.Columns.Add("RecipientFirstName")
        dt.Columns.Add("RecipientLastName")
        dt.Columns.Add("RecipientCompanyName")
        dt.Columns.Add("RecipId")

        Dim newRow As DataRow

        For i As Integer = 0 To matchingRows.Count - 1
            newRow = dt.NewRow
            newRow("Id") = matchingRows(i)("Id").ToString
            ' Decrypted again here because the filter above worked on a temporary string and left
            ' the source rows encrypted.
            newRow("RecipientTIN") = DataEncryption.Decrypt(matchingRows(i)("RecipientTIN")).ToString
            newRow("RecipientFirstName") = matchingRows(i)("RecipientFirstName").ToString
            newRow("RecipientLastName") = matchingRows(i)("RecipientLastName").ToString
            newRow("RecipientCompanyName") = matchingRows(i)("RecipientCompanyName").ToString
            newRow("RecipId") = matchingRows(i)("RecipId").ToString
            dt.Rows.Add(newRow)
        Next

        ' The removal runs after the search, so a row can match the text and still be dropped for
        ' an empty or "9"-leading TIN.
        If SelectedIrsForm = IrsFormType.W2 Or SelectedIrsForm = IrsFormType.W2C Or SelectedIrsForm = IrsFormType.Employee1095 Or SelectedIrsForm = IrsFormType.FormVariant1095C Or
                SelectedIrsForm = IrsFormType.Variant5498 Or SelectedIrsForm = IrsFormType.FormVariant5498SA Or SelectedIrsForm = IrsFormType.HealthCoverageTaxCredit3921 Or
                SelectedIrsForm = IrsFormType.HealthCoverageTaxCredit3922 Or SelectedIrsForm = IrsFormType.FormVariant1098E Then

            For i As Integer = dt.Rows.Count - 1 To 0 Step -1
                Dim employeeTIN As String = dt.Rows(i)("RecipientTIN").ToString
                If String.IsNullOrEmpty(employeeTIN) Then
                    dt.Rows.RemoveAt(i)
                Else
                    If employeeTIN.Substring(0, 1) = "9" Then
                        dt.Rows.RemoveAt(i)
                    End If
                End If
            Next
        End If

        dgv.DataSource = dt
        dgv.ClearSelection()
    End Sub

    ''' <summary>
    ''' Lists the filer's recipients that have a finished row (IsFinished = 1) in the form table,
    ''' adding that row's ClientId.
    ''' </summary>
    Public Sub PopulateFilledRecipients(id As Integer, dgv As DataGridView, notEfileFiling As Int32)
        ' This is an inner join with the form table, so recipients with no form row are absent. A
        ' recipient with several finished rows yields one line per distinct ClientId.
        Dim ssql As String = "Select distinct recip.RecipientEntityId As Id," &
        " bus.TaxId as RecipientTIN, bus.PersNameFirst as RecipientFirstName, bus.PersNameLast as RecipientLastName," &
        " bus.EntityName2 as RecipientCompanyName, recip.Id as RecipId, irs.ClientId as ClientId" &
        " from BusinessEntity bus, Recipient recip, " & GetFormTable() & " irs" &
        " where recip.RecipientEntityId = bus.Id" &
        " And irs.RecipientId = recip.Id" &
        " And irs.IsFinished = 1 " &
        " and recip.FilerId = " & id

        ' For ACAFormW2, void rows are excluded, and so are rows whose isEFile equals
        ' notEfileFiling.
        If SelectedIrsForm = IrsFormType.ACAFormW2 Then
            ssql = ssql & " and irs.isvoid = 0" & " and irs.isEFile <> " & notEfileFiling
        End If

        If SelectedIrsForm = IrsFormType.ACAFormW2C Then
            ssql = ssql & "and irs.isEFile <> " & notEfileFiling
        End If

        ' Unlike the NotFill methods, no row removal or ordering is applied.
        Dim dt As DataTable = _currMdiHostVm.GetDetails(ssql)

        For i As Integer = 0 To dt.Rows.Count - 1
            dt.Rows(i)("RecipientTIN") = DataEncryption.Decrypt(CType(dt.Rows(i)("RecipientTIN"), String))
        Next

        dgv.DataSource = dt
        dgv.ClearSelection()
    End Sub

    ''' <summary>
    ''' Finished-form listing that shows the corrected SSN and names from the form row, falling back
    ''' to the recipient's base entity values.
    ''' </summary>
    Public Sub PopulateW2CFilledRecipients(id As Integer, dgv As DataGridView, notEfileFiling As Int32)
        ' Both corrected (Corr_) and base (B-prefixed) values are selected so the loop below can
        ' pick between them per row.
        Dim ssql As String = "Select distinct recip.RecipientEntityId As Id," &
        " irs.Corr_SSN as RecipientTIN, irs.Corr_FirstName as RecipientFirstName, irs.Corr_LastName as RecipientLastName," &
        " bus.TaxId as BRecipientTIN, bus.PersNameFirst as BRecipientFirstName, bus.PersNameLast as BRecipientLastName," &
        " bus.EntityName2 as RecipientCompanyName, recip.Id as RecipId, irs.ClientId as ClientId" &
        " from BusinessEntity bus, Recipient recip, " & GetFormTable() & " irs" &
        " where recip.RecipientEntityId = bus.Id" &
        " And irs.RecipientId = recip.Id" &
        " And irs.IsFinished = 1 and recip.FilerId = " & id
        If SelectedIrsForm = IrsFormType.ACAFormW2C Then
            ssql = ssql & "and irs.isEFile <> " & notEfileFiling
        End If

        Dim dt As DataTable = _currMdiHostVm.GetDetails(ssql)

        ' A row whose corrected first name is empty takes its TIN and both names from the base
        ' entity; otherwise the corrected SSN is decrypted and the corrected names are kept. The
        ' B-prefixed columns stay in the bound table.
        For i As Integer = 0 To dt.Rows.Count - 1
            If String.IsNullOrEmpty(dt.Rows(i)("RecipientFirstName").ToString) Then
                dt.Rows(i)("RecipientTIN") = DataEncryption.Decrypt(CType(dt.Rows(i)("BRecipientTIN"), String))
                dt.Rows(i)("RecipientFirstName") = dt.Rows(i)("BRecipientFirstName")
                dt.Rows(i)("RecipientLastName") = dt.Rows(i)("BRecipientLastName")
            Else
                dt.Rows(i)("RecipientTIN") = DataEncryption.Decrypt(CType(dt.Rows(i)("RecipientTIN"), String))
            End If
        Next
        dgv.DataSource = dt
        dgv.ClearSelection()
    End Sub

    ''' <summary>
    ''' Search version of PopulateW2CFilledRecipients.
    ''' </summary>
    Public Sub PopulateFilledW2CRecipientsChange(id As Integer, dgv As DataGridView, hasText As String)
        Dim ssql As String = "Select distinct recip.RecipientEntityId As Id," &
        " irs.Corr_SSN as RecipientTIN, irs.Corr_FirstName as RecipientFirstName, irs.Corr_LastName as RecipientLastName," &
        " bus.TaxId as BRecipientTIN, bus.PersNameFirst as BRecipientFirstName, bus.PersNameLast as BRecipientLastName," &
        " bus.EntityName2 as RecipientCompanyName, recip.Id as RecipId, irs.ClientId as ClientId" &
        " from BusinessEntity bus, Recipient recip, " & GetFormTable() & " irs" &
        " where recip.RecipientEntityId = bus.Id" &
        " And irs.RecipientId = recip.Id" &
        " And irs.IsFinished = 1 and recip.FilerId = " & id

        ' Void rows are excluded for every type except ACAFormW2C.
        If SelectedIrsForm <> IrsFormType.ACAFormW2C Then ssql &= " and irs.IsVoid=0"

        ' Matching uses the corrected columns, so the base-entity fallback below changes only what
        ' is shown, not which rows match.
        Dim matchingRows = _currMdiHostVm.GetDetails(ssql).
            AsEnumerable.Where(Function(i) (DataEncryption.Decrypt(i("RecipientTIN")).ToString +
                                       " " + i("RecipientLastName").ToLower +
                                       " " + i("RecipientFirstName").ToLower +
                                       " " + i("RecipientCompanyName").ToLower).ToString.LastIndexOf(hasText.ToLower) > -1).ToList

        ' ClientId is carried into the result so the grid keeps the form row's client value; the
        ' B-prefixed columns are not copied.
        Dim dt As New DataTable
        dt.Columns.Add("Id")
        dt.Columns.Add("RecipientTIN")
        dt.Columns.Add("RecipientFirstName")
        dt.Columns.Add("RecipientLastName")
        dt.Columns.Add("RecipientCompanyName")
        dt.Columns.Add("RecipId")
        dt.Columns.Add("ClientId")

        Dim newRow As DataRow
        For i As Integer = 0 To matchingRows.Count - 1
            newRow = dt.NewRow
            newRow("Id") = matchingRows(i)("Id").ToString
            newRow("RecipId") = matchingRows(i)("RecipId").ToString
            newRow("ClientId") = matchingRows(i)("ClientId").ToString
            newRow("RecipientCompanyName") = matchingRows(i)("RecipientCompanyName").ToString
            ' Same per-row choice as PopulateW2CFilledRecipients: an empty corrected first name
            ' switches the TIN and both names to the base entity.
            If String.IsNullOrEmpty(matchingRows(i)("RecipientFirstName").ToString) Then
                newRow("RecipientTIN") = DataEncryption.Decrypt(matchingRows(i)("BRecipientTIN")).ToString
                newRow("RecipientFirstName") = matchingRows(i)("BRecipientFirstName").ToString
                newRow("RecipientLastName") = matchingRows(i)("BRecipientLastName").ToString
            Else
                newRow("RecipientTIN") = DataEncryption.Decrypt(matchingRows(i)("RecipientTIN")).ToString
                newRow("RecipientFirstName") = matchingRows(i)("RecipientFirstName").ToString
                newRow("RecipientLastName") = matchingRows(i)("RecipientLastName").ToString
            End If
            dt.Rows.Add(newRow)
        Next
        dgv.DataSource = dt
        dgv.ClearSelection()
    End Sub

    ''' <summary>
    ''' Search version of PopulateFilledRecipients, using the base entity's TIN and names.
    ''' </summary>
    Public Sub PopulateFilledRecipientsChange(id As Integer, dgv As DataGridView, hasText As String)
        Dim ssql As String = "Select distinct recip.RecipientEntityId As Id," &
        " bus.TaxId as RecipientTIN, bus.PersNameFirst as RecipientFirstName, bus.PersNameLast as RecipientLastName," &
        " bus.EntityName2 as RecipientCompanyName, recip.Id as RecipId, irs.ClientId as ClientId" &
        " from BusinessEntity bus, Recipient recip, " & GetFormTable() & " irs" &
        " where recip.RecipientEntityId = bus.Id" &
        " And irs.RecipientId = recip.Id" &
        " And irs.IsFinished = 1 and recip.FilerId = " & id

        ' Void rows are excluded unless the type is W2 or W2C; the isEFile condition of
        ' PopulateFilledRecipients is not applied here.
        If SelectedIrsForm <> IrsFormType.W2 And SelectedIrsForm <> IrsFormType.W2C Then
            ssql &= " and irs.IsVoid=0"
        End If

        ' Same matching rule as the other search methods: the lowercased "TIN last first company"
        ' text must contain the lowercased search text.
        Dim matchingRows = _currMdiHostVm.GetDetails(ssql).
            AsEnumerable.Where(Function(i) (DataEncryption.Decrypt(i("RecipientTIN")).ToString +
                                       " " + i("RecipientLastName").ToLower +
                                       " " + i("RecipientFirstName").ToLower +
                                       " " + i("RecipientCompanyName").ToLower).ToString.LastIndexOf(hasText.ToLower) > -1).ToList

        Dim dt As New DataTable
        dt.Columns.Add("Id")
        dt.Columns.Add("RecipientTIN")
        dt.Columns.Add("RecipientFirstName")
        dt.Columns.Add("RecipientLastName")
        dt.Columns.Add("RecipientCompanyName")
        dt.Columns.Add("RecipId")
        dt.Columns.Add("ClientId")

        Dim newRow As DataRow

        For i As Integer = 0 To matchingRows.Count - 1
            newRow = dt.NewRow
            newRow("Id") = matchingRows(i)("Id").ToString
            newRow("RecipientTIN") = DataEncryption.Decrypt(matchingRows(i)("RecipientTIN")).ToString
            newRow("RecipientFirstName") = matchingRows(i)("RecipientFirstName").ToString
            newRow("RecipientLastName") = matchingRows(i)("RecipientLastName").ToString
            newRow("RecipientCompanyName") = matchingRows(i)("RecipientCompanyName").ToString
            newRow("RecipId") = matchingRows(i)("RecipId").ToString
            newRow("ClientId") = matchingRows(i)("ClientId").ToString
            dt.Rows.Add(newRow)
        Next

        dgv.DataSource = dt
        dgv.ClearSelection()
    End Sub

    ''' <summary>
    ''' Maps SelectedIrsForm to the name of the table holding that form's rows. Every Populate
    ''' method pastes the result into its SQL, both in FROM and in the NOT EXISTS subquery.
    ''' </summary>
    Function GetFormTable() As String
        Select Case SelectedIrsForm
            Case IrsFormType.MISC
                Return "IrsFormData1099Misc"
            Case IrsFormType.NEC
                Return "IrsFormData1099Nec"
            Case IrsFormType.W2G
                Return "IrsFormDataW2G"
            Case IrsFormType.W2C
                Return "IrsFormDataW2C"
            Case IrsFormType.SA
                Return "IrsFormData1099Sa"
            Case IrsFormType.LTC
                Return "IrsFormData1099Ltc"
            Case IrsFormType.W2
                Return "IrsFormDataW2"
            Case IrsFormType.MortgageInterest
                Return "IrsFormData1098"
            Case IrsFormType.HealthCoverageTaxCredit3921
                Return "IrsFormData3921"
            Case IrsFormType.HealthCoverageTaxCredit3922
                Return "IrsFormData3922"
            Case IrsFormType.FormTuitionPayments
                Return "IrsFormData1098t"
            Case IrsFormType.Interest
                Return "IrsFormData1099INT"
            Case IrsFormType.OID
                Return "IrsFormData1099OID"
            Case IrsFormType.FormAcquisitionOrAbandonment
                Return "IrsFormData1099A"
            Case IrsFormType.FormQualifiedTuitionProgram
                Return "IrsFormData1099Q"
            Case IrsFormType.CooperativeDistributions
                Return "IrsFormData1099PATR"
            Case IrsFormType.FormCancellationOfDebt
                Return "IrsFormData1099c"
            Case IrsFormType.FormCapitalGainsDistributions
                Return "IrsFormData1099cap"
            Case IrsFormType.FormBrokerTransactions
                Return "IrsFormData1099b"
            Case IrsFormType.Employee1095
                Return "IrsFormData1095b"
            Case IrsFormType.Transmittor1094
                Return "IrsFormData1094b"
            Case IrsFormType.Dividends
                Return "IrsFormData1099Div"
            Case IrsFormType.Grant
                Return "IrsFormData1099G"
            Case IrsFormType.FormRetirementPlanInfo
                Return "IrsFormData1099R"
            Case IrsFormType.FormRealEstateTransactions
                Return "IrsFormData1099S"
            ' ACAFormW2 and ACAFormW2C share the W2 and W2C tables, and FormVariant1095C shares
            ' the Employee1095C table; only the extra filters in the Populate methods differ.
            Case IrsFormType.ACAFormW2
                Return "IrsFormDataW2"
            Case IrsFormType.ACAFormW2C
                Return "IrsFormDataW2C"
            Case IrsFormType.Employee1095C
                Return "IrsFormData1095C"
            Case IrsFormType.Electronic1096
                Return "IrsFormData1096"
            Case IrsFormType.FormVariant5498ESA
                Return "IrsFormData5498Esa"
            Case IrsFormType.FormVariant5498SA
                Return "IrsFormData5498Sa"
            Case IrsFormType.Variant5498
                Return "IrsFormData5498"
            Case IrsFormType.FormVariant1098E
                Return "IrsFormData1098E"
            Case IrsFormType.FormVariant1095C
                Return "IrsFormData1095C"

        End Select
    End Function

    ''' <summary>
    ''' Writes a count label for each of two grids: empty for no rows, otherwise the count with a
    ''' singular or plural noun. topDgv is ByRef but is only read.
    ''' </summary>
    Sub SetRecordCount(ByRef topDgv As DataGridView, message1 As Label, bottomDgv As DataGridView, message2 As Label)
        ' DataGridView.Rows.Count includes the new-row placeholder when the grid allows adding
        ' rows, so the label then counts it too.
        Dim rowCount1 = topDgv.Rows.Count
        Dim rowCount2 = bottomDgv.Rows.Count

        If rowCount1 = 0 Then
            message1.Text = String.Empty
        ElseIf rowCount1 = 1 Then
            ' For the 1094 type and the three 1095 types the noun is "employee"; for all others it
            ' is "recipient". One row with Employee1095 gives "1 employee", and three rows with
            ' MISC give "3 recipients".
            If SelectedIrsForm = IrsFormType.Transmittor1094 Or SelectedIrsForm = IrsFormType.Employee1095 Or
                SelectedIrsForm = IrsFormType.Employee1095C Or SelectedIrsForm = IrsFormType.FormVariant1095C Then
                message1.Text = rowCount1 & " employee"
            Else
                message1.Text = rowCount1 & " recipient"
            End If
        ElseIf rowCount1 > 1 Then
            If SelectedIrsForm = IrsFormType.Transmittor1094 Or SelectedIrsForm = IrsFormType.Employee1095 Or
                SelectedIrsForm = IrsFormType.Employee1095C Or SelectedIrsForm = IrsFormType.FormVariant1095C Then
                message1.Text = rowCount1 & " employees"
            Else
                message1.Text = rowCount1 & " recipients"
            End If
        End If

        ' The second grid follows the same rules; writing "" here gives the same result as
        ' String.Empty above.
        If rowCount2 = 0 Then
            message2.Text = ""
        ElseIf rowCount2 = 1 Then
            If SelectedIrsForm = IrsFormType.Transmittor1094 Or SelectedIrsForm = IrsFormType.Employee1095 Or
                SelectedIrsForm = IrsFormType.Employee1095C Or SelectedIrsForm = IrsFormType.FormVariant1095C Then
                message2.Text = rowCount2 & " employee"
            Else
                message2.Text = rowCount2 & " recipient"
            End If
        ElseIf rowCount2 > 1 Then
            If SelectedIrsForm = IrsFormType.Transmittor1094 Or SelectedIrsForm = IrsFormType.Employee1095 Or
                SelectedIrsForm = IrsFormType.Employee1095C Or SelectedIrsForm = IrsFormType.FormVariant1095C Then
                message2.Text = rowCount2 & " employees"
            Else
                message2.Text = rowCount2 & " recipients"
            End If
        End If
    End Sub
End Class
