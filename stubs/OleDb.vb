' Stand-in for the OLE DB provider (System.Data.OleDb), which can't be had off Windows: compiled into the site
' in its place, it reads the .udl file named by the connection string and runs the SQL on MariaDB through
' MySqlConnector. Only the members that src/ calls.

Namespace Global.System.Data.OleDb

    Public Class OleDbConnection
        Friend ReadOnly Connection As MySqlConnection

        Public Sub New(ByVal sConnectionString As String)
            Dim oSettings As New Common.DbConnectionStringBuilder With {.ConnectionString = sConnectionString}
            ' A .udl file: "[oledb]", a "; comment" line, then the OLE DB init string.
            Dim sInit As String = File.ReadAllLines(oSettings("File Name")).Last(Function(l) l.Trim() <> "" AndAlso Not l.StartsWith(";"))
            Dim oInit As New Common.DbConnectionStringBuilder With {.ConnectionString = sInit}
            oInit.Remove("Provider")
            oInit("GuidFormat") = "None" ' OLE DB reads CHAR(36) as text, not as a Guid.
            Connection = New MySqlConnection(oInit.ConnectionString)
        End Sub

        Public Sub Open()
            Connection.Open()
            Using oCommand As New MySqlCommand("SET SESSION sql_mode = 'MSSQL'", Connection)
                oCommand.ExecuteNonQuery()
            End Using
        End Sub

        Public Sub Close()
            Connection.Close()
        End Sub
    End Class

    Public Class OleDbCommand
        Private ReadOnly oCommand As MySqlCommand

        Public Sub New(ByVal sSql As String, ByVal oConnection As OleDbConnection)
            ' MariaDB has no EXEC: "exec Name @A=1, @B='x'" runs as "CALL Name(1, 'x')".
            Dim oExec As Match = Regex.Match(sSql, "^\s*exec\s+(\w+)\s*(.*)$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If oExec.Success Then
                Dim oValues = Regex.Matches(oExec.Groups(2).Value, "@\w+\s*=\s*('(?:[^']|'')*'|[^,\s]+)").Cast(Of Match)().Select(Function(m) m.Groups(1).Value)
                sSql = "CALL " & oExec.Groups(1).Value & "(" & String.Join(", ", oValues) & ")"
            End If
            oCommand = New MySqlCommand(sSql, oConnection.Connection)
        End Sub

        Public Function ExecuteScalar() As Object
            Return oCommand.ExecuteScalar()
        End Function

        Public Function ExecuteReader(ByVal behavior As CommandBehavior) As OleDbDataReader
            Return New OleDbDataReader(oCommand.ExecuteReader(behavior))
        End Function
    End Class

    Public Class OleDbDataReader
        Private ReadOnly oReader As MySqlDataReader

        Friend Sub New(ByVal oReader As MySqlDataReader)
            Me.oReader = oReader
        End Sub

        Public Function Read() As Boolean
            Return oReader.Read()
        End Function

        Public Function GetOrdinal(ByVal sName As String) As Integer
            Return oReader.GetOrdinal(sName)
        End Function

        Public Function GetValue(ByVal i As Integer) As Object
            Return oReader.GetValue(i)
        End Function

        Public Sub Close()
            oReader.Close()
        End Sub
    End Class

End Namespace
