Imports System.Diagnostics
Imports System.IO
Imports Xunit

''' <summary>
''' One run of the built program under Mono in a fresh working folder, with the shipped templates,
''' the test reports and its own Deploy.ini, against MariaDB databases made from db/basra.sql.
''' </summary>
Public Class Harness
    Public Shared ReadOnly Root As String = FindRoot(AppContext.BaseDirectory)
    Public ReadOnly Folder As String = Directory.CreateTempSubdirectory("basra").FullName
    Public ReadOnly Output As String = Path.Combine(Folder, "out")
    Public ReadOnly Ftp As String = Path.Combine(Folder, "ftp")

    Public Sub New()
        Directory.CreateDirectory(Output)
        Directory.CreateDirectory(Ftp)
        Directory.CreateDirectory(Path.Combine(Folder, "Templates"))
        For Each template In Directory.GetFiles(Path.Combine(Root, "src", "Templates"))
            File.Copy(template, Path.Combine(Folder, "Templates", Path.GetFileName(template)))
        Next
        Dim xml As String = Path.Combine(Folder, "Templates", "ReliabilityReports.xml")
        File.WriteAllText(xml, File.ReadAllText(xml).Replace("</Reports>", File.ReadAllText(Path.Combine(Root, "tests", "fixture", "reports.xml")) & "</Reports>"))
        File.WriteAllText(Path.Combine(Folder, "Templates", "Summary.xls"), "")
    End Sub

    Private Shared Function FindRoot(ByVal folder As String) As String
        Return If(File.Exists(Path.Combine(folder, "db", "basra.sql")), folder, FindRoot(Path.GetDirectoryName(folder)))
    End Function

    ''' <summary>Runs SQL through the mysql client as the basra user; returns the rows, tab-separated.</summary>
    Public Shared Function Query(ByVal database As String, ByVal sql As String) As String
        Dim info As New ProcessStartInfo("mysql", "-ubasra -pbasra -N -B " & database) With {
            .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
        Using client = Process.Start(info)
            client.StandardInput.Write(sql)
            client.StandardInput.Close()
            Dim rows As String = client.StandardOutput.ReadToEnd()
            Dim errors As String = client.StandardError.ReadToEnd()
            client.WaitForExit()
            If client.ExitCode <> 0 Then Throw New InvalidOperationException(errors)
            Return rows.TrimEnd()
        End Using
    End Function

    ''' <summary>
    ''' Makes the database anew with the test reports and OU instance 1, listed for BasRA in depdb,
    ''' with its RptBookGen option; then runs the given SQL in it.
    ''' </summary>
    Public Shared Sub Database(ByVal name As String, ByVal bookOption As String, Optional ByVal sql As String = "")
        Query("", "DROP DATABASE IF EXISTS " & name & "; CREATE DATABASE " & name & ";")
        Query(name, File.ReadAllText(Path.Combine(Root, "db", "basra.sql")) & File.ReadAllText(Path.Combine(Root, "tests", "fixture", "reports.sql")) &
              "DELETE FROM depdb.fw_admin_RmSdepUnit WHERE DBNAME = '" & name & "'; INSERT INTO depdb.fw_admin_RmSdepUnit VALUES (1, 'BasRA', '" & name & "');" &
              "INSERT INTO basra_set_option_dtl VALUES (1, 'RPTBOOKGEN', '" & bookOption & "', 'D');" & sql)
    End Sub

    ''' <summary>SQL for requests of the month 2026 Jul, of one fleet, with the given status.</summary>
    Public Shared Function Requests(ByVal status As String, ByVal fleet As String, ByVal ParamArray reports() As String) As String
        Requests = ""
        For Each report In reports
            Requests &= "INSERT INTO Basra_Report_Request (OuInstance, FleetName, Report_Year, Report_Month_Int, Report_Month_Char, ReportName, Generated_User, Status) " &
                        "VALUES (1, '" & fleet & "', '2026', 7, 'Jul', '" & report & "', 'ann', '" & status & "');"
        Next
    End Function

    ''' <summary>Puts empty files in the output folder, as the templates' macros would.</summary>
    Public Sub Touch(ByVal ParamArray names() As String)
        For Each name In names
            File.WriteAllText(Path.Combine(Output, name), "")
        Next
    End Sub

    Public Function Read(ByVal name As String) As String
        Return File.ReadAllText(Path.Combine(Output, name)).TrimEnd()
    End Function

    ''' <summary>Runs the program to its end; returns ErrorLog.txt, or "" where it wrote none.</summary>
    Public Function Start(ByVal databases As String, Optional ByVal ftpPath As String = Nothing) As String
        File.WriteAllLines(Path.Combine(Folder, "Deploy.ini"), {"localhost", "basra", "basra", databases, "Templates", Output, If(ftpPath, "file://" & Ftp & "/"), "FTP_USER", "FTP_PASSWORD"})
        Return Run()
    End Function

    ''' <summary>Runs the program with the Deploy.ini in place, if any; it must end by itself, with exit code 0.</summary>
    Public Function Run() As String
        Dim info As New ProcessStartInfo("mono", Path.Combine(Root, "src", "bin", "Debug", "net48", "ReliabilityAnalysis2005.exe")) With {.WorkingDirectory = Folder}
        info.Environment("MONO_IOMAP") = "all"
        Using program = Process.Start(info)
            Assert.True(program.WaitForExit(120000), "the program did not end by itself")
            Assert.Equal(0, program.ExitCode)
        End Using
        Dim log As String = Path.Combine(Folder, "ErrorLog.txt")
        Return If(File.Exists(log), File.ReadAllText(log), "")
    End Function
End Class
