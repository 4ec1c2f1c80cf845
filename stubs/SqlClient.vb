' Stand-in for System.Data.SqlClient: SQL Server cannot be had here, so the module's connection,
' command and adapter hand on to MariaDB through MySqlConnector. Compiled into the program so that
' these types win over System.Data's.
Imports System.Text.RegularExpressions
Imports MySqlConnector

Namespace Global.System.Data.SqlClient

    Public Class SqlConnection
        Friend ReadOnly Inner As New MySqlConnection

        ' MySqlConnector reads Data Source, Initial Catalog, User ID and Password as they are.
        Public Property ConnectionString As String
            Get
                Return Inner.ConnectionString
            End Get
            Set(ByVal value As String)
                Inner.ConnectionString = value
            End Set
        End Property

        Public Sub Open()
            Inner.Open()
        End Sub

        Public Sub Close()
            Inner.Close()
        End Sub
    End Class

    Public Class SqlCommand
        Private ReadOnly Inner As New MySqlCommand
        Public Property CommandType As CommandType
        Public Property CommandText As String
        Public Property CommandTimeout As Integer
        Public Property Connection As SqlConnection

        Public ReadOnly Property Parameters As MySqlParameterCollection
            Get
                Return Inner.Parameters
            End Get
        End Property

        Public Function ExecuteNonQuery() As Integer
            Return Prepared().ExecuteNonQuery()
        End Function

        Friend Function Prepared() As MySqlCommand
            Inner.Connection = Connection.Inner
            Inner.CommandText = TSql.ToMariaDb(CommandText)
            Inner.CommandTimeout = CommandTimeout
            Return Inner
        End Function
    End Class

    Public Class SqlDataAdapter
        Public Property SelectCommand As SqlCommand

        ' Appends to the DataSet's table, as SqlDataAdapter does.
        Public Function Fill(ByVal dataSet As DataSet) As Integer
            Return New MySqlDataAdapter(SelectCommand.Prepared()).Fill(dataSet)
        End Function
    End Class

    ' The module's T-SQL, rewritten for MariaDB: "db..object" becomes "db.object" and
    ' "EXEC name args" becomes "CALL name(args)".
    Friend Module TSql
        Function ToMariaDb(ByVal sql As String) As String
            sql = Regex.Replace(sql, "(\w)\.\.(\w)", "$1.$2")
            Return Regex.Replace(sql, "^\s*EXEC\s+(\w+)\s+(.*?)\s*$", "CALL $1($2)", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
        End Function
    End Module

End Namespace
