'The program's globals are shared, so the tests run one at a time
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs frmMain as the program does, on a tracker data folder that each test makes in the temp folder,
''' and looks at the files and, through DBOne, the group's database that it leaves.
''' </summary>
Public Class frmMainTests
    Implements IDisposable

    Private ReadOnly strData As String = Path.GetTempPath() & Path.GetRandomFileName()
    Private ReadOnly strLog As String = strData & "\LogFile- Automatic Access Database.txt"
    Private ReadOnly strOpenJob As String = "[" & Timestamp(-1, 8) & "] Batch 7"
    Private ReadOnly strClosedJob As String = "[" & Timestamp(-4, 8) & "] Batch 6 [" & Timestamp(-3, 17) & "]"

    Public Sub New()
        Directory.CreateDirectory(strData)
        'The error log is written to the working folder
        Directory.SetCurrentDirectory(strData)
        strError = ""
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(strData, True)
    End Sub

    Private Shared Function Timestamp(ByVal intDays As Integer, ByVal intHour As Integer) As String
        Return Format(Today.AddDays(intDays).AddHours(intHour), "yyyyMMdd@HHmmss")
    End Function

    Private Sub WriteFile(ByVal strFile As String, ByVal ParamArray strLines() As String)
        Directory.CreateDirectory(Path.GetDirectoryName(strData & "\" & strFile))
        File.WriteAllLines(strData & "\" & strFile, strLines)
    End Sub

    Private Shared Function SnapshotFile(ByVal strJob As String, ByVal intDays As Integer, ByVal intHour As Integer, ByVal strUnit As String) As String
        Dim strTimestamp As String = Timestamp(intDays, intHour)
        Return "Group 1\" & strJob & "\" & strTimestamp.Substring(0, 8) & "\" & strTimestamp & " " & strUnit & ".txt"
    End Function

    Private Sub WriteSnapshot(ByVal strJob As String, ByVal intDays As Integer, ByVal intHour As Integer, ByVal strUnit As String, ByVal ParamArray strLines() As String)
        WriteFile(SnapshotFile(strJob, intDays, intHour, strUnit), strLines)
    End Sub

    ''' <summary>Starts the form on strFolder and lets it run until bolDone, 30 seconds at most.</summary>
    Private Function Run(ByVal strFolder As String, ByVal bolDone As Func(Of Boolean)) As frmMain
        Dim Form As New frmMain
        Dim dteGiveUp As Date = Now.AddSeconds(30)

        strCurrentDirectory = strFolder & "\"
        Form.Show()
        Do Until bolDone() OrElse Now > dteGiveUp
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
        Return Form
    End Function

    ''' <summary>Runs one pass over the data folder and checks that it left no error.</summary>
    Private Function RunPass() As frmMain
        Dim Form As frmMain = Run(strData, Function() Directory.GetFiles(strData, "Refreshing Access database(s) at *").Length > 0 AndAlso File.Exists(strData & "\Automatic Access Database IN USE.txt"))
        Assert.Equal("", strError & If(File.Exists(strLog), File.ReadAllText(strLog), ""))
        Return Form
    End Function

    Private Function Rows(ByVal Form As frmMain, ByVal strTable As String, ByVal strJob As String) As DataTable
        Form.DBOne.CreateConnection("frmMainTests", strData & "\Group 1\Group 1 Access database.mdb")
        Form.DBOne.AddParam("@job", strJob)
        Form.DBOne.ExecQuery("frmMainTests", "SELECT * FROM [" & strTable & "] WHERE [Job]=@job" & If(strTable = "Jobs", ";", " ORDER BY [Snapshot];"))
        Assert.Equal("", Form.DBOne.Exception)
        Return Form.DBOne.DBDT
    End Function

    ''' <summary>A group with an open job over two days, a job still BUILDING and a closed job.</summary>
    Private Sub WriteTrackerData()
        WriteFile("Tracker Monitor.exe")
        WriteFile("Units.txt", "Unit 1")
        WriteFile("Lines.txt", "Unit 1" & vbTab & "Unit 1 Line" & vbTab & "Mixer")
        WriteFile("Group 1\Fields.txt", "[Root]", "Count=5", "Temperature=5.2", "Operator=TEXT", "[Oven]", "Status=TEXT", "Speed=4.1")
        WriteSnapshot(strOpenJob, -1, 9, "Unit 1", "[Root]", "Count=3", "Temperature=180.5", "Operator=Ann", "[Oven]", "Status=Heating", "Speed=1.5")
        WriteSnapshot(strOpenJob, 0, 8, "Unit 1", "[Root]", "Count=1")
        WriteSnapshot(strOpenJob, 0, 9, "Unit 1", "[Root]", "Count=4", "Operator=Ann", "[Oven]", "Status=Baking", "Speed=2.5")
        WriteSnapshot(strOpenJob, 0, 10, "Unit 1", "[Root]", "Count=5", "Operator=Ann", "[Belt]", "Status=Moving", "[Oven]", "Status=Done")
        WriteSnapshot(strOpenJob, 0, 10, "Unit 1 Line", "[Root]", "Count=9")
        WriteFile("Group 1\[" & Timestamp(-1, 12) & "] Batch 8\BUILDING.txt")
        WriteSnapshot("[" & Timestamp(-1, 12) & "] Batch 8", -1, 13, "Unit 1", "[Root]", "Count=1")
        WriteSnapshot("Closed\" & strClosedJob, -3, 9, "Unit 1", "[Root]", "Count=2", "Temperature=175.25")
    End Sub

    <Fact>
    Public Sub LoadFindsTheDataFolderAndLogsWhatStopsIt()
        Dim Form As frmMain

        'Not the install directory: the ABORT goes to the log, and a log past 5,000,000 bytes moves to LogFile2.
        'An error of a file in use is dropped.
        File.WriteAllText(strLog, New String("x"c, 5000001))
        strError = "frmMainTests: The process cannot access the file 'x' because it is being used by another process." & vbCrLf
        Run(strData, Function() strError = "").Close()
        Assert.Contains("ABORT: Program should only run in install directory", File.ReadAllText(strLog))
        Assert.DoesNotContain("frmMainTests", File.ReadAllText(strLog))
        Assert.Equal(5000001, New FileInfo(strData & "\LogFile2- Automatic Access Database.txt").Length)

        File.WriteAllText(strData & "\Redirect.txt", strData & "\Missing" & vbCrLf)
        Run(strData, Function() True).Close()
        Assert.Contains("ABORT: REDIRECT directory path not found", strError)

        'Redirect.txt's first line names the data folder
        strError = ""
        WriteFile("Tracker\Units.txt", "Unit 1", "Unit 2")
        WriteFile("Tracker\Lines.txt", "Unit 2" & vbTab & "Line 2" & vbTab & "Press", "Unit 3" & vbTab & "Line 3" & vbTab & "Saw")
        File.WriteAllText(strData & "\Redirect.txt", strData & "\Tracker" & vbCrLf & "not read")
        Run(strData, Function() True).Close()
        Assert.Equal("", strError)
        Assert.Equal(strData & "\Tracker\", strCurrentDirectory)
        Assert.Equal("Line 2" & vbTab, strAllLines)
        Assert.Equal("Press" & vbTab, strAllCommonNames)

        'The install directory
        File.Delete(strData & "\Redirect.txt")
        WriteTrackerData()
        Form = Run(strData, Function() True)
        Assert.Equal("", strError)
        Assert.StartsWith("Tracker Automatic Access Database v", Form.Text)
        Form.Close()
    End Sub

    <Fact>
    Public Sub FirstPassCreatesTheDatabaseAndStoresJobsAndSnapshots()
        WriteTrackerData()
        Dim Form As frmMain = RunPass()

        Assert.False(File.Exists(strData & "\Refreshing Access database(s) NOW.txt"))
        Dim Jobs As DataTable = Rows(Form, "Jobs", strOpenJob)
        Assert.Equal("", Jobs.Rows(0)("StopDate"))
        Jobs = Rows(Form, "Jobs", strClosedJob)
        Assert.Equal(Format(Today.AddDays(-3).AddHours(17), "yyyy/MM/dd HH:mm:ss.fff"), Jobs.Rows(0)("StopDate"))
        Assert.Equal(0, Rows(Form, "Jobs", "[" & Timestamp(-1, 12) & "] Batch 8").Rows.Count)

        'LONG, DOUBLE and TEXT columns; the file named after a tracker line is left out
        Dim Root As DataTable = Rows(Form, "RootSection", strOpenJob)
        Assert.Equal({"Group", "Job", "Snapshot", "Timestamp", "Updated", "Section", "Count", "Temperature", "Operator"}, Root.Columns.Cast(Of DataColumn).Select(Function(Column) Column.ColumnName))
        Assert.Contains(Root.Columns("Count").DataType, {GetType(Integer), GetType(Long)})
        Assert.Equal(GetType(Double), Root.Columns("Temperature").DataType)
        Assert.Equal(GetType(String), Root.Columns("Operator").DataType)
        Assert.Equal({"Unit 1", "Unit 1", "Unit 1", "Unit 1"}, Root.Rows.Cast(Of DataRow).Select(Function(Row) Row("Snapshot").ToString().Substring(16)))
        Assert.Equal(180.5, Root.Rows(0)("Temperature"))
        'A field that the snapshot lacks stores no value
        Assert.Equal(DBNull.Value, Root.Rows(2)("Temperature"))
        Assert.Equal("Ann", Root.Rows(3)("Operator"))
        Assert.Equal(DBNull.Value, Rows(Form, "RootSection", strClosedJob).Rows(0)("Operator"))

        'A section that Fields.txt does not define is left out
        Dim Subs As DataTable = Rows(Form, "SubSection", strOpenJob)
        Assert.Equal({"Heating", "Baking", "Done"}, Subs.Rows.Cast(Of DataRow).Select(Function(Row) Row("Status").ToString()))
        Assert.Equal(2.5, Subs.Rows(1)("Speed"))

        Form.Close()
        Assert.False(File.Exists(strData & "\Automatic Access Database IN USE.txt"))
    End Sub

    <Fact>
    Public Sub NextPassFollowsTheFilesAndFieldsThatChanged()
        WriteTrackerData()
        WriteSnapshot(strOpenJob, 0, 11, "Unit 10", "[Root]", "Count=7")
        WriteSnapshot(strOpenJob, 0, 12, "Unit 2", "[Root]", "Count=8")
        WriteFile("Group 2\Fields.txt", "[Root]", "Count=5")
        RunPass().Close()

        'The job is closed, today's newest snapshot is rewritten and the oldest deleted, and two fields are added
        Dim strNowClosed As String = strOpenJob & " [" & Timestamp(0, 17) & "]"
        Directory.Move(strData & "\Group 1\" & strOpenJob, strData & "\Group 1\Closed\" & strNowClosed)
        WriteSnapshot("Closed\" & strNowClosed, 0, 10, "Unit 1", "[Root]", "Count=6", "Shift=Late", "[Oven]", "Status=Cooled")
        File.SetLastWriteTime(strData & "\" & SnapshotFile("Closed\" & strNowClosed, 0, 10, "Unit 1"), Now.AddMinutes(1))
        File.Delete(strData & "\" & SnapshotFile("Closed\" & strNowClosed, 0, 8, "Unit 1"))
        'Of two snapshots renamed, one now begins the other's old name, and one begins with it
        File.Move(strData & "\" & SnapshotFile("Closed\" & strNowClosed, 0, 11, "Unit 10"), strData & "\" & SnapshotFile("Closed\" & strNowClosed, 0, 11, "Unit 1"))
        File.Move(strData & "\" & SnapshotFile("Closed\" & strNowClosed, 0, 12, "Unit 2"), strData & "\" & SnapshotFile("Closed\" & strNowClosed, 0, 12, "Unit 20"))
        'A group's first sub section fields make its SubSection table
        WriteFile("Group 2\Fields.txt", "[Root]", "Count=5", "[Oven]", "Status=TEXT")
        WriteFile("Group 1\Fields.txt", "[Root]", "Count=5", "Temperature=5.2", "Operator=TEXT", "Humidity=5.2", "Shift=TEXT", "[Oven]", "Status=TEXT", "Speed=4.1")
        Dim Form As frmMain = RunPass()

        Assert.Equal(0, Rows(Form, "Jobs", strOpenJob).Rows.Count)
        Assert.Equal(Format(Today.AddHours(17), "yyyy/MM/dd HH:mm:ss.fff"), Rows(Form, "Jobs", strNowClosed).Rows(0)("StopDate"))
        Assert.Equal(0, Rows(Form, "RootSection", strOpenJob).Rows.Count + Rows(Form, "SubSection", strOpenJob).Rows.Count)
        Dim Root As DataTable = Rows(Form, "RootSection", strNowClosed)
        Assert.Equal({Timestamp(-1, 9) & " Unit 1", Timestamp(0, 9) & " Unit 1", Timestamp(0, 10) & " Unit 1", Timestamp(0, 11) & " Unit 1", Timestamp(0, 12) & " Unit 20"}, Root.Rows.Cast(Of DataRow).Select(Function(Row) Row("Snapshot").ToString()))
        Assert.Equal(6, CInt(Root.Rows(2)("Count")))
        Assert.Equal("Late", Root.Rows(2)("Shift"))
        Assert.Equal(DBNull.Value, Root.Rows(0)("Humidity"))
        Assert.Equal({"Heating", "Baking", "Cooled"}, Rows(Form, "SubSection", strNowClosed).Rows.Cast(Of DataRow).Select(Function(Row) Row("Status").ToString()))
        Form.Close()
    End Sub
End Class
