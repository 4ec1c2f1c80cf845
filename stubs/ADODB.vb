' Stand-in for ADODB, a COM library that does not exist here: the module's OLE DB connection and
' commands hand on to MariaDB through MySqlConnector. Each result set becomes one Recordset.
Imports System.Text.RegularExpressions
Imports MySqlConnector

Namespace Global.ADODB

    Public Enum CommandTypeEnum
        adCmdText = 1
    End Enum

    Public Enum DataTypeEnum
        adInteger = 3
        adVarChar = 200
    End Enum

    Public Enum ParameterDirectionEnum
        adParamInput = 1
    End Enum

    Public Class Connection
        Friend ReadOnly Inner As New MySqlConnection
        Public Property ConnectionString As String
        Public Property CommandTimeout As Integer
        Public Property ConnectionTimeout As Integer

        ' The OLE DB provider is dropped and the quotes around values are trimmed. Opening an open
        ' connection fails, as in ADO.
        Public Sub Open()
            Dim text As String = Regex.Replace(ConnectionString, "PROVIDER=[^;]*;", "", RegexOptions.IgnoreCase)
            Inner.ConnectionString = Regex.Replace(text, "=\s*'([^']*)'", "=$1")
            Inner.Open()
        End Sub

        Public Sub Close()
            Inner.Close()
        End Sub
    End Class

    Public Class Parameter
        Public Value As Object
    End Class

    Public Class Parameters
        Inherits List(Of Parameter)

        Public Sub Append(ByVal item As Parameter)
            Add(item)
        End Sub
    End Class

    Public Class Command
        Public Property ActiveConnection As Connection
        Public Property CommandType As CommandTypeEnum
        Public Property CommandTimeout As Integer
        Public Property CommandText As String
        Public ReadOnly Property Parameters As New Parameters

        Public Function CreateParameter(ByVal name As String, ByVal type As DataTypeEnum, ByVal direction As ParameterDirectionEnum, ByVal size As Integer, ByVal value As Object) As Parameter
            Return New Parameter With {.Value = value}
        End Function

        ' The ? placeholders take the parameters in Append order.
        Public Function Execute() As Recordset
            Dim first, last As Recordset
            Using command As New MySqlCommand(Global.System.Data.SqlClient.TSql.ToMariaDb(CommandText), ActiveConnection.Inner)
                command.CommandTimeout = CommandTimeout
                For Each item In Parameters
                    command.Parameters.Add(New MySqlParameter With {.Value = item.Value})
                Next
                Using reader = command.ExecuteReader()
                    Do
                        If reader.FieldCount > 0 Then
                            Dim rs As New Recordset
                            While reader.Read()
                                Dim values(reader.FieldCount - 1) As Object
                                reader.GetValues(values)
                                rs.Rows.Add(values)
                            End While
                            If last Is Nothing Then first = rs Else last.NextOne = rs
                            last = rs
                        End If
                    Loop While reader.NextResult()
                End Using
            End Using
            Return first
        End Function
    End Class

    Public Class Recordset
        Friend ReadOnly Rows As New List(Of Object())
        Friend NextOne As Recordset

        ' Nothing after the last result set.
        Public Function NextRecordset() As Recordset
            Return NextOne
        End Function
    End Class

End Namespace
