' Stand-in for the Access (Jet) engine behind System.Data.OleDb and ADOX, which do not run on this
' platform. Only the members clsDatabase calls. The .mdb file is kept as an SQLite database through
' Mono.Data.Sqlite, and the Jet forms of SQL that SQLite lacks are turned into SQLite's.

''' <summary>Stands in for ADOX.Catalog: Create makes the empty database file.</summary>
<Runtime.InteropServices.ProgId("ADOX.Catalog")>
Public Class Catalog
    Public Sub Create(ByVal strConnectionString As String)
        SqliteConnection.CreateFile(OleDbConnection.DataSource(strConnectionString))
    End Sub
End Class

Public Class OleDbConnection
    Friend ReadOnly Connection As SqliteConnection

    Public Sub New(ByVal strConnectionString As String)
        Connection = New SqliteConnection("Data Source=" & DataSource(strConnectionString))
    End Sub

    ''' <summary>The file named by a Jet connection string, its Windows "\" turned into this platform's separator.</summary>
    Friend Shared Function DataSource(ByVal strConnectionString As String) As String
        Return strConnectionString.Substring(strConnectionString.IndexOf("Data Source=") + 12).Replace("\"c, IO.Path.DirectorySeparatorChar)
    End Function

    Public Sub Open()
        Connection.Open()
    End Sub

    Public Sub Close()
        Connection.Close()
    End Sub
End Class

Public Class OleDbParameter
    Friend ReadOnly Value As Object

    'OleDb binds by position, so the name is not kept
    Public Sub New(ByVal strName As String, ByVal objValue As Object)
        Value = objValue
    End Sub
End Class

Public Class OleDbCommand
    Public ReadOnly Parameters As New List(Of OleDbParameter)
    Friend ReadOnly CommandText As String
    Friend ReadOnly Connection As OleDbConnection

    Public Sub New(ByVal strSQL As String, ByVal Connection As OleDbConnection)
        CommandText = strSQL
        Me.Connection = Connection
    End Sub
End Class

Public Class OleDbDataAdapter
    Private ReadOnly Command As OleDbCommand

    Public Sub New(ByVal Command As OleDbCommand)
        Me.Command = Command
    End Sub

    Public Function Fill(ByVal DataTable As DataTable) As Integer
        Using SqliteCommand As New SqliteCommand(ToSqlite(Command.CommandText), Command.Connection.Connection)
            For Each Param In Command.Parameters
                SqliteCommand.Parameters.Add(New SqliteParameter With {.Value = Param.Value})
            Next
            Using Adapter As New SqliteDataAdapter(SqliteCommand)
                Return Adapter.Fill(DataTable)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Jet SQL in SQLite's form: named parameters become positional "?", "DELETE * FROM" becomes
    ''' "DELETE FROM", and "ALTER TABLE t ADD [a] LONG, [b] TEXT;" one ADD COLUMN a column.
    ''' </summary>
    Friend Shared Function ToSqlite(ByVal strSQL As String) As String
        strSQL = Regex.Replace(strSQL, "@\w+", "?").Replace("DELETE * FROM", "DELETE FROM")
        Dim AlterTable As Match = Regex.Match(strSQL, "^ALTER TABLE (\S+) ADD ([^)]*);")
        If AlterTable.Success Then
            strSQL = ""
            For Each Column As Match In Regex.Matches(AlterTable.Groups(2).Value, "\[[^\]]*\]\s*\w+")
                strSQL += "ALTER TABLE " & AlterTable.Groups(1).Value & " ADD COLUMN " & Column.Value & "; "
            Next
        End If
        Return strSQL
    End Function
End Class
