''' <summary>
''' A group's Access database: one connection, parameters added before each query, and the result
''' and error of the last query.
''' </summary>
Public Class clsDatabase
    Private DBCon As OleDbConnection
    Private Params As New List(Of OleDbParameter) 'Parameters for the next query, in the order they were added
    Public DBDT As New DataTable 'Rows of the last query
    Public Exception As String = "" 'Error of the last call, "" when none

    Private Function ConnectionString(ByVal strFile As String) As String
        Return "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strFile
    End Function

    Public Sub CreateFile(ByRef strCalledFrom As String, ByVal strFile As String)
        Exception = ""
        Try
            'Create an empty Access database file
            CreateObject("ADOX.Catalog").Create(ConnectionString(strFile))
        Catch ex As System.Exception
            Exception = strCalledFrom & ".CreateFile: " & ex.Message
        End Try
    End Sub

    Public Sub CreateConnection(ByRef strCalledFrom As String, ByVal strFile As String)
        Exception = ""
        Try
            DBCon = New OleDbConnection(ConnectionString(strFile))
        Catch ex As System.Exception
            Exception = strCalledFrom & ".CreateConnection: " & ex.Message
        End Try
    End Sub

    Public Sub AddParam(ByVal strName As String, ByVal objValue As Object)
        Params.Add(New OleDbParameter(strName, objValue))
    End Sub

    Public Sub ExecQuery(ByRef strCalledFrom As String, ByVal strSQL As String)
        Dim DBCmd As OleDbCommand

        Exception = ""
        DBDT = New DataTable
        Try
            DBCon.Open()
            DBCmd = New OleDbCommand(strSQL, DBCon)
            'OleDb binds parameters by their position in the SQL, not by their names
            For Each Param In Params
                DBCmd.Parameters.Add(Param)
            Next
            Dim DBDA As New OleDbDataAdapter(DBCmd)
            DBDA.Fill(DBDT)
        Catch ex As System.Exception
            Exception = strCalledFrom & ".ExecQuery: " & ex.Message
        Finally
            Params.Clear()
            DBCon.Close()
        End Try
    End Sub
End Class
