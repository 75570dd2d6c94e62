Imports Xunit

Public Class EditTests
    ''' <summary>A new session on line 1 of a surgery request with the given diagnoses (code, level) in the database.</summary>
    Private Shared Function Open(ByVal srCode As String, ByVal ParamArray diagnoses() As String) As Site
        ' The diagnoses come as (code, level) pairs, so an odd count makes diagnoses(i + 1) run
        ' past the end.
        For i As Integer = 0 To diagnoses.Length - 1 Step 2
            ' Each row's name is "Name of " plus its code, which the edit test expects back in the
            ' footer.
            Site.Sql("INSERT INTO surgery_diagnosis VALUES (@p0, 1, NULL, @p1, @p2, '10', @p3, 1)", srCode, diagnoses(i), "Name of " & diagnoses(i), CInt(diagnoses(i + 1)))
        Next
        Dim page As New Site
        page.Open("SrCode=" & srCode & "&SrSlno=1&SlNo=1")
        Return page
    End Function

    <Fact>
    Public Sub ReopensTheSavedRowsFromTheSession()
        Dim page = Open("RO1", "A01", "1")
        page.Add("Zoster", "B02", "2", "2")
        page.Post("__EVENTTARGET", "btnSave")
        ' This row is left out of the reopened list because the page reads this line's saved rows
        ' from the session, not from the database.
        Site.Sql("INSERT INTO surgery_diagnosis VALUES ('RO1', 1, NULL, 'C03', 'Not saved', '10', 2, 1)")
        page.Open("SrCode=RO1&SrSlno=1&SlNo=1")
        Assert.Equal({"A01 1 1", "B02 2 2"}, page.Rows())
    End Sub

    <Fact>
    Public Sub AddsTwoInARow()
        Dim page = Open("AD1", "A01", "1")
        page.Add("Zoster", "B02", "2", "2")
        ' The type defaults to "1", so J45 is listed as "J45 2 1".
        page.Add("Asthma", "J45", "2")
        Assert.Equal({"A01 1 1", "B02 2 2", "J45 2 1"}, page.Rows())
        Assert.Equal("", page.Message())
    End Sub

    <Fact>
    Public Sub AddShowsItsErrors()
        Dim page = Open("AD2", "A01", "1")
        page.Add("", "B02", "2")
        Assert.Equal("Please Add a Diagnosis", page.Message())
        page.Add("Typhoid again", "A01", "2")
        Assert.Equal("Diagnosis Already added", page.Message())
        page.Add("Zoster", "B02", "1")
        Assert.Equal("You can choose only one diagnosis as Principal", page.Message())
        ' On a fresh request whose only row is Secondary, adding another Secondary row is refused
        ' for lacking a Principal.
        page = Open("AD3", "A01", "2")
        page.Add("Zoster", "B02", "2")
        Assert.Equal("Add atleast one diagnosis as Principal before save", page.Message())
    End Sub

    <Fact>
    Public Sub EditUpdatesTheRowInPlace()
        Dim page = Open("ED1", "A01", "1", "B02", "2", "C03", "2")
        ' ctl02 is the second listed row. With three rows, ctl04 is the footer, which takes that
        ' row's values for editing.
        page.Click("RptDiagnosis$ctl02$imgbtnedit")
        Dim footer = page.Fields()
        Assert.Equal({"Name of B02", "B02", "2", "2"}, {footer("RptDiagnosis$ctl04$txtdiagname"), footer("RptDiagnosis$ctl04$txticdcode"),
                                                      footer("RptDiagnosis$ctl04$cmbDiagLevel"), footer("RptDiagnosis$ctl04$hidfooterItemSlno")})
        ' While a row is being edited, every row's edit and delete button is disabled.
        Assert.DoesNotMatch("<input type=""image"" name=""RptDiagnosis\$ctl0[1-3]\$img(btnedit|DiagDelete)""(?![^>]*disabled)", page.Html)
        ' Pressing OK while editing replaces row 2 in place rather than appending a new row.
        page.Add("Shingles", "B03", "2", "2")
        Assert.Equal({"A01 1 1", "B03 2 2", "C03 2 1"}, page.Rows())
        Assert.Contains("value=""Shingles""", page.Html)
    End Sub

    <Fact>
    Public Sub DeleteDropsTheRowAndTheLastOneTheSessionsRows()
        Dim page = Open("DE1", "A01", "1", "B02", "2")
        page.Click("RptDiagnosis$ctl02$imgDiagDelete")
        Assert.Equal({"A01 1 1"}, page.Rows())
        page.Post("__EVENTTARGET", "btnSave")
        ' Removing the last row also drops the saved session rows. The reopen then falls back to
        ' the database rows, with B02 as "2 1".
        page.Click("RptDiagnosis$ctl01$imgDiagDelete")
        Assert.Empty(page.Rows())
        page.Open("SrCode=DE1&SrSlno=1&SlNo=1")
        Assert.Equal({"A01 1 1", "B02 2 1"}, page.Rows())
    End Sub

    <Fact>
    Public Sub AnItemCommandsErrorIsLoggedNotShown()
        Dim log = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../src/App_Data/Error.log")
        ' Only log text written after this length is checked, so earlier entries cannot satisfy
        ' the assertion.
        Dim before = If(IO.File.Exists(log), IO.File.ReadAllText(log).Length, 0)
        ' Opened from a theatre booking without SrCode, an add fails on the missing request code.
        Site.Sql("INSERT INTO surgery_diagnosis VALUES ('DE2', 1, 702, 'A01', 'Typhoid', '10', 1, 2)")
        Dim page As New Site
        page.Open("Tbslno=702&SlNo=1")
        page.Add("Zoster", "B02", "2")
        ' The failure is written to Error.log, and no ShowError message appears.
        Assert.Equal("", page.Message())
        Assert.Contains("Method : RptDiagnosis_ItemCommand , Exception: ", IO.File.ReadAllText(log).Substring(before))
    End Sub

    <Fact>
    Public Sub SaveReplacesThisLinesRowsInTheSession()
        Dim page = Open("SA1", "A01", "1", "B02", "2")
        page.Add("Asthma", "J45", "2")
        page.Post("__EVENTTARGET", "btnSave")
        Assert.Equal("Data Saved Successfully", page.Message())
        ' Deleting B02 and saving again replaces the saved rows, so the reopen lists only A01 and
        ' J45.
        page.Click("RptDiagnosis$ctl02$imgDiagDelete")
        page.Post("__EVENTTARGET", "btnSave")
        page.Open("SrCode=SA1&SrSlno=1&SlNo=1")
        Assert.Equal({"A01 1 1", "J45 2 1"}, page.Rows())
    End Sub

    <Fact>
    Public Sub SaveShowsItsErrors()
        Dim page = Open("SA2", "A01", "2")
        page.Post("__EVENTTARGET", "btnSave")
        Assert.Equal("Cannot Save Without a Principal Diagnosis Selected", page.Message())
        page = Open("SA3", "A01", "1", "B02", "1")
        page.Post("__EVENTTARGET", "btnSave")
        Assert.Equal("You can choose only one diagnosis as Principal", page.Message())
        page = Open("SA4")
        ' A request with no diagnoses fails on the empty list before any Principal check is made.
        page.Post("__EVENTTARGET", "btnSave")
        Assert.Equal("Please Add a Diagnosis", page.Message())
    End Sub

    <Fact>
    Public Sub CloseDestroysTheParentsDialog()
        Dim page = Open("CL1", "A01", "1")
        page.Post("__EVENTTARGET", "btnclose")
        Assert.Contains("window.parent.$('#DiagFrame').dialog('destroy');", page.Html)
    End Sub
End Class
