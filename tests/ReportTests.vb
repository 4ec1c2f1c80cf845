Imports System.IO
Imports Xunit

Public Class ReportTests
    ' A workbook per pending request in each database, filled at the XML's cells, flagged,
    ' saved and uploaded.
    <Fact>
    Public Sub EachRequestOfEachDatabaseIsMadeFlaggedAndUploaded()
        ' Two databases with two fleets each, all on the same report, give four workbooks to
        ' check.
        Harness.Database("t_rep_a", "1", Harness.Requests("P", "F1", "Fleet Summary") & Harness.Requests("P", "F2", "Fleet Summary"))
        Harness.Database("t_rep_b", "1", Harness.Requests("P", "F3", "Fleet Summary") & Harness.Requests("P", "F4", "Fleet Summary"))
        Dim run As New Harness
        run.Touch("Index.docx", "2026_Jul_F1_Fleet Summary.docx", "2026_Jul_F2_Fleet Summary.docx", "2026_Jul_F3_Fleet Summary.docx", "2026_Jul_F4_Fleet Summary.docx")

        Assert.Equal("", run.Start("t_rep_a;t_rep_b;"))

        For Each made In {"F1 t_rep_a", "F2 t_rep_a", "F3 t_rep_b", "F4 t_rep_b"}
            Dim fleet As String = made.Split(" ")(0), db As String = made.Split(" ")(1)
            ' The workbook is named year_month_fleet_Summary.xls, while the DocName set on the
            ' request keeps the full report name, as the query below expects.
            Dim name As String = "2026_Jul_" & fleet & "_Summary.xls"
            Assert.Equal(String.Join(vbLf, "Sheet1!B4" & vbTab & fleet, "Sheet1!C4" & vbTab & "ann", "Sheet2!A2" & vbTab & "1", "Sheet2!B2" & vbTab & db), run.Read(name))
            Assert.True(File.Exists(Path.Combine(run.Ftp, name)))
            Assert.Equal("G" & vbTab & name & vbTab & "2026_Jul_" & fleet & "_Fleet Summary",
                         Harness.Query(db, "SELECT Status, GenReportName, DocName FROM Basra_Report_Request WHERE FleetName = '" & fleet & "'"))
        Next
    End Sub

    ' A failing report procedure or upload is logged, and the OU's other requests are still made.
    <Fact>
    Public Sub FailuresAreLoggedAndTheOtherRequestsAreMade()
        Harness.Database("t_rep_fail", "1", Harness.Requests("P", "F1", "Broken", "Fleet Summary") & Harness.Requests("P", "F2", "Fleet Summary"))
        Dim run As New Harness
        run.Touch("Index.docx", "2026_Jul_F1_Fleet Summary.docx", "2026_Jul_F2_Fleet Summary.docx")

        ' Uploads go to an FTP address where they fail, as the five log lines below show.
        Dim log As String = run.Start("t_rep_fail;", "ftp://localhost:9/")

        Assert.StartsWith("t_rep_fail- Execution of Report SP - ", log)
        Assert.Equal("G" & vbLf & "G", Harness.Query("t_rep_fail", "SELECT Status FROM Basra_Report_Request WHERE ReportName = 'Fleet Summary'"))
        ' The Broken request stays P, while the Fleet Summary requests of both fleets still reach
        ' G.
        Assert.Equal("P", Harness.Query("t_rep_fail", "SELECT Status FROM Basra_Report_Request WHERE ReportName = 'Broken'"))
        ' The procedure, then the uploads of both workbooks and both books.
        Assert.Equal(5, log.Split(vbLf, StringSplitOptions.RemoveEmptyEntries).Length)
        ' F2's workbook is made in the output folder though its upload failed.
        Assert.True(File.Exists(Path.Combine(run.Output, "2026_Jul_F2_Summary.xls")))
    End Sub
End Class
