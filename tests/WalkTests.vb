Imports Xunit

Public Class WalkTests
    ' Each failure of the walk is one line in ErrorLog.txt, and the run goes on with the next database.
    <Fact>
    Public Sub EachFailingDatabaseIsLoggedInTurn()
        Harness.Database("t_walk_none", "1", "DELETE FROM depdb.fw_admin_RmSdepUnit WHERE DBNAME = 't_walk_none';")
        Harness.Database("t_walk_out", "1")
        Dim run As New Harness
        IO.Directory.Delete(run.Output)

        Dim lines() As String = run.Start("t_walk_missing;t_walk_none;t_walk_out;").Split(vbLf, StringSplitOptions.RemoveEmptyEntries)

        Assert.Equal(3, lines.Length)
        Assert.StartsWith("t_walk_missing-", lines(0))
        Assert.StartsWith("t_walk_none-OU - Component(BasRA)", lines(1))
        Assert.StartsWith("Output path not defined -t_walk_out-1---", lines(2))
    End Sub

    ' Without Deploy.ini there is nothing to do: the failure is logged and the program ends normally.
    <Fact>
    Public Sub AMissingDeployIniIsLogged()
        Assert.Contains("Deploy.ini", New Harness().Run())
    End Sub
End Class
