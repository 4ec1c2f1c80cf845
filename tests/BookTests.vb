Imports System.IO
Imports System.Text.RegularExpressions
Imports Xunit

Public Class BookTests
    ' What the Word stand-in saved for a book of these documents, the footer's time left out.
    Private Shared Function Book(ByVal run As Harness, ByVal ParamArray documents() As String) As String
        Book = ""
        For Each document In documents
            Book &= "File " & run.Output & "\" & document & vbLf & "PageBreak" & vbLf
        Next
        ' The alignment is spelled by its enum name and the first-page flag as True, as
        ' Section.Add writes them.
        Return Book & "Footer" & vbLf & "PageNumbers wdAlignPageNumberRight True"
    End Function

    Private Shared Function Saved(ByVal run As Harness, ByVal name As String) As String
        ' The dot stops at a line end, so only the footer's own line is cut back to "Footer" and
        ' the PageNumbers line after it stays.
        Return Regex.Replace(run.Read(name), "Footer .*", "Footer")
    End Function

    ' With option 0, one book per report group and month, with its own index.
    <Fact>
    Public Sub OptionZeroMakesABookPerReportGroup()
        ' Three requests of one fleet split into two books. Fleet Summary comes ahead of Fleet
        ' Defects, so a book's order is not the insert order.
        Harness.Database("t_book_group", "0", Harness.Requests("G", "F1", "Fleet Defects", "Fleet Summary", "Fleet Hours"))
        Dim run As New Harness
        run.Touch("Index.docx", "2026_Jul_F1_Fleet Defects.docx", "2026_Jul_F1_Fleet Summary.docx", "2026_Jul_F1_Fleet Hours.docx")

        ' An empty string means the run wrote no ErrorLog.txt.
        Assert.Equal("", run.Start("t_book_group;"))

        Assert.Equal(Book(run, "Index.docx", "2026_Jul_F1_Fleet Summary.docx", "2026_Jul_F1_Fleet Defects.docx"), Saved(run, "2026_Jul_Group A.Doc"))
        Assert.Equal(Book(run, "Index.docx", "2026_Jul_F1_Fleet Hours.docx"), Saved(run, "2026_Jul_Group B.Doc"))
        ' The index workbook of the last book.
        Assert.Equal(String.Join(vbLf, "Sheet1!A2" & vbTab & "3", "Sheet1!B2" & vbTab & "Fleet Hours", "Sheet1!C2" & vbTab & "F1"), run.Read("Generated_ReportIndex.xls"))
        ' There is one consolidation row per book. In group mode FleetId is "%" and the file is
        ' named year_month_group.Doc.
        Assert.Equal("%" & vbTab & "Group A" & vbTab & "2026_Jul_Group A.Doc" & vbLf & "%" & vbTab & "Group B" & vbTab & "2026_Jul_Group B.Doc",
                     Harness.Query("t_book_group", "SELECT FleetId, ReportGroup, FileName FROM Basra_Rel_Consolidation ORDER BY FileName"))
        Assert.True(File.Exists(Path.Combine(run.Ftp, "2026_Jul_Group A.Doc")) AndAlso File.Exists(Path.Combine(run.Ftp, "2026_Jul_Group B.Doc")))
    End Sub

    ' Any other option makes one book per fleet and month; each database reads its own option.
    <Fact>
    Public Sub EachDatabaseGroupsByItsOwnOption()
        ' Two databases in one run, one per option; t_book_fleet has two fleets, so it gives two
        ' books.
        Harness.Database("t_book_zero", "0", Harness.Requests("G", "F1", "Fleet Summary"))
        Harness.Database("t_book_fleet", "1", Harness.Requests("G", "F2", "Fleet Summary", "Fleet Hours") & Harness.Requests("G", "F3", "Fleet Summary"))
        Dim run As New Harness
        run.Touch("Index.docx", "2026_Jul_F1_Fleet Summary.docx", "2026_Jul_F2_Fleet Summary.docx", "2026_Jul_F2_Fleet Hours.docx", "2026_Jul_F3_Fleet Summary.docx")

        Assert.Equal("", run.Start("t_book_zero;t_book_fleet;"))

        Assert.Equal("%" & vbTab & "Group A" & vbTab & "2026_Jul_Group A.Doc", Harness.Query("t_book_zero", "SELECT FleetId, ReportGroup, FileName FROM Basra_Rel_Consolidation"))
        ' In fleet mode ReportGroup is "%" and the book is named year_month_fleet.Doc.
        Assert.Equal("F2" & vbTab & "%" & vbTab & "2026_Jul_F2.Doc" & vbLf & "F3" & vbTab & "%" & vbTab & "2026_Jul_F3.Doc",
                     Harness.Query("t_book_fleet", "SELECT FleetId, ReportGroup, FileName FROM Basra_Rel_Consolidation ORDER BY FileName"))
        Assert.Equal(Book(run, "Index.docx", "2026_Jul_F2_Fleet Summary.docx", "2026_Jul_F2_Fleet Hours.docx"), Saved(run, "2026_Jul_F2.Doc"))
        Assert.Equal(Book(run, "Index.docx", "2026_Jul_F3_Fleet Summary.docx"), Saved(run, "2026_Jul_F3.Doc"))
        Assert.True(File.Exists(Path.Combine(run.Ftp, "2026_Jul_F3.Doc")))
    End Sub

    ' Groups and fleets are listed across OU instances; each OU makes books only of its own, under
    ' their own names. An OU with no option row groups by fleet.
    <Fact>
    Public Sub EachOUMakesOnlyItsOwnBooks()
        ' Lists this same database again as OU instance 2 and moves F1's request there, so each OU
        ' holds one fleet.
        Dim secondOU As String = "INSERT INTO depdb.fw_admin_RmSdepUnit VALUES (2, 'BasRA', DATABASE()); UPDATE Basra_Report_Request SET OuInstance = 2 WHERE FleetName = 'F1';"
        Harness.Database("t_book_ou_group", "0", Harness.Requests("G", "F1", "Fleet Summary") & Harness.Requests("G", "F2", "Fleet Hours") & secondOU &
                         "INSERT INTO basra_set_option_dtl VALUES (2, 'RPTBOOKGEN', '0', 'D');")
        Harness.Database("t_book_ou_fleet", "1", Harness.Requests("G", "F1", "Fleet Summary") & Harness.Requests("G", "F2", "Fleet Hours") & secondOU)
        Dim run As New Harness
        run.Touch("Index.docx", "2026_Jul_F1_Fleet Summary.docx", "2026_Jul_F2_Fleet Hours.docx")

        Assert.Equal("", run.Start("t_book_ou_group;"))
        Assert.Equal(Book(run, "Index.docx", "2026_Jul_F1_Fleet Summary.docx"), Saved(run, "2026_Jul_Group A.Doc"))
        Assert.Equal(Book(run, "Index.docx", "2026_Jul_F2_Fleet Hours.docx"), Saved(run, "2026_Jul_Group B.Doc"))
        ' F1, under OU 2, is in Group A and F2, under OU 1, in Group B; rows sort by OuInstance
        ' first.
        Assert.Equal("1" & vbTab & "Group B" & vbTab & "2026_Jul_Group B.Doc" & vbLf & "2" & vbTab & "Group A" & vbTab & "2026_Jul_Group A.Doc",
                     Harness.Query("t_book_ou_group", "SELECT OuInstance, ReportGroup, FileName FROM Basra_Rel_Consolidation ORDER BY OuInstance, FileName"))

        ' Start rewrites Deploy.ini for the second database; the first run's books stay in the
        ' output folder under other names.
        Assert.Equal("", run.Start("t_book_ou_fleet;"))
        Assert.Equal(Book(run, "Index.docx", "2026_Jul_F1_Fleet Summary.docx"), Saved(run, "2026_Jul_F1.Doc"))
        Assert.Equal(Book(run, "Index.docx", "2026_Jul_F2_Fleet Hours.docx"), Saved(run, "2026_Jul_F2.Doc"))
        Assert.Equal("1" & vbTab & "F2" & vbTab & "2026_Jul_F2.Doc" & vbLf & "2" & vbTab & "F1" & vbTab & "2026_Jul_F1.Doc",
                     Harness.Query("t_book_ou_fleet", "SELECT OuInstance, FleetId, FileName FROM Basra_Rel_Consolidation ORDER BY OuInstance, FileName"))
    End Sub

    ' A missing document is logged by name, and the book is made with the others.
    <Fact>
    Public Sub AMissingDocumentIsLoggedAndLeftOut()
        ' Fleet Defects is requested, but its document is not put in place below.
        Harness.Database("t_book_missing", "0", Harness.Requests("G", "F1", "Fleet Summary", "Fleet Defects"))
        Dim run As New Harness
        run.Touch("Index.docx", "2026_Jul_F1_Fleet Summary.docx")

        Assert.Contains("2026_Jul_F1_Fleet Defects.docx", run.Start("t_book_missing;"))

        Assert.Equal(Book(run, "Index.docx", "2026_Jul_F1_Fleet Summary.docx"), Saved(run, "2026_Jul_Group A.Doc"))
    End Sub
End Class
