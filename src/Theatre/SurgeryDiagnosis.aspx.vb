' Code-behind for a page that keeps the list of diagnoses for one surgery entry, identified by the
' SrCode and SlNo request values, and runs inside a dialog frame of a parent window. On first load
' it fills the RptDiagnosis repeater from one of several sources, in this order: the session table
' Session("EnteredData"), stored surgery diagnoses, the patient's consultation diagnoses, or a
' lookup by Tbslno. The repeater's footer is the entry form, and each item carries its values in
' hidden fields. Each command rebuilds a DataTable from the items, changes it, rebinds, and keeps
' the result in ViewState("AddedTable"). Save merges that table into the session table, replacing
' this entry's earlier rows, so one session table holds rows for many SrCode/SlNo pairs.
Imports System
Imports System.Data
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports Cylaza.Mediware.CAS.Domain

Partial Class Theatre_SurgeryDiagnosis
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Working table that takes several tables in turn: the session table, lookup results, the
    ''' ViewState copy on save, or rows built from the repeater. It starts with the nine columns
    ''' added by BindColumns.
    ''' </summary>
    Dim _DtDiagnosis As DataTable = New DataTable
    Dim _DtDiagCopy As DataTable = New DataTable
    Dim _genFun As New GenFunction
    ''' <summary>
    ''' Table in the repeater's row shape (the nine BindColumns columns, all strings). A new page
    ''' instance is created for each request, so it starts empty every time and the command handlers
    ''' rebuild it from the repeater items.
    ''' </summary>
    Dim _dtDiag As New DataTable
    Dim genfun As New GenFunction
    ''' <summary>
    ''' pCount is filled by CheckPrincipleDiagnosis, and callers must reset it to 0 first. slno is
    ''' the parsed SlNo request value that the delete command uses to prune the session table.
    ''' </summary>
    Dim pCount, rptCount, slno As Integer

    ''' <summary>
    ''' Runs on every request, but only the first GET fills the list. On postbacks the repeater
    ''' restores its items from view state and the command handlers work from those items.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Must run before anything else so that the empty tables have columns before rows are
        ' created or filtered.
        BindColumns()
        ' A missing SlNo converts to 0. A non-numeric value fails the conversion, and Page_Load
        ' has no error handler.
        slno = CType(Request("SlNo"), Integer)
        If Not IsPostBack Then
            ' Session data takes priority: once this page has saved rows for any entry, the
            ' stored-data lookups below are skipped even if the current SrCode/SlNo has no saved
            ' rows.
            If IsNothing(Session("EnteredData")) = False Then
                _DtDiagnosis = Session("EnteredData")
                If IsNothing(_DtDiagnosis) = False Then
                    If _DtDiagnosis.Rows.Count > 0 Then
                        ' The filters name SRCODE and SUR_SLNO while the columns are SrCode and
                        ' Sur_slno. DataTable resolves column names case-insensitively when there
                        ' is no exact match, so the filters still work.
                        Dim DRsr() As DataRow = _DtDiagnosis.Select("[SRCODE]='" & Request("SrCode") & "'")
                        Dim DRSurSlno() As DataRow
                        If DRsr.Count > 0 Then
                            ' Keeps every entered row for this SrCode, across all SlNo values, in
                            ' Session("Alldata").
                            Session("Alldata") = DRsr.CopyToDataTable
                        End If
                        ' Only the rows for this exact SrCode and SlNo are shown. Other entries'
                        ' rows stay in the session table untouched.
                        DRSurSlno = _DtDiagnosis.Select("[SRCODE]='" & Request("SrCode") & "' And [SUR_SLNO]='" & Request("SlNo") & "' ")
                        If DRSurSlno.Count > 0 Then
                            Dim DtSelected As DataTable = DRSurSlno.CopyToDataTable
                            RptDiagnosis.DataSource = DtSelected
                            RptDiagnosis.DataBind()
                            With RptDiagnosis
                                For intDiag As Integer = 0 To RptDiagnosis.Items.Count - 1
                                    ' Dropdown selections are restored by position: the repeater
                                    ' creates one item per bound row, in order, so item i came
                                    ' from row i. Each stored level and type must be a value
                                    ' present in its list, or SelectedValue throws.
                                    CType(.Items(intDiag).FindControl("cmbDiagLevel"), DropDownList).SelectedValue = DtSelected.Rows(intDiag).Item("DiagnosisLevel")
                                    CType(.Items(intDiag).FindControl("cmbDiagType"), DropDownList).SelectedValue = DtSelected.Rows(intDiag).Item("DiagnosisType")
                                Next
                            End With
                        Else
                            ' Binding an empty table still creates the header and footer, so the
                            ' entry row is available with no items.
                            RptDiagnosis.DataSource = New DataTable
                            RptDiagnosis.DataBind()
                        End If
                        If RptDiagnosis.Items.Count > 0 Then
                            ' The last child of the repeater is the footer item. FindControl on
                            ' its first child falls through to the footer's naming container, so
                            ' the footer's inputs are found.
                            Dim RepeaterItemControls = RptDiagnosis.Controls(RptDiagnosis.Controls.Count - 1).Controls(0)
                            ' Presets the footer's level to its second list entry for the next new
                            ' diagnosis. This is done only when the list already has items.
                            CType(RepeaterItemControls.FindControl("cmbDiagLevel"), DropDownList).SelectedIndex = 1

                        End If

                    End If
                End If
            ElseIf IsNothing(Request("SrCode")) = False AndAlso IsNothing(Request("SrSlno")) = False Then
                ' Both keys must be non-blank to read stored surgery diagnoses. Otherwise the code
                ' falls back to the Tbslno lookup further down.
                If Request("SrCode").Trim.Length > 0 And Request("SrSlno").Trim.Length > 0 Then
                    ' Note the argument order: SrSlno first, then SrCode.
                    _DtDiagnosis = New SurgeryRequestBLL().GetSurgeryDiagnosis(Request("SrSlno"), Request("SrCode"))
                    If _DtDiagnosis.Rows.Count > 0 Then
                        For Each row As DataRow In _DtDiagnosis.Rows
                            Dim newRow As DataRow
                            newRow = _dtDiag.NewRow()
                            ' Stored columns (ICC_desc, ic_code, ICC_VERSION, sdn_primary,
                            ' sdn_report) are renamed into the repeater's column names. Every row
                            ' is tagged with this request's SrCode and SlNo and marked not
                            ' removed.
                            newRow("DiagnosisName") = row.Item("ICC_desc")
                            newRow("DiagnosisCode") = row.Item("ic_code")
                            newRow("DiagnosisVersion") = row.Item("ICC_VERSION")
                            newRow("DiagnosisLevel") = row.Item("sdn_primary")
                            newRow("DiagnosisType") = row.Item("sdn_report")
                            newRow("SrCode") = Request("SrCode")
                            ' Loaded rows get an empty item serial. Edit and delete find items by
                            ' their position (hidItemSlno), not by this value.
                            newRow("ItemSlno") = ""
                            newRow("Sur_slno") = Request("SlNo")
                            newRow("Removed") = 0
                            _dtDiag.Rows.Add(newRow)
                        Next
                        ' Marks the copied rows as unchanged, so they do not count as added rows
                        ' in the table's change tracking.
                        _dtDiag.AcceptChanges()
                        ' Every row was just tagged with these same request values, so the filter
                        ' keeps the rows in order. That is why the loop below can index _dtDiag
                        ' directly.
                        Dim Dr() As DataRow = _dtDiag.Select("[SRCODE]='" & Request("SrCode") & "' And [SUR_SLNO]='" & Request("SlNo") & "' ")
                        If Dr.Count > 0 Then
                            RptDiagnosis.DataSource = Dr.CopyToDataTable
                            RptDiagnosis.DataBind()
                            With RptDiagnosis
                                For intDiag As Integer = 0 To RptDiagnosis.Items.Count - 1
                                    CType(.Items(intDiag).FindControl("cmbDiagLevel"), DropDownList).SelectedValue = _dtDiag.Rows(intDiag).Item("DiagnosisLevel")
                                    CType(.Items(intDiag).FindControl("cmbDiagType"), DropDownList).SelectedValue = _dtDiag.Rows(intDiag).Item("DiagnosisType")
                                Next
                            End With
                        Else
                            RptDiagnosis.DataSource = New DataTable
                            RptDiagnosis.DataBind()
                        End If
                        If RptDiagnosis.Items.Count > 0 Then
                            Dim RepeaterItemControls = RptDiagnosis.Controls(RptDiagnosis.Controls.Count - 1).Controls(0)
                            CType(RepeaterItemControls.FindControl("cmbDiagLevel"), DropDownList).SelectedIndex = 1
                        End If
                    Else
                        ' No stored surgery diagnoses: the code reads the patient's consultation
                        ' record for the session's HoCode and uses the first row's OPN_KEY,
                        ' VSC_SLNO and DO_CODE as keys. A missing HoCode in the session throws at
                        ' ToString.
                        Dim DtDiag As DataTable = New TheaterBLL().GetConsultationData(Request("Patid"), Session("HoCode").ToString)
                        If IsNothing(DtDiag) = False Then
                            If DtDiag.Rows.Count > 0 Then
                                ' ipop = "IP" selects the inpatient lookup. Any other value,
                                ' including a missing one, selects the outpatient lookup.
                                If Request("ipop") = "IP" Then
                                    _DtDiagnosis = New TheaterBLL().GetIPDiagnosis(Request("Patid"), DtDiag.Rows(0)("OPN_KEY"), DtDiag.Rows(0)("VSC_SLNO"), DtDiag.Rows(0)("DO_CODE"), Session("HoCode"))
                                Else
                                    _DtDiagnosis = New TheaterBLL().GetOPDiagnosis(Request("Patid"), DtDiag.Rows(0)("OPN_KEY"), DtDiag.Rows(0)("VSC_SLNO"), DtDiag.Rows(0)("DO_CODE"), Session("HoCode"))
                                End If
                                ' This result is bound as returned, with no column mapping and no
                                ' dropdown restore, unlike the other sources.
                                RptDiagnosis.DataSource = _DtDiagnosis
                                RptDiagnosis.DataBind()
                            Else
                                RptDiagnosis.DataSource = New DataTable
                                RptDiagnosis.DataBind()
                            End If
                            If RptDiagnosis.Items.Count > 0 Then
                                Dim RepeaterItemControls = RptDiagnosis.Controls(RptDiagnosis.Controls.Count - 1).Controls(0)
                                CType(RepeaterItemControls.FindControl("cmbDiagLevel"), DropDownList).SelectedIndex = 1
                            End If

                        End If
                    End If
                Else
                    ' Blank SrCode or SrSlno: diagnoses are looked up by Tbslno instead, using the
                    ' same column mapping as the stored-surgery branch.
                    If IsNothing(Request("Tbslno")) = False Then
                        _DtDiagnosis = New TheaterBLL().GetDiagnosisByTbSlno(Request("Tbslno"))
                        If _DtDiagnosis.Rows.Count > 0 Then
                            For Each row As DataRow In _DtDiagnosis.Rows
                                Dim newRow As DataRow
                                newRow = _dtDiag.NewRow()
                                newRow("DiagnosisName") = row.Item("ICC_desc")
                                newRow("DiagnosisCode") = row.Item("ic_code")
                                newRow("DiagnosisVersion") = row.Item("ICC_VERSION")
                                newRow("DiagnosisLevel") = row.Item("sdn_primary")
                                newRow("DiagnosisType") = row.Item("sdn_report")
                                newRow("SrCode") = Request("SrCode")
                                newRow("ItemSlno") = ""
                                newRow("Sur_slno") = Request("SlNo")
                                newRow("Removed") = 0
                                _dtDiag.Rows.Add(newRow)
                            Next
                            _dtDiag.AcceptChanges()
                            RptDiagnosis.DataSource = _dtDiag
                            RptDiagnosis.DataBind()
                        Else
                            RptDiagnosis.DataSource = New DataTable
                            RptDiagnosis.DataBind()

                        End If
                    Else
                        RptDiagnosis.DataSource = New DataTable
                        RptDiagnosis.DataBind()
                    End If

                    ' After any of the Tbslno outcomes, the footer level is preset only when items
                    ' were bound.
                    If RptDiagnosis.Items.Count > 0 Then
                        Dim RepeaterItemControls = RptDiagnosis.Controls(RptDiagnosis.Controls.Count - 1).Controls(0)
                        CType(RepeaterItemControls.FindControl("cmbDiagLevel"), DropDownList).SelectedIndex = 1
                    End If
                End If
            Else
                ' Neither session data nor both surgery keys are present: Tbslno is the only
                ' source left.
                If IsNothing(Request("Tbslno")) = False Then
                    _DtDiagnosis = New TheaterBLL().GetDiagnosisByTbSlno(Request("Tbslno"))
                    ' Unlike the similar branch above, a Tbslno lookup with no rows binds nothing
                    ' here, so the repeater keeps whatever the markup gives it.
                    If _DtDiagnosis.Rows.Count > 0 Then
                        For Each row As DataRow In _DtDiagnosis.Rows
                            Dim newRow As DataRow
                            newRow = _dtDiag.NewRow()
                            newRow("DiagnosisName") = row.Item("ICC_desc")
                            newRow("DiagnosisCode") = row.Item("ic_code")
                            newRow("DiagnosisVersion") = row.Item("ICC_VERSION")
                            newRow("DiagnosisLevel") = row.Item("sdn_primary")
                            newRow("DiagnosisType") = row.Item("sdn_report")
                            newRow("SrCode") = Request("SrCode")
                            newRow("ItemSlno") = ""
                            newRow("Sur_slno") = Request("SlNo")
                            newRow("Removed") = 0
                            _dtDiag.Rows.Add(newRow)
                        Next
                        _dtDiag.AcceptChanges()
                        RptDiagnosis.DataSource = _dtDiag
                        RptDiagnosis.DataBind()
                    End If
                Else
                    ' Without Tbslno the list starts empty, showing only the footer entry row.
                    RptDiagnosis.DataSource = New DataTable
                    RptDiagnosis.DataBind()
                End If
                If RptDiagnosis.Items.Count > 0 Then
                    Dim RepeaterItemControls = RptDiagnosis.Controls(RptDiagnosis.Controls.Count - 1).Controls(0)
                    CType(RepeaterItemControls.FindControl("cmbDiagLevel"), DropDownList).SelectedIndex = 1
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Gives both working tables the same nine untyped (string) columns. It only adds columns to a
    ''' table that has none, so calling it again is harmless.
    ''' </summary>
    Sub BindColumns()
        If _dtDiag.Columns.Count = 0 Then
            _dtDiag.Columns.Add("DiagnosisName")
            _dtDiag.Columns.Add("DiagnosisCode")
            _dtDiag.Columns.Add("DiagnosisVersion")
            _dtDiag.Columns.Add("DiagnosisLevel")
            _dtDiag.Columns.Add("DiagnosisType")
            _dtDiag.Columns.Add("SrCode")
            _dtDiag.Columns.Add("Sur_slno")
            _dtDiag.Columns.Add("ItemSlno")
            _dtDiag.Columns.Add("Removed")
        End If
        ' _DtDiagnosis may later be replaced by a table with its own columns. This only shapes the
        ' fresh table each request starts with.
        If _DtDiagnosis.Columns.Count = 0 Then
            _DtDiagnosis.Columns.Add("DiagnosisName")
            _DtDiagnosis.Columns.Add("DiagnosisCode")
            _DtDiagnosis.Columns.Add("DiagnosisVersion")
            _DtDiagnosis.Columns.Add("DiagnosisLevel")
            _DtDiagnosis.Columns.Add("DiagnosisType")
            _DtDiagnosis.Columns.Add("SrCode")
            _DtDiagnosis.Columns.Add("Sur_slno")
            _DtDiagnosis.Columns.Add("ItemSlno")
            _DtDiagnosis.Columns.Add("Removed")
        End If
    End Sub

    ''' <summary>
    ''' Handles the footer and item buttons. Every command rebuilds state from the repeater items,
    ''' because the DataTables do not survive between requests. Any exception is logged and
    ''' swallowed, so the page renders whatever state had been reached.
    ''' </summary>
    Protected Sub RptDiagnosis_ItemCommand(ByVal source As Object, ByVal e As System.Web.UI.WebControls.RepeaterCommandEventArgs) Handles RptDiagnosis.ItemCommand
        Try

            Select Case e.CommandName
                Case "AddDiagnosis"
                    Dim RepeaterItemControls = RptDiagnosis.Controls(RptDiagnosis.Controls.Count - 1).Controls(0)
                    ' Both the diagnosis name box and the code box must be non-blank before
                    ' anything is added. Or evaluates both sides, so both lookups run.
                    If CType(RepeaterItemControls.FindControl("txtdiagname"), HtmlInputText).Value.Trim.Length = 0 Or _
                      CType(RepeaterItemControls.FindControl("txticdcode"), HtmlInputText).Value.Trim.Length = 0 Then
                        _genFun.RunScript(Me, "ShowError('Error','Please Add a Diagnosis');", False)
                        CType(RepeaterItemControls.FindControl("txtdiagname"), HtmlInputText).Focus()
                        Exit Sub
                    End If
                    RepeaterItemControls = Nothing
                    Dim newRow As DataRow
                    With RptDiagnosis
                        ' Rebuilds the current list from each item's hidden fields and dropdowns,
                        ' including items hidden as removed, so their Removed flag survives the
                        ' rebind.
                        For intRepeater As Integer = 0 To RptDiagnosis.Items.Count - 1
                            newRow = _dtDiag.NewRow()
                            newRow("DiagnosisName") = CType(.Items(intRepeater).FindControl("hiDiagName"), HtmlInputHidden).Value
                            newRow("DiagnosisCode") = CType(.Items(intRepeater).FindControl("hidDiagCode"), HtmlInputHidden).Value
                            newRow("DiagnosisVersion") = CType(.Items(intRepeater).FindControl("hidDiagVersion"), HtmlInputHidden).Value
                            newRow("DiagnosisLevel") = CType(.Items(intRepeater).FindControl("cmbDiagLevel"), DropDownList).SelectedValue
                            newRow("DiagnosisType") = CType(.Items(intRepeater).FindControl("cmbDiagType"), DropDownList).SelectedValue
                            newRow("SrCode") = CType(.Items(intRepeater).FindControl("hidSrcode"), HtmlInputHidden).Value
                            newRow("ItemSlno") = CType(.Items(intRepeater).FindControl("hidItemSlno"), HtmlInputHidden).Value
                            newRow("Removed") = CType(.Items(intRepeater).FindControl("hidDiagRemoved"), HtmlInputHidden).Value
                            newRow("Sur_slno") = CType(.Items(intRepeater).FindControl("HidSur_slno"), HtmlInputHidden).Value
                            _dtDiag.Rows.Add(newRow)
                        Next
                    End With
                    RepeaterItemControls = RptDiagnosis.Controls(RptDiagnosis.Controls.Count - 1).Controls(0)
                    ' Edit mode applies only when hdnMode is "E" and a row's ItemSlno matches the
                    ' serial that the edit command stored in the footer. That row is then
                    ' overwritten in place. If several rows share the serial, FirstOrDefault takes
                    ' the first one.
                    If Not (_dtDiag.Select("[ItemSlno]='" & CType(RepeaterItemControls.FindControl("hidfooterItemSlno"), HtmlInputHidden).Value & "'").Count = 0) And hdnMode.Value = "E" Then
                        hdnMode.Value = ""
                        newRow = _dtDiag.Select("[ItemSlno]='" & CType(RepeaterItemControls.FindControl("hidfooterItemSlno"), HtmlInputHidden).Value & "'").FirstOrDefault
                    ElseIf _dtDiag.Select("DiagnosisCode='" & DirectCast(RepeaterItemControls.FindControl("hidDiagCode"), HtmlInputHidden).Value & "'").Count = 0 Then
                        newRow = _dtDiag.NewRow()
                        newRow("Removed") = 0
                    Else
                        ' On a duplicate, the footer inputs and both dropdowns are reset and
                        ' nothing is rebound, so the list stays as the client last saw it.
                        Call _genFun.RunScript(Me, "ShowError('Error','Diagnosis Already added');", False)
                        CType(RepeaterItemControls.FindControl("txtdiagname"), HtmlInputText).Focus()
                        CType(RepeaterItemControls.FindControl("txtdiagname"), HtmlInputText).Value = ""
                        CType(RepeaterItemControls.FindControl("txticdcode"), HtmlInputText).Value = ""
                        DirectCast(RepeaterItemControls.FindControl("hidDiagCode"), HtmlInputHidden).Value = ""
                        DirectCast(RepeaterItemControls.FindControl("hidDiagVersion"), HtmlInputHidden).Value = ""

                        CType(RepeaterItemControls.FindControl("cmbDiagLevel"), DropDownList).SelectedIndex = 0
                        CType(RepeaterItemControls.FindControl("cmbDiagType"), DropDownList).SelectedIndex = 0
                        Exit Sub
                    End If
                    ' The row's name and code come from the visible text boxes, while the version
                    ' and the duplicate check use the footer's hidden fields.
                    newRow("DiagnosisName") = CType(RepeaterItemControls.FindControl("txtdiagname"), HtmlInputText).Value
                    newRow("DiagnosisCode") = CType(RepeaterItemControls.FindControl("txticdcode"), HtmlInputText).Value
                    newRow("DiagnosisVersion") = CType(RepeaterItemControls.FindControl("hidDiagVersion"), HtmlInputHidden).Value
                    newRow("DiagnosisLevel") = CType(RepeaterItemControls.FindControl("cmbDiagLevel"), DropDownList).SelectedValue
                    newRow("DiagnosisType") = CType(RepeaterItemControls.FindControl("cmbDiagType"), DropDownList).SelectedValue
                    ' A missing SrCode request value throws here. The outer handler catches and
                    ' logs it, and no row is added.
                    newRow("SrCode") = Request("SrCode").Trim
                    newRow("ItemSlno") = ""
                    newRow("Sur_slno") = Request("SlNo")
                    ' A fresh row passes this check exactly as it did above and gets added. A row
                    ' taken from the table in edit mode is already a member, and a match on its
                    ' code keeps it from being added a second time.
                    If _dtDiag.Select("DiagnosisCode='" & DirectCast(RepeaterItemControls.FindControl("hidDiagCode"), HtmlInputHidden).Value & "'").Count = 0 Then
                        _dtDiag.Rows.Add(newRow)
                    End If
                    RepeaterItemControls = Nothing
                    ' Rebinding re-creates every item from _dtDiag, and ItemDataBound hides the
                    ' rows flagged as removed.
                    RptDiagnosis.DataSource = _dtDiag
                    RptDiagnosis.DataBind()
                    With RptDiagnosis
                        ' The loop runs over all items, hidden ones included, because the repeater
                        ' makes one item per table row. That keeps the item index aligned with the
                        ' row index.
                        For intDiag As Integer = 0 To RptDiagnosis.Items.Count - 1
                            CType(.Items(intDiag).FindControl("cmbDiagLevel"), DropDownList).SelectedValue = _dtDiag.Rows(intDiag).Item("DiagnosisLevel")
                            CType(.Items(intDiag).FindControl("cmbDiagType"), DropDownList).SelectedValue = _dtDiag.Rows(intDiag).Item("DiagnosisType")
                        Next
                    End With
                    If RptDiagnosis.Items.Count > 0 Then
                        RepeaterItemControls = RptDiagnosis.Controls(RptDiagnosis.Controls.Count - 1).Controls(0)
                        CType(RepeaterItemControls.FindControl("cmbDiagLevel"), DropDownList).SelectedIndex = 1
                        RepeaterItemControls = Nothing
                    End If
                    ' The principal check runs after the rebind. When it fails, the new row is
                    ' already shown, but ViewState("AddedTable") keeps its previous value, so Save
                    ' would not see the change.
                    pCount = 0
                    If RptDiagnosis.Items.Count <> 0 Then
                        If CheckPrincipleDiagnosis() = False Then
                            _genFun.RunScript(Me, "ShowError('Error','Add atleast one diagnosis as Principal before save');", False)
                            Exit Sub
                        End If
                    End If
                    ' Example: three items with levels "1", "2" and "1" give pCount 2, so the list
                    ' is shown but not stored.
                    If pCount > 1 Then
                        _genFun.RunScript(Me, "ShowError('Error','You can choose only one diagnosis as Principal');", False)
                        Exit Sub
                    End If
                    ' This table becomes the source that Save merges into the session. Save uses
                    ' it in preference to re-reading the repeater.
                    ViewState("AddedTable") = _dtDiag
                Case "EditDiagnosis"
                    ' Marks edit mode for the next AddDiagnosis, which overwrites the row whose
                    ' serial is copied into hidfooterItemSlno below.
                    hdnMode.Value = "E"
                    With RptDiagnosis
                        For intDiag As Integer = 0 To RptDiagnosis.Items.Count - 1
                            ' The item whose hidItemSlno equals the button's argument is copied
                            ' into the footer. If several items share the value, each one
                            ' overwrites the footer in turn and the last one wins.
                            If e.CommandArgument = CType(.Items(intDiag).FindControl("hidItemSlno"), HtmlInputHidden).Value Then
                                Dim RepeaterItemControls = RptDiagnosis.Controls(RptDiagnosis.Controls.Count - 1).Controls(0)
                                CType(RepeaterItemControls.FindControl("txtdiagname"), HtmlInputText).Value = CType(RptDiagnosis.Items(intDiag).FindControl("hiDiagName"), HtmlInputHidden).Value
                                CType(RepeaterItemControls.FindControl("txticdcode"), HtmlInputText).Value = CType(RptDiagnosis.Items(intDiag).FindControl("hidDiagCode"), HtmlInputHidden).Value
                                CType(RepeaterItemControls.FindControl("hidDiagCode"), HtmlInputHidden).Value = CType(RptDiagnosis.Items(intDiag).FindControl("hidDiagCode"), HtmlInputHidden).Value
                                CType(RepeaterItemControls.FindControl("hidDiagVersion"), HtmlInputHidden).Value = CType(RptDiagnosis.Items(intDiag).FindControl("hidDiagVersion"), HtmlInputHidden).Value
                                CType(RepeaterItemControls.FindControl("cmbDiagLevel"), DropDownList).SelectedValue = CType(RptDiagnosis.Items(intDiag).FindControl("cmbDiagLevel"), DropDownList).SelectedValue
                                CType(RepeaterItemControls.FindControl("cmbDiagType"), DropDownList).SelectedValue = CType(RptDiagnosis.Items(intDiag).FindControl("cmbDiagType"), DropDownList).SelectedValue
                                CType(RepeaterItemControls.FindControl("hidfooterItemSlno"), HtmlInputHidden).Value = CType(RptDiagnosis.Items(intDiag).FindControl("hidItemSlno"), HtmlInputHidden).Value
                                RepeaterItemControls = Nothing
                            End If
                            ' Edit and delete buttons on every item are disabled while an edit is
                            ' pending, so no other row can be changed until AddDiagnosis rebinds
                            ' the list.
                            Dim imgbtnedit As ImageButton = CType(RptDiagnosis.Items(intDiag).FindControl("imgbtnedit"), ImageButton)
                            imgbtnedit.Enabled = False
                            Dim imgbtndelete As ImageButton = CType(RptDiagnosis.Items(intDiag).FindControl("imgDiagDelete"), ImageButton)
                            imgbtndelete.Enabled = False
                        Next
                    End With
                Case "DeleteDiagnosis"
                    With RptDiagnosis
                        ' The list is rebuilt without the chosen item, so the deleted diagnosis is
                        ' dropped from the table entirely rather than flagged.
                        _dtDiag.Clear()
                        For intDiag As Integer = 0 To RptDiagnosis.Items.Count - 1

                            ' Every item whose hidItemSlno differs from the argument is kept.
                            ' Items sharing the deleted item's value are dropped too.
                            If e.CommandArgument <> CType(.Items(intDiag).FindControl("hidItemSlno"), HtmlInputHidden).Value Then
                                Dim newrow As DataRow
                                newrow = _dtDiag.NewRow()
                                newrow("DiagnosisName") = CType(.Items(intDiag).FindControl("hiDiagName"), HtmlInputHidden).Value
                                newrow("DiagnosisCode") = CType(.Items(intDiag).FindControl("hidDiagCode"), HtmlInputHidden).Value
                                newrow("DiagnosisVersion") = CType(.Items(intDiag).FindControl("hidDiagVersion"), HtmlInputHidden).Value
                                newrow("DiagnosisLevel") = CType(.Items(intDiag).FindControl("cmbDiagLevel"), DropDownList).SelectedValue
                                newrow("DiagnosisType") = CType(.Items(intDiag).FindControl("cmbDiagType"), DropDownList).SelectedValue
                                If e.CommandArgument = CType(.Items(intDiag).FindControl("hidItemSlno"), HtmlInputHidden).Value Then
                                    newrow("Removed") = 1
                                Else
                                    newrow("Removed") = CType(.Items(intDiag).FindControl("hidDiagRemoved"), HtmlInputHidden).Value
                                End If
                                newrow("ItemSlno") = CType(.Items(intDiag).FindControl("hidItemSlno"), HtmlInputHidden).Value
                                ' SrCode and Sur_slno are taken from the request rather than the
                                ' item's hidden fields. A missing value throws, and the outer
                                ' handler logs it.
                                newrow("SrCode") = Request("SrCode").Trim
                                newrow("Sur_slno") = Request("SlNo").Trim
                                _dtDiag.Rows.Add(newrow)
                            End If
                        Next
                        _DtDiagnosis.AcceptChanges()
                        ' Rebinding after the delete re-creates items from the shortened table,
                        ' and the loop below restores the dropdowns by position.
                        RptDiagnosis.DataSource = _dtDiag
                        RptDiagnosis.DataBind()
                        ' Save merges this shortened table, so a deletion takes effect on the next
                        ' save.
                        ViewState("AddedTable") = _dtDiag
                        With RptDiagnosis
                            For intDiag As Integer = 0 To RptDiagnosis.Items.Count - 1

                                CType(.Items(intDiag).FindControl("cmbDiagLevel"), DropDownList).SelectedValue = _dtDiag.Rows(intDiag).Item("DiagnosisLevel")
                                CType(.Items(intDiag).FindControl("cmbDiagType"), DropDownList).SelectedValue = _dtDiag.Rows(intDiag).Item("DiagnosisType")
                            Next
                        End With
                        ' When the last visible item is deleted, this entry's rows are removed
                        ' from the session table at once, without waiting for Save.
                        If RptDiagnosis.Items.Count = 0 AndAlso IsNothing(Session("EnteredData")) = False Then
                            _DtDiagnosis = Session("EnteredData")
                            ' The filter compares against slno, the parsed SlNo, and ignores
                            ' SrCode. For example, session rows with Sur_slno 1, 2, 2 and slno 2
                            ' leave one row; if nothing remains, the session entry is cleared.
                            Dim Row() As DataRow = _DtDiagnosis.Select("[SUR_SLNO] <> '" & slno & "' ")
                            If Row.Count > 0 Then
                                _DtDiagnosis = Row.CopyToDataTable
                                Session("EnteredData") = _DtDiagnosis
                            Else
                                Session("EnteredData") = Nothing
                            End If
                        End If


                    End With
                ' Changes no data. It shows a prompt, which depends on whether the list is empty,
                ' and moves focus to the footer's name box.
                Case "ClearDiagnosis"
                    With RptDiagnosis
                        _dtDiag.Clear()

                        ' Here FindControl is called directly on the footer item, the repeater's
                        ' last child, which is its naming container.
                        If RptDiagnosis.Items.Count = 0 Then
                            _genFun.RunScript(Me, "ShowError('Error','Please Add a Diagnosis');", False)
                            CType(.Controls(.Controls.Count - 1).FindControl("txtdiagname"), HtmlInputText).Focus()
                            Exit Sub
                        End If
                        _genFun.RunScript(Me, "ShowError('Error','Please Update the Diagnosis');", False)
                        CType(.Controls(.Controls.Count - 1).FindControl("txtdiagname"), HtmlInputText).Focus()
                        Exit Sub
                    End With
            End Select
        Catch ex As Exception
            ' Logs the method name, message and raw request URL. The user gets no error script
            ' from this path.
            _genFun.AddToLogFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl, ex, "", "")
        End Try
    End Sub

    ''' <summary>
    ''' Hides items whose hidden Removed field holds 1. Header and footer are skipped because they
    ''' are not data items.
    ''' </summary>
    Protected Sub RptDiagnosis_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.RepeaterItemEventArgs) Handles RptDiagnosis.ItemDataBound
        If (e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item) Then
            ' The hidden field must hold a number. A blank value fails the Double conversion, and
            ' this handler does not catch the error.
            If CType(CType(e.Item.FindControl("hidDiagRemoved"), HtmlInputHidden).Value, Double) = 1 Then
                e.Item.Visible = False
            End If
        End If

    End Sub

    Protected Sub btnclose_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnclose.ServerClick
        ' Closes the host window's jQuery UI dialog around the DiagFrame element, which removes
        ' this page from view.
        _genFun.RunScript(Me, "window.parent.$('#DiagFrame').dialog('destroy');", True)
    End Sub

    ''' <summary>
    ''' Counts, in the pCount field, the items whose level is "1" (principal), hidden items
    ''' included, and returns whether there is at least one. It adds to pCount without resetting it,
    ''' so callers set it to 0 first.
    ''' </summary>
    Private Function CheckPrincipleDiagnosis() As Boolean
        Dim nPrinciple As Boolean = False
        For ItemCount As Integer = 0 To RptDiagnosis.Items.Count - 1
            If CType(RptDiagnosis.Items(ItemCount).FindControl("cmbDiagLevel"), DropDownList).SelectedValue = "1" Then
                nPrinciple = True
                pCount = pCount + 1
            End If
        Next
        Return nPrinciple
    End Function

    ''' <summary>
    ''' Merges this entry's diagnoses into Session("EnteredData"), replacing the rows previously
    ''' saved for the same SrCode and SlNo. Nothing here writes anywhere else.
    ''' </summary>
    Protected Sub btnSave_ServerClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnSave.ServerClick
        ' _dtDiag becomes the shared session table, which may hold rows for other SrCode/SlNo
        ' pairs.
        If IsNothing(Session("EnteredData")) = False Then
            _dtDiag = Session("EnteredData")
        End If
        ' The principal rule is checked again on the current items: an empty list is allowed
        ' through here but rejected further down, and the list must have exactly one principal.
        pCount = 0
        If RptDiagnosis.Items.Count <> 0 Then
            If CheckPrincipleDiagnosis() = False Then
                _genFun.RunScript(Me, "ShowError('Error','Cannot Save Without a Principal Diagnosis Selected');", False)
                Exit Sub
            End If
        End If
        If pCount > 1 Then
            _genFun.RunScript(Me, "ShowError('Error','You can choose only one diagnosis as Principal');", False)
            Exit Sub
        End If
        ' The table saved by the last add or delete takes priority. Without one, the rows are
        ' rebuilt from the repeater items, which covers lists loaded on first view and never
        ' changed.
        If IsNothing(ViewState("AddedTable")) = False Then
            _DtDiagnosis = ViewState("AddedTable")
        Else
            With RptDiagnosis
                If RptDiagnosis.Items.Count = 0 Then
                    _genFun.RunScript(Me, "ShowError('Error','Please Add a Diagnosis');", False)
                    Exit Sub
                End If
                Dim newRow As DataRow
                For intRepeater As Integer = 0 To RptDiagnosis.Items.Count - 1
                    newRow = _DtDiagnosis.NewRow()
                    newRow("DiagnosisName") = CType(.Items(intRepeater).FindControl("hiDiagName"), HtmlInputHidden).Value
                    newRow("DiagnosisCode") = CType(.Items(intRepeater).FindControl("hidDiagCode"), HtmlInputHidden).Value
                    newRow("DiagnosisVersion") = CType(.Items(intRepeater).FindControl("hidDiagVersion"), HtmlInputHidden).Value
                    newRow("DiagnosisLevel") = CType(.Items(intRepeater).FindControl("cmbDiagLevel"), DropDownList).SelectedValue
                    newRow("DiagnosisType") = CType(.Items(intRepeater).FindControl("cmbDiagType"), DropDownList).SelectedValue
                    newRow("SrCode") = CType(.Items(intRepeater).FindControl("hidSrcode"), HtmlInputHidden).Value
                    newRow("ItemSlno") = CType(.Items(intRepeater).FindControl("hidItemSlno"), HtmlInputHidden).Value
                    newRow("Removed") = CType(.Items(intRepeater).FindControl("hidDiagRemoved"), HtmlInputHidden).Value
                    newRow("Sur_slno") = CType(.Items(intRepeater).FindControl("HidSur_slno"), HtmlInputHidden).Value
                    _DtDiagnosis.Rows.Add(newRow)
                Next
            End With
        End If
        ' The rows for this entry are removed from the session table before the new set is
        ' imported. Repeated saves therefore replace rather than duplicate. For example, two old
        ' rows for SrCode A and SlNo 3 plus three new rows leave three rows for that pair.
        If _DtDiagnosis.Rows.Count > 0 Then
            Dim Dr() As DataRow = _dtDiag.Select("SRCODE='" & Request("SrCode").Trim & "' And [SUR_SLNO]='" & Request("SlNo") & "' ")

            If Dr.Count > 0 Then
                For Each row As DataRow In Dr
                    _dtDiag.Rows.Remove(row)
                Next
            End If
            ' ImportRow copies each row into _dtDiag by column name. Both tables carry the same
            ' nine columns, so every value lands in place.
            For Each row As DataRow In _DtDiagnosis.Rows
                _dtDiag.ImportRow(row)
            Next
        Else
            _genFun.RunScript(Me, "ShowError('Error','Please Add a Diagnosis');", False)
            Exit Sub
        End If
        If _DtDiagnosis.Rows.Count = 0 Then
            Session("EnteredData") = Nothing
        Else
            ' Stores the merged table, with other entries' rows kept, for the next load of this
            ' page to read back.
            Session("EnteredData") = _dtDiag
        End If
        ' The confirmation is shown only after the session table has been updated.
        _genFun.RunScript(Me, "ShowError('Info','Data Saved Successfully ');", True)
    End Sub
End Class
