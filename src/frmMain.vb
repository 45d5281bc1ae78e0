Public Class frmMain
    Private Const MODULENAME As String = "frmMain"

    Public DBOne As New clsDatabase
    Dim bolExit As Boolean = False
    Dim intSequence As Integer = 0
    Dim strGroups As String 'List of sequecing groups to process
    Dim strJobsFromDirectory As String 'List of snapshot directories
    Dim strJobsFromDatabase As String = "" 'List of jobs found in Access database
    Dim strSnapshots As String 'List of sequences - snapshots in a directory
    Dim strGroup As String = "" 'Tracker backup group
    Dim FieldDefs As mdlFieldDefinitions.structSnapshot 'Field definitions in the Fields.txt file
    Dim strJob As String = "" 'Sequence directory being processed
    Dim strSnapshot As String = "" 'Snapshot being processed, its file name without .txt
    Dim strSnapshotFile As String = "" 'Name of snapshot file used with threads
    Dim SnapshotFile As mdlFieldDefinitions.structSnapshot 'Generic variable for accessing fields in the snapshot file
    Dim strStart As String = "" 'Job creation time extracted from the prefix of the job directory name
    Dim strStop As String = "" 'Job closing time exctracted from the suffix of the job directory name
    Dim dteStart As Date 'strStart as a date
    Dim dteStop As Date 'strStop as a date
    Dim strSnapshotDirectory As String = "" 'Directory of the snapshot file currently being processed. Needed becasue files are processed using threads
    Dim strSnapshotTimestamp As String = "" 'Used to report what is being processed
    Dim lngFileLength As Long 'Length of a file in bytes
    Dim dteLastUpdated As Date 'Last time the file was modified
    Dim strDatabaseFile As String = "" 'Database file object to manage
    Dim strRootSection As String 'Holds the sql for creating the root section fields dynamically
    Dim strSubSection As String 'Holds the sql for creating the sub section fields dynamically
    Dim strErrorLogfile As String = "" 'Used to hold the string containing the errors to be written to the error log file.

#Region "Threading"

#End Region

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim strRedirect As String = ""

        Try
            'Update program title with the version number
            Me.Text += " v" & Application.ProductVersion

            'Make some changes to some controls
            lblError.Dock = DockStyle.Fill
            lblError.Text = ""

            'Position controls on the client area
            With pnlBearPawAndCompanyName
                ' Centres the logo panel at the bottom, for example (546 - 166) / 2 = 190.
                .Left = ((Me.ClientSize.Width - .Width) / 2)
                .Top = Me.ClientSize.Height - .Height
            End With

            With txtLog
                .Left = btnHoldFocus.Left
                .Top = btnHoldFocus.Top
                .Width = Me.ClientSize.Width - (.Left * 2)
                ' The log fills the area from the button's top to 5 px above the logo panel.
                .Height = pnlBearPawAndCompanyName.Top - .Top - 5
            End With

            If System.IO.File.Exists(strCurrentDirectory & "Redirect.txt") Then
                'Read redirect text file to see if the locate of the data is different than the location of this excutable
                ReadFile("frmMain.frmMain_Load", strCurrentDirectory & "Redirect.txt", strRedirect)
                ' InStr is 1-based, so the kept text includes the first CR, which the next lines
                ' remove. Example: "C:\T" & vbCrLf & "x" gives InStr 5, then "C:\T" & vbCr, then
                ' "C:\T\".
                If strRedirect.Contains(vbCr) Then strRedirect = strRedirect.Substring(0, InStr(strRedirect, vbCr))
                strRedirect = strRedirect.Replace(vbLf, "")
                strRedirect = strRedirect.Replace(vbCr, "")
                ' Every path in the program is built by appending to strCurrentDirectory, so it
                ' must end with a backslash.
                If strRedirect.EndsWith("\") = False Then strRedirect += "\"
                ' Throwing here skips starting tmrUpdate, so no pass runs. tmrError shows the
                ' ABORT message and then closes the form.
                If System.IO.Directory.Exists(strRedirect) = False Then Throw New Exception(vbCrLf & "ABORT: REDIRECT directory path not found" & vbCrLf & strRedirect)
                strCurrentDirectory = strRedirect
            Else
                ' Without Redirect.txt, the data is only taken from the folder that also holds
                ' Tracker Monitor.exe.
                If System.IO.File.Exists(strCurrentDirectory & "Tracker Monitor.exe") = False Then Throw New Exception(vbCrLf & "ABORT: Program should only run in install directory" & vbCrLf & strRedirect)
            End If

            'Load the tracker data
            If GetAllTrackerUnits("frmMain.frmMain_Load", strCurrentDirectory) Then
                If GetAllTrackerLines("frmMain.frmMain_Load", strCurrentDirectory, strAllUnits) Then
                    GetAllTrackerCommonNames("frmMain.frmMain_Load", strCurrentDirectory, strAllLines)
                End If
            End If

            'Set the focus to the log 
            btnHoldFocus.Focus()

            'Istnatiate the timer for looking for modified snapshot files
            tmrUpdate.Interval = 1
            tmrUpdate.Enabled = True

        Catch ex As Exception
            ' Errors during loading are shown and logged by tmrError like any other error.
            strError = "frmMain.frmMain_Load: " & ex.Message & vbCrLf & strError
        End Try
    End Sub

    Private Sub frmMain_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        DeleteFiles("frmMain.frmMain_FormClosing", strCurrentDirectory & strGroup & "\", "Refreshing Access database(s) *")
        ' Because of DoEvents this can run while a pass is in progress. The loops check bolExit
        ' and stop at their next item.
        bolExit = True
        InUseFileDelete("frmMain.frmMain_FormClosing")
    End Sub

    Private Sub frmMain_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        With txtLog
            .Width = Me.ClientSize.Width - (.Left * 2)
            .Height = pnlBearPawAndCompanyName.Top - .Top - 5
        End With
    End Sub

    Private Sub Log(ByVal strMsg As String)
        ' Above 100,000 characters only the last 80,000 are kept. Example: 100,010 characters
        ' drops the oldest 20,010.
        If txtLog.Text.Length > 100000 Then txtLog.Text = txtLog.Text.Substring(txtLog.Text.Length - 80000, 80000)
        txtLog.Text += strMsg & vbCrLf
        txtLog.SelectionStart = txtLog.Text.Length
        txtLog.ScrollToCaret()
        ' Keeps the window responsive during a long pass. It also lets FormClosing and the other
        ' timers run in the middle of a pass.
        Application.DoEvents()
    End Sub

    Private Sub tmrError_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrError.Tick
        Dim lngFileLength As Long

        Try
            If strError <> "" Then
                'Drop the errors of a file that another process is using, and go on with the rest
                strError = System.Text.RegularExpressions.Regex.Replace(strError, ".*because it is being used by another process\.\r?\n?", "")
                If strError = "" Then Return
                'Indicate an error condition in the user interface
                With lblError
                    'Buid error string
                    .Text = Now() & vbCrLf & _
                            strError & vbCrLf & _
                            .Text
                    'Keep size of error message box reasonable
                    If .Text.Length > 2000 Then .Text = .Text.Substring(0, 2000)
                    'Show error message
                    lblError.BringToFront()
                    lblError.Visible = True
                End With

                'Delete 2nd old log file if 1st old log file does not exist. This causes the program to skip the next if-then-else block and simply write a new log file.
                If System.IO.File.Exists(System.IO.Directory.GetCurrentDirectory & "\LogFile- Automatic Access Database.txt") = False Then
                    System.IO.File.Delete(System.IO.Directory.GetCurrentDirectory & "\LogFile2- Automatic Access Database.txt")
                Else
                    'Get size of log file
                    GetFileLength("frmMain.tmrError_Tick", System.IO.Directory.GetCurrentDirectory & "\LogFile- Automatic Access Database.txt", lngFileLength)
                    'Copy log file to new log file and delete 1st old log file if log file too big 
                    If lngFileLength > 5000000 Then
                        ReadFile("frmMain.tmrError_Tick", System.IO.Directory.GetCurrentDirectory & "\LogFile- Automatic Access Database.txt", strErrorLogfile)
                        System.IO.File.WriteAllText(System.IO.Directory.GetCurrentDirectory & "\LogFile2- Automatic Access Database.txt", strErrorLogfile)
                        System.IO.File.Delete(System.IO.Directory.GetCurrentDirectory & "\LogFile- Automatic Access Database.txt")
                    End If
                End If

                'Write error to the log file
                System.IO.File.AppendAllText(System.IO.Directory.GetCurrentDirectory & "\LogFile- Automatic Access Database.txt", Now() & vbCrLf & strError & vbCrLf)
                'Clear the error for the next error condition
                strError = ""

                'Increase time errors are shownto the user
                tmrError.Interval = 5000

                'If the error is aborting the program then give the user more time to see the error
                If lblError.Text.Contains("ABORT:") Then
                    tmrError.Interval = 10000
                    Exit Sub
                End If
            Else
                If lblError.Visible Then
                    If lblError.Text.Contains("ABORT:") Then
                        'delete all in-use files
                        InUseFileDelete("frmMain.tmrError_Tick")
                        'Shutdown the program
                        Me.Dispose()
                        Me.Close()
                    End If

                    'Clear the error condition
                    With lblError
                        .Text = ""
                        lblError.Visible = False
                    End With
                    ' Goes back to checking for new errors quickly.
                    tmrError.Interval = 100
                End If
            End If

        Catch ex As Exception
            strError = "frmMain.tmrError_Tick: " & ex.Message & vbCrLf & strError
        End Try
    End Sub

    Private Sub tmrClock_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrClock.Tick
        Dim strTimestamp As String = ""

        Try
            'Format date/time so that it shows in the user interface and in log files
            strTimestamp = Format(Now(), "yyyy/MM/dd HH:mm:ss")
            'Display date/time to the user
            lblDateTime.Text = strTimestamp.Replace(" ", vbCrLf)

        Catch ex As Exception
            strError = "frmMain.tmrClock_Tick: " & ex.Message & vbCrLf & strError
        End Try
    End Sub

    Private Sub tmrInUse_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrInUse.Tick
        ' Rewrites the in-use marker every second. It is deleted on close and before an ABORT
        ' shutdown.
        InUseFileCreate("frmMain.tmrInUse_Tick")
    End Sub

    Private Sub tmrUpdate_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrUpdate.Tick
        Dim dteDate As Date 'Time of the snapshot being processed and time of the next update
        Dim strTimestamp As String = ""
        Dim strSnapshotFiles As String = ""
        Dim strSnapshotFilesFromDatabase As String = ""
        Dim CheckDate As Date
        Dim drSnapshot As DataRow
        Dim strSemaphoreDirectory As String = strCurrentDirectory & strGroup & "\" 'Where this pass writes its semaphore

        Try
            ' Log calls Application.DoEvents, which can dispatch timer ticks. Keeping this timer
            ' off for the whole pass stops a second pass from starting inside the first. The
            ' Finally block turns it back on.
            tmrUpdate.Enabled = False
            ' On the first pass strGroup is still empty, and every later pass that runs its group
            ' loop to the end leaves it empty too, because the split of the tab-terminated list
            ' ends with an empty element. So the marker files here and after the loop are in the
            ' data directory itself, not in a group folder. If the loop is left through bolExit it
            ' stays on the group it was on.
            DeleteFiles("tmrUpdate_Tick", strCurrentDirectory & strGroup & "\", "Refreshing Access database(s) *")

            'Create a semaphore used by other programs to know when not to read the database
            System.IO.File.WriteAllText(strCurrentDirectory & strGroup & "\Refreshing Access database(s) NOW.txt", "") 'create semaphore

            'Clear the log so that this session is easily readable 
            txtLog.Text = ""

            'Get groups
            GetGroups("tmrUpdate_Tick")

            If strGroups <> "" Then
                'Process data from each sequence directory
                For Each strGroup In strGroups.Split(vbTab) 'Cycle through the list of sequence directories
                    If strGroup <> "" Then
                        If bolExit = True Then Exit For
                        Log(vbCrLf & strGroup)

                        'Read field definitions used in snapshots
                        If ReadFieldDefinitions("tmrUpdate_Tick", strCurrentDirectory & strGroup & "\Fields.txt", FieldDefs) Then
                            Log("FieldDefs read")
                            'Check if Access database file exists and if not create it. Else update the file if neccessary 
                            strDatabaseFile = strCurrentDirectory & strGroup & "\" & strGroup & " Access database.mdb"

                            If System.IO.File.Exists(strDatabaseFile) = False Then
                                'Create new Access database file if needed
                                CreateDatabaseFile("tmrUpdate_Tick")
                                ' The create and update routines catch their own errors. A
                                ' database error still aborts the rest of this pass for every
                                ' group, through the check of DBOne.Exception.
                                If DBOne.Exception <> "" Then Throw New Exception(DBOne.Exception)
                            Else
                                UpdateDatabaseFile("tmrUpdate_Tick")
                                If DBOne.Exception <> "" Then Throw New Exception(DBOne.Exception)
                            End If


                            'Check for jobs in the database that are no long in the directory. The directory processing above will 
                            ' rename jobs with the same start timestamp. For example, a job that has been open of renamed with a
                            ' closing time of 00:00:00 after being in progress for a few seconds. Seen this many times.
                            GetJobsFromDatabase("tmrUpdate_Tick")
                            GetJobsFromDirectory("tmrUpdate_Tick")
                            Dim bolNeedToRefresh As Boolean = False
                            If strJobsFromDirectory <> "" Then
                                For Each strJobFromDatabase In strJobsFromDatabase.Split(vbTab)
                                    If strJobFromDatabase <> "" AndAlso strJobFromDatabase.EndsWith("]") = False Then
                                        ' A job still open in the database (no closing bracket)
                                        ' that is not an exact entry in the directory list, but is
                                        ' found inside one, has been closed and renamed on disk.
                                        ' Only the first occurrence of the name is taken.
                                        If strJobsFromDirectory.Contains(strJobFromDatabase & vbTab) = False AndAlso strJobsFromDirectory.Contains(strJobFromDatabase) Then
                                            Dim intPos As Integer = InStr(strJobsFromDirectory, strJobFromDatabase)
                                            ' InStr is 1-based, so starting the substring at
                                            ' intPos skips the opening bracket of the match, and
                                            ' the next line puts it back. Example: directory list
                                            ' "[a][b]" & vbTab and database job "[a]" give intPos
                                            ' 1, then "a][b]" & vbTab, then "[a][b]".
                                            strJob = strJobsFromDirectory.Substring(intPos, strJobsFromDirectory.Length - intPos)
                                            strJob = "[" & strJob.Substring(0, InStr(strJob, vbTab) - 1)
                                            ExtractTimestampSuffix("tmrUpdate_Tick", strJob, strTimestamp)
                                            ConvertTimestampToDate("tmrUpdate_Tick", strTimestamp, dteStop)
                                            ' RenameJobInDatabase reads strStop from the form
                                            ' field, so it must be set before the call.
                                            strStop = Format(dteStop, "yyyy/MM/dd HH:mm:ss.fff")
                                            RenameJobInDatabase("tmrUpdate_Tick", strJobFromDatabase, strJob)
                                            bolNeedToRefresh = True
                                        End If
                                    End If
                                Next
                            End If
                            ' Reload both lists after a rename so the job loop below sees the new
                            ' names.
                            If bolNeedToRefresh Then
                                GetJobsFromDatabase("tmrUpdate_Tick")
                                GetJobsFromDirectory("tmrUpdate_Tick")
                            End If

                            'Cycle through jobs
                            If strJobsFromDirectory <> "" Then
                                For Each strJob In strJobsFromDirectory.Split(vbTab) 'Cycle through the list of sequence directories
                                    If strJob <> "" Then
                                        If bolExit = True Then Exit For
                                        Log(strJob)
                                        Dim bolUpToDate As Boolean = False

                                        'Skip jobs that are still being built or are already in use by the extractor
                                        If CheckJobForBuildingAndInUse("tmrUpdate_Tick") Then Continue For

                                        'Extract the time stamp from the directory name
                                        ExtractTimestampPrefix("tmrUpdate_Tick", strJob, strTimestamp)
                                        'Convert timestamp string to date object
                                        ConvertTimestampToDate("tmrUpdate_Tick", strTimestamp, dteStart) 'Start time of sequence run as a date
                                        strStart = Format(dteStart, "yyyy/MM/dd HH:mm:ss.fff")
                                        ' An open job has no StopDate, and its day walk starts
                                        ' from today.
                                        dteStop = Now() 'Assume sequence run has not yet completed
                                        strStop = "" 'Assume sequence run has not yet completed
                                        If strJob.EndsWith("]") Then
                                            'Get closing timestamp and convert to a date
                                            ExtractTimestampSuffix("tmrUpdate_Tick", strJob, strTimestamp)
                                            ConvertTimestampToDate("tmrUpdate_Tick", strTimestamp, dteStop)
                                            strStop = Format(dteStop, "yyyy/MM/dd HH:mm:ss.fff")
                                        End If

                                        'Add job to database if needed
                                        If IsJobInDatabase("tmrUpdate_Tick") = False Then AddJobToDatabase("tmrUpdate_Tick")

                                        'Cycle through snapshot .txt files to make sure they are reflected in the Access database
                                        CheckDate = dteStop.Date
                                        ' Walks back one day at a time from the stop day, or from
                                        ' today for an open job, to the start day. Example: start
                                        ' on day D and stop on day D+2 check D+2, then D+1, then
                                        ' D. The body always runs at least once.
                                        Do
                                            'Get list of snapshots
                                            DBOne.AddParam("@group", strGroup)
                                            DBOne.AddParam("@job", strJob)
                                            ' Matches only Snapshot values that begin with the
                                            ' 8-digit day followed by "@". % is the wildcard for
                                            ' this LIKE.
                                            DBOne.AddParam("@snapdate", Format(CheckDate, "yyyyMMdd") & "@%")
                                            DBOne.ExecQuery("tmrUpdate_Tick", "SELECT * FROM [RootSection] WHERE [Group]=@group AND [Job]=@job and [Snapshot] LIKE @snapdate;")
                                            If DBOne.Exception <> "" Then Throw New Exception(DBOne.Exception)
                                            Log(CheckDate.Date & vbTab & DBOne.DBDT.Rows.Count & " records found")
                                            strSnapshotFilesFromDatabase = ""
                                            For Each drSnapshot In DBOne.DBDT.Rows
                                                strSnapshotFilesFromDatabase += drSnapshot("Snapshot") & vbTab
                                            Next
                                            SortFiles("tmrUpdate_Tick", strSnapshotFilesFromDatabase, True, strSnapshotFilesFromDatabase)

                                            'Get snapshots for each date
                                            strSnapshotDirectory = strCurrentDirectory & strGroup & "\"
                                            ' Where a job is looked for depends only on whether
                                            ' its name ends with "]". Such names are read from the
                                            ' Closed folder.
                                            If strJob.EndsWith("]") Then
                                                strSnapshotDirectory += "Closed\"
                                            End If

                                            ' Paths below are built by appending the file name
                                            ' directly to this directory, so the day path is
                                            ' expected to end with a separator.
                                            DatePathByDate("tmrUpdate_Tick", CheckDate, strTimestamp)
                                            strSnapshotDirectory += strJob & "\" & strTimestamp
                                            GetFiles("tmrUpdate_Tick", strSnapshotDirectory, strSnapshotFiles)
                                            ' Extensions are removed so the names compare with the
                                            ' Snapshot column, which is stored without ".txt".
                                            strSnapshotFiles = strSnapshotFiles.Replace(".txt", "")
                                            SortFiles("tmrUpdate_Tick", strSnapshotFiles, True, strSnapshotFiles)

                                            'Read and process snapshots
                                            If strSnapshotFiles <> "" Then
                                                For Each strSnapshot In strSnapshotFiles.Split(vbTab)
                                                    If strSnapshot <> "" Then
                                                        If bolExit = True Then Exit For
                                                        'Get last write time of the file
                                                        ExtractTimestampPrefix("tmrUpdate_Tick", strSnapshot, strTimestamp)
                                                        ConvertTimestampToDate("tmrUpdate_Tick", strTimestamp, dteDate) 'Time the snapshot was taken
                                                        ' Timestamp is when the snapshot was taken, read
                                                        ' from the file name. Updated, below, is the file's
                                                        ' last write time.
                                                        strSnapshotTimestamp = Format(dteDate, "yyyy/MM/dd HH:mm:ss.fff")
                                                        GetFileLength("tmrUpdate_Tick", strSnapshotDirectory & strSnapshot & ".txt", lngFileLength)
                                                        GetFileLastWriteTime("tmrUpdate_Tick", strSnapshotDirectory & strSnapshot & ".txt", dteLastUpdated)

                                                        'Check if file is for an invalid line
                                                        ExtractFilenameSuffix("tmrUpdate_Tick", strSnapshot, strTimestamp)
                                                        ' strTimestamp is reused here for the file name
                                                        ' suffix. Files whose suffix is in the list strAllLines
                                                        ' are skipped.
                                                        If (vbTab & strAllLines).Contains(vbTab & strTimestamp & vbTab) = True Then Continue For

                                                        'Add/update snapshot file data in the database
                                                        If (vbTab & strSnapshotFilesFromDatabase).Contains(vbTab & strSnapshot & vbTab) = False Then
                                                            'Snapshot is not in database so add it
                                                            AddSnapshotToDatabase("tmrUpdate_Tick")
                                                        Else
                                                            'Snapshot is in the database so check the snapshot file date and atualize database if needed
                                                            dteDate = dteLastUpdated
                                                            strTimestamp = Format(dteDate, "yyyy/MM/dd HH:mm:ss.fff")
                                                            DBOne.AddParam("@group", strGroup)
                                                            DBOne.AddParam("@job", strJob)
                                                            DBOne.AddParam("@snapshot", strSnapshot)
                                                            DBOne.ExecQuery("tmrUpdate_Tick", "SELECT * FROM [RootSection] WHERE [Group]=@group AND [Job]=@job and [Snapshot]=@snapshot;")
                                                            If DBOne.Exception <> "" Then Throw New Exception(DBOne.Exception)
                                                            ' The stored Updated text and the file's last write
                                                            ' time use the same "yyyy/MM/dd HH:mm:ss.fff" format
                                                            ' here, in AddSnapshotToDatabase and in
                                                            ' UpdateSnapshotInDatabase. If any one of them
                                                            ' changes, no stored value will match and every
                                                            ' existing snapshot is rewritten on each pass.
                                                            If Not DBOne.DBDT.Rows(0).Item("Updated") = strTimestamp Then
                                                                'File on file system is more recent that file in database so update database.
                                                                UpdateSnapshotInDatabase("tmrUpdate_Tick")
                                                            Else
                                                                'File on file system and file in database are the same age so stop after this day
                                                                bolUpToDate = True
                                                                ' Once one existing snapshot matches its file, the
                                                                ' rest of this day's files and all earlier days are
                                                                ' skipped. The removal loop below still runs for
                                                                ' this day.
                                                                Exit For
                                                            End If
                                                        End If
                                                    End If
                                                Next

                                                'Check for snapshots in the database that are no longer in the file system
                                                For Each strSnapshot In strSnapshotFilesFromDatabase.Split(vbTab)
                                                    If strSnapshot <> "" AndAlso (vbTab & strSnapshotFiles).Contains(vbTab & strSnapshot & vbTab) = False Then
                                                        'No longer in the file system so remove database file
                                                        DeleteSnapshotFromDatabase("tmrUpdate_Tick")
                                                    End If
                                                Next
                                            End If

                                            'Get the previous day to work on
                                            CheckDate = DateAdd(DateInterval.Day, -1, CheckDate.Date)
                                            'Keep looping back to the start date of the job unless the snapshots are already up to date
                                        Loop While CheckDate.Date >= dteStart.Date And Not bolUpToDate
                                    End If
                                Next
                            End If
                        End If
                    End If
                Next
            End If

            ' Kept equal to the five-minute interval set in Finally. The marker file name uses
            ' dots because colons are not allowed in Windows file names.
            dteDate = DateAdd(DateInterval.Minute, 5, Now())

            Log(vbCrLf & "*** Next update at " & Format(dteDate, "HH:mm:ss") & " ***")

            'Delete the semaphore used by other programs to know when not to read the database
            DeleteFiles("tmrUpdate_Tick", strCurrentDirectory & strGroup & "\", "Refreshing Access database(s) *")

            'Write timestamp for the next update
            System.IO.File.WriteAllText(strCurrentDirectory & strGroup & "\Refreshing Access database(s) at " & Format(dteDate, "HH.mm.ss") & ".txt", "")

        Catch ex As Exception
            strError = "tmrUpdate_Tick: " & ex.Message & vbCrLf & strError
            'A failed pass is no longer refreshing the database
            DeleteFiles("tmrUpdate_Tick", strSemaphoreDirectory, "Refreshing Access database(s) NOW.txt")
        Finally
            ' 5 * 60 * 1000 = 300000 ms. This is set in Finally so that a failed pass is still
            ' retried five minutes later.
            tmrUpdate.Interval = 5 * 60 * 1000
            tmrUpdate.Enabled = True
        End Try
    End Sub

    Private Sub GetGroups(ByRef CalledFrom As String)
        Dim strGroupDirectories As String = ""

        Try
            strGroups = ""
            'Get list of sequence sub=directories in the tracker data directory
            GetDirectories("GetGroups", strCurrentDirectory, strGroupDirectories) 'Get list of sequence directories to process


            For Each strGroupDirectory In strGroupDirectories.Split(vbTab) 'Cycle through the list of sequence directories
                If strGroupDirectory <> "" Then
                    ' Only folders that contain Fields.txt count as groups. The list is
                    ' tab-terminated.
                    If System.IO.File.Exists(strCurrentDirectory & strGroupDirectory & "\Fields.txt") Then strGroups += strGroupDirectory & vbTab
                End If
            Next

        Catch ex As Exception
            strError = "GetGroups: " + ex.Message & vbCrLf & strError
        End Try
    End Sub

    Private Sub GetJobsFromDirectory(ByRef CalledFrom As String)
        Dim strFromDirectory As String = ""
        Dim strGroupDirectory As String
        Dim strClosedDirectory As String

        Try
            strJobsFromDirectory = ""

            'Get a list of jobs in the selected directory being processed
            GetDirectories("GetJobsFromDirectory", strCurrentDirectory & strGroup, strFromDirectory)

            For Each strGroupDirectory In strFromDirectory.Split(vbTab)
                If strGroupDirectory <> "" Then
                    'Only look at jobs that have a timestamp on the directory name. Starts with a square bracket
                    If strGroupDirectory.StartsWith("[") Then strJobsFromDirectory += strGroupDirectory & vbTab
                End If
            Next

            'Get a list of jobs in the closed directory of the group being processed
            GetDirectories("GetJobsFromDirectory", strCurrentDirectory & strGroup & "\Closed", strFromDirectory)

            For Each strClosedDirectory In strFromDirectory.Split(vbTab)
                If strClosedDirectory <> "" Then
                    'Only look at jobs that have an opening and a closing timestamp on the directory name. Starts and ends with a square bracket
                    If strClosedDirectory.StartsWith("[") And strClosedDirectory.EndsWith("]") Then strJobsFromDirectory += strClosedDirectory & vbTab
                End If
            Next

        Catch ex As Exception
            strError = "GetJobsFromDirectory: " & ex.Message & vbCrLf & strError
        End Try
    End Sub

    ''' <summary>
    ''' Returns True when an open job's folder holds a file whose name contains BUILDING or IN USE.
    ''' </summary>
    Private Function CheckJobForBuildingAndInUse(ByRef strCalledFrom As String) As Boolean
        Dim strFiles As String = ""
        Dim blnReturnValue As Boolean = False

        Try
            'Skip closed jobs
            If strJob.EndsWith("]") = False Then
                'If sequence is being built then we don't want to try to reflect it in the database until is is completed (has a closing timestamp)
                GetFiles("CheckJobForBuildingAndInUse", strCurrentDirectory & strGroup & "\" & strJob, strFiles)
            End If

            For Each strFile In strFiles.Split(vbTab)
                If strFile <> "" Then
                    If strFile.Contains("BUILDING") Or strFile.Contains("IN USE") Then
                        Log(strFile)
                        blnReturnValue = True
                        Exit For
                    End If
                End If
            Next

            Return blnReturnValue

        Catch ex As Exception
            strError = "frmMain.CheckJobForBuildingAndInUse: " & ex.Message & vbCrLf & strError
            Return blnReturnValue
        End Try
    End Function

    Private Function CreateDatabaseFile(ByRef strCalledFrom As String) As Boolean
        Dim c, s As Integer
        Dim strFieldname As String = ""
        Dim strFieldtype As String = ""
        Dim strSQL As String

        Try
            DBOne.CreateFile("CreateDatabaseFile", strDatabaseFile)
            If DBOne.Exception <> "" Then Throw New Exception(DBOne.Exception)
            DBOne.CreateConnection("CreateDatabaseFile", strDatabaseFile)
            If DBOne.Exception <> "" Then Throw New Exception(DBOne.Exception)

            'Create column names and data types based on the values in the Fields.txt file
            strRootSection = ""
            strSubSection = ""

            'Loop through all fields in snapshot
            For s = 0 To FieldDefs.Section.Length - 1
                'Loop through all fields in a section
                For c = 0 To FieldDefs.Section(s).Fields.Length - 1
                    'Get the fieldname
                    strFieldname = FieldDefs.Section(s).Fields(c).strFieldname
                    'There is a dot included in numeric values when calling the data line program. 
                    strFieldtype = FieldDefs.Section(s).Fields(c).strFormat
                    ' A numeric format without a dot becomes LONG and one with a dot becomes
                    ' DOUBLE, for example "5" gives LONG and "5.2" gives DOUBLE. Anything else
                    ' becomes TEXT. The same rule is repeated in UpdateDatabaseFile.
                    If IsNumeric(strFieldtype) Then
                        If InStr(strFieldtype, ".") = 0 Then
                            strFieldtype = "LONG"
                        Else
                            strFieldtype = "DOUBLE"
                        End If
                    Else
                        strFieldtype = "TEXT"
                    End If
                    ' Section 0 becomes RootSection. Every other section shares the single
                    ' SubSection table.
                    If s = 0 Then
                        strRootSection += "[" & strFieldname & "] " & strFieldtype & ", "
                    Else
                        strSubSection += "[" & strFieldname & "] " & strFieldtype & ", "
                    End If
                Next
            Next

            'Create a table for jobs
            DBOne.ExecQuery("CreateDatabaseFile", "CREATE TABLE [Jobs] ( [Group] TEXT, [Job] TEXT, [StartDate] TEXT, [StopDate] TEXT ); ")
            If DBOne.Exception <> "" Then Throw New Exception(DBOne.Exception)

            ' The root section needs at least one field. With none, Substring throws and the file
            ' is left without RootSection. The substring drops the trailing ", ".
            strSQL = "CREATE TABLE [RootSection] ( [Group] TEXT, [Job] TEXT, [Snapshot] TEXT, [Timestamp] TEXT, [Updated] TEXT, [Section] TEXT, " & strRootSection.Substring(0, strRootSection.Length - 2) & " ); "
            DBOne.ExecQuery("CreateDatabaseFile", strSQL)
            If DBOne.Exception <> "" Then Throw New Exception(DBOne.Exception)

            ' SubSection is only created when some sub section defines fields.
            If strSubSection <> "" Then
                strSQL = "CREATE TABLE [SubSection] ( [Group] TEXT, [Job] TEXT, [Snapshot] TEXT, [Timestamp] TEXT, [Section] TEXT, " & strSubSection.Substring(0, strSubSection.Length - 2) & " ); "
                DBOne.ExecQuery("CreateDatabaseFile", strSQL)
                If DBOne.Exception <> "" Then Throw New Exception(DBOne.Exception)
            End If

            Return True

        Catch ex As Exception
            strError = "CreateDatabaseFile: " & ex.Message & vbCrLf & strError
            Return False
        End Try
    End Function

    Private Function UpdateDatabaseFile(ByRef strCalledFrom As String) As Boolean
        Dim s, c As Integer
        Dim strFieldsFromDatabase As String = ""
        Dim strFieldname As String = ""
        Dim strFieldtype As String = ""
        Dim strSQL As String = ""
        Dim dcColumn As DataColumn
        Dim bolNoSubSection As Boolean = False

        Try
            DBOne.CreateConnection("UpdateDatabaseFile", strDatabaseFile)
            If DBOne.Exception <> "" Then Throw New Exception(DBOne.Exception)

            'Create column names and data types based on the values in the Fields.txt file
            strRootSection = ""
            strSubSection = ""

            'Loop through all fields in snapshot
            For s = 0 To FieldDefs.Section.Length - 1
                strSQL = "SELECT * FROM RootSection;"
                ' For any section after the root this becomes "SELECT * FROM SubSection;", so
                ' every sub section is compared against the same table.
                If s <> 0 Then strSQL = strSQL.Replace("Root", "Sub")
                DBOne.ExecQuery("UpdateDatabaseFile", strSQL)
                ' A database created when no sub section had fields has no SubSection table. Its
                ' query fails, leaves DBDT without columns, and the table is created below.
                If s <> 0 AndAlso DBOne.Exception <> "" Then bolNoSubSection = True
                ' Leading and trailing tabs make this an exact name match, so "Temp" is not taken
                ' as present because of "Temperature".
                strFieldsFromDatabase = vbTab
                For Each dcColumn In DBOne.DBDT.Columns
                    strFieldsFromDatabase += dcColumn.Caption & vbTab
                Next
                'Loop through all fields in a section
                For c = 0 To FieldDefs.Section(s).Fields.Length - 1
                    'Get the fieldname
                    strFieldname = FieldDefs.Section(s).Fields(c).strFieldname
                    If Not strFieldsFromDatabase.Contains(vbTab & strFieldname & vbTab) Then
                        'Get the fieldtype
                        'There is a dot included in numeric values when calling the data line program. 
                        strFieldtype = FieldDefs.Section(s).Fields(c).strFormat
                        If IsNumeric(strFieldtype) Then
                            If InStr(strFieldtype, ".") = 0 Then
                                strFieldtype = "LONG"
                            Else
                                strFieldtype = "DOUBLE"
                            End If
                        Else
                            strFieldtype = "TEXT"
                        End If
                        If s = 0 Then
                            strRootSection += "[" & strFieldname & "] " & strFieldtype & ", "
                        Else
                            strSubSection += "[" & strFieldname & "] " & strFieldtype & ", "
                        End If
                    End If
                Next
            Next

            If strRootSection <> "" Then
                strSQL = "ALTER TABLE [RootSection] ADD " & strRootSection.Substring(0, strRootSection.Length - 2) & "; "
                DBOne.ExecQuery("UpdateDatabaseFile", strSQL)
                If DBOne.Exception <> "" Then Throw New Exception(DBOne.Exception)
            End If

            If strSubSection <> "" Then
                strSQL = "ALTER TABLE [SubSection] ADD " & strSubSection.Substring(0, strSubSection.Length - 2) & "; "
                If bolNoSubSection Then strSQL = "CREATE TABLE [SubSection] ( [Group] TEXT, [Job] TEXT, [Snapshot] TEXT, [Timestamp] TEXT, [Section] TEXT, " & strSubSection.Substring(0, strSubSection.Length - 2) & " ); "
                DBOne.ExecQuery("UpdateDatabaseFile", strSQL)
                If DBOne.Exception <> "" Then Throw New Exception(DBOne.Exception)
            End If

            Return True

        Catch ex As Exception
            strError = "UpdateDatabaseFile: " & ex.Message & vbCrLf & strError
            Return False
        End Try
    End Function

    Private Sub GetJobsFromDatabase(ByRef CalledFrom As String)
        Dim drJob As DataRow

        Try
            strJobsFromDatabase = ""

            DBOne.AddParam("@group", strGroup)
            DBOne.ExecQuery("GetJobsFromDatabase", "SELECT * FROM Jobs WHERE [Group]=@group;")
            If DBOne.Exception <> "" Then Throw New Exception(DBOne.Exception)

            For Each drJob In DBOne.DBDT.Rows
                strJobsFromDatabase += drJob("Job") & vbTab
            Next

        Catch ex As Exception
            strError = "GetJobsFromDatabase: " & ex.Message & vbCrLf & strError
        End Try
    End Sub

    Private Function IsJobInDatabase(ByRef strCalledFrom As String) As Boolean

        Try
            DBOne.AddParam("@group", strGroup)
            DBOne.AddParam("@job", strJob)
            DBOne.ExecQuery("IsJobInDatabase", "SELECT * FROM Jobs WHERE [Group]=@group AND [Job]=@job;")
            If DBOne.Exception <> "" Then Throw New Exception(DBOne.Exception)
            If DBOne.DBDT.Rows.Count = 0 Then Return False 'No job found in database

            Return True 'Job found in database

        Catch ex As Exception
            strError = "frmMain.IsJobInDatabase: " & ex.Message & vbCrLf & strError
            Return False
        End Try
    End Function

    ''' <summary>
    ''' These are separate statements. A failure part way leaves the earlier renames in place.
    ''' </summary>
    Private Function RenameJobInDatabase(ByRef strCalledFrom As String, ByVal strFromJob As String, ByVal strToJob As String) As Boolean

        Try
            'Update Jobs table
            DBOne.AddParam("@tojob", strToJob)
            DBOne.AddParam("@stopdate", strStop)
            DBOne.AddParam("@group", strGroup)
            DBOne.AddParam("@fromjob", strFromJob)
            DBOne.ExecQuery("RenameJobInDatabase", "UPDATE Jobs SET [Job]=@tojob, [StopDate]=@stopdate WHERE [Group]=@group AND [Job]=@fromjob;")
            If DBOne.Exception <> "" Then Throw New Exception(DBOne.Exception)

            'Update RootSection table
            DBOne.AddParam("@group", strGroup)
            DBOne.AddParam("@fromjob", strFromJob)
            DBOne.ExecQuery("RenameJobInDatabase", "SELECT * FROM RootSection WHERE [Group]=@group AND [Job]=@fromjob;")
            If DBOne.Exception <> "" Then Throw New Exception(DBOne.Exception)
            DBOne.AddParam("@tojob", strToJob)
            DBOne.AddParam("@group", strGroup)
            DBOne.AddParam("@fromjob", strFromJob)
            DBOne.ExecQuery("RenameJobInDatabase", "UPDATE RootSection SET [Job]=@tojob WHERE [Group]=@group AND [Job]=@fromjob;")
            If DBOne.Exception <> "" Then Throw New Exception(DBOne.Exception)

            'Update SubSection table
            DBOne.AddParam("@group", strGroup)
            DBOne.AddParam("@fromjob", strFromJob)
            DBOne.ExecQuery("RenameJobInDatabase", "SELECT * FROM SubSection WHERE [Group]=@group AND [Job]=@fromjob;")
            If DBOne.Exception <> "" Then Throw New Exception(DBOne.Exception)
            DBOne.AddParam("@tojob", strToJob)
            DBOne.AddParam("@group", strGroup)
            DBOne.AddParam("@fromjob", strFromJob)
            DBOne.ExecQuery("RenameJobInDatabase", "UPDATE SubSection SET [Job]=@tojob WHERE [Group]=@group AND [Job]=@fromjob;")
            If DBOne.Exception <> "" Then Throw New Exception(DBOne.Exception)

            Return True

        Catch ex As Exception
            strError = "frmMain.RenameJobInDatabase: " & ex.Message & vbCrLf & strError
            Return False
        End Try
    End Function

    Private Function AddJobToDatabase(ByRef strCalledFrom As String) As Boolean

        Try
            DBOne.AddParam("@group", strGroup)
            DBOne.AddParam("@job", strJob)
            DBOne.AddParam("@startdate", strStart)
            DBOne.AddParam("@stopdate", strStop)
            DBOne.ExecQuery("AddJobToDatabase", "INSERT INTO Jobs ( [Group], [Job], [StartDate], [StopDate] ) VALUES (@group,@job,@startdate,@stopdate); ")
            If DBOne.Exception <> "" Then Throw New Exception(DBOne.Exception)

            Return True

        Catch ex As Exception
            strError = "frmMain.AddJobToDatabase: " & ex.Message & vbCrLf & strError
            Return False
        End Try
    End Function

    Private Function DeleteJobFromDatabase(ByRef strCalledFrom As String) As Boolean

        Try
            DBOne.AddParam("@group", strGroup)
            DBOne.AddParam("@job", strJob)
            DBOne.ExecQuery("DeleteJobFromDatabase", "DELETE FROM Jobs WHERE [Group]=@group AND [Job]=@job; ")
            If DBOne.Exception <> "" Then Throw New Exception(DBOne.Exception)
            Return True

        Catch ex As Exception
            strError = "frmMain.DeleteJobFromDatabase: " & ex.Message & vbCrLf & strError
            Return False
        End Try
    End Function

    Private Function AddSnapshotToDatabase(ByRef strCalledFrom As String) As Boolean
        Dim y, s As Integer
        Dim strSQL As String = ""
        Dim strSQLValues As String = ""

        Try
            'Exit sub if file length is zero
            If lngFileLength = 0 Then Return True

            'Read snapshot file
            ReadFileToSnapshot("AddSnapshotToDatabase", FieldDefs, strSnapshotDirectory & strSnapshot & ".txt", SnapshotFile, False)

            'Loop through root and sub sections in Fields.txt
            For s = 0 To SnapshotFile.Section.Length - 1
                ' Each section of the file becomes one row. The root section goes to RootSection
                ' and each other section goes to its own SubSection row, told apart by [Section].
                If s = 0 Then
                    'First section is the root section
                    strSQL = "INSERT INTO RootSection ( [Group], [Job], [Snapshot], [Timestamp], [Updated], [Section], "
                    strSQLValues = " VALUES ( @group, @job, @snapshot, @timestamp, @updated, @section, "
                    DBOne.AddParam("@group", strGroup)
                    DBOne.AddParam("@job", strJob)
                    DBOne.AddParam("@snapshot", strSnapshot)
                    DBOne.AddParam("@timestamp", strSnapshotTimestamp)
                    DBOne.AddParam("@updated", Format(dteLastUpdated, "yyyy/MM/dd HH:mm:ss.fff"))
                    DBOne.AddParam("@section", SnapshotFile.Section(s).strSection)
                Else
                    'Sub sections change from file to file so need to be handled dynamically
                    strSQL = "INSERT INTO SubSection ( [Group], [Job], [Snapshot], [Timestamp], [Section], "
                    strSQLValues = " VALUES ( @group, @job, @snapshot, @timestamp, @section, "
                    DBOne.AddParam("@group", strGroup)
                    DBOne.AddParam("@job", strJob)
                    DBOne.AddParam("@snapshot", strSnapshot)
                    DBOne.AddParam("@timestamp", strSnapshotTimestamp)
                    DBOne.AddParam("@section", SnapshotFile.Section(s).strSection)
                End If
                'Builds the sql to insert a record in the database
                For y = 0 To SnapshotFile.Section(s).Fields.Length - 1
                    With SnapshotFile.Section(s).Fields(y)
                        If .strValue <> "" Then
                            'Only process if there is something in the value
                            strSQL += "[" & .strFieldname & "], "
                            ' A value is written into the SQL text only when both the format and
                            ' the value are numeric. All other values are passed as parameters,
                            ' named by the field index so they are unique within one statement.
                            If IsNumeric(.strFormat) AndAlso IsNumeric(.strValue) Then
                                strSQLValues += .strValue & ", "
                            Else
                                strSQLValues += "@value" & y & ", "
                                DBOne.AddParam("@value" & y, .strValue)
                            End If
                        End If
                    End With
                Next
                ' Both lists always end in ", " from their fixed columns, so trimming two
                ' characters is valid even when every value is empty.
                strSQL = strSQL.Substring(0, strSQL.Length - 2) & " )" & strSQLValues.Substring(0, strSQLValues.Length - 2) & " );"

                'Insert record into database
                DBOne.ExecQuery("AddSnapshotToDatabase", strSQL)
                If DBOne.Exception <> "" Then Throw New Exception(DBOne.Exception)
                Application.DoEvents()
            Next

            Log(strSnapshot & " added")

            Return True

        Catch ex As Exception
            strError = "AddSnapshotToDatabase: " & ex.Message & vbCrLf & strError
            Return False
        End Try
    End Function

    Private Function UpdateSnapshotInDatabase(ByRef strCalledFrom As String) As Boolean
        Dim s, y As Integer
        Dim strSQL As String = ""

        Try
            'Exit sub if file length is zero
            If lngFileLength = 0 Then Return True

            ReadFileToSnapshot("UpdateSnapshotInDatabase", FieldDefs, strSnapshotDirectory & strSnapshot & ".txt", SnapshotFile, False)

            'Loop through root and sub sections in Fields.txt
            For s = 0 To SnapshotFile.Section.Length - 1
                If s = 0 Then
                    'First section is the root section
                    strSQL = "UPDATE RootSection SET [Updated]=@updated, "
                    DBOne.AddParam("@updated", Format(dteLastUpdated, "yyyy/MM/dd HH:mm:ss.fff"))
                Else
                    'Sub sections change from file to file so need to be handled dynamically
                    strSQL = "UPDATE SubSection SET "
                End If
                'Builds the sql to update a record in the database
                For y = 0 To SnapshotFile.Section(s).Fields.Length - 1
                    With SnapshotFile.Section(s).Fields(y)
                        ' Unlike the insert, an update writes empty numeric values as 0, so a
                        ' value that was removed from the file overwrites the old number.
                        If IsNumeric(.strFormat) And .strValue = "" Then .strValue = "0"
                        If IsNumeric(.strFormat) AndAlso IsNumeric(.strValue) Then
                            strSQL += "[" & .strFieldname & "]=" & .strValue & ", "
                        Else
                            strSQL += "[" & .strFieldname & "]=@value" & y & ", "
                            DBOne.AddParam("@value" & y, .strValue)
                        End If
                    End With
                Next
                strSQL = strSQL.Substring(0, strSQL.Length - 2)
                ' Section is part of the key, so each section's row is updated on its own.
                strSQL += " WHERE [Group]=@group AND [Job]=@job AND [Snapshot]=@snapshot AND [Section]=@section;"
                DBOne.AddParam("@group", strGroup)
                DBOne.AddParam("@job", strJob)
                DBOne.AddParam("@snapshot", strSnapshot)
                DBOne.AddParam("@section", SnapshotFile.Section(s).strSection)

                'Update database record
                DBOne.ExecQuery("UpdateSnapshotInDatabase", strSQL)
                If DBOne.Exception <> "" Then Throw New Exception(DBOne.Exception)
            Next

            Log(strSnapshot & " updated")

            Return True

        Catch ex As Exception
            strError = "UpdateSnapshotInDatabase: " & ex.Message & vbCrLf & strError
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes every section row of the snapshot from both tables.
    ''' </summary>
    Private Function DeleteSnapshotFromDatabase(ByRef strCalledFrom As String) As Boolean

        Try
            'Delete from root section
            DBOne.AddParam("@group", strGroup)
            DBOne.AddParam("@job", strJob)
            DBOne.AddParam("@snapshot", strSnapshot)
            DBOne.ExecQuery("DeleteSnapshotFromDatabase", "DELETE * FROM [RootSection] WHERE [Group]=@group AND [Job]=@job and [Snapshot]=@snapshot;")
            If DBOne.Exception <> "" Then Throw New Exception(DBOne.Exception)

            'Delete from sub sections
            DBOne.AddParam("@group", strGroup)
            DBOne.AddParam("@job", strJob)
            DBOne.AddParam("@snapshot", strSnapshot)
            DBOne.ExecQuery("DeleteSnapshotFromDatabase", "DELETE * FROM [SubSection] WHERE [Group]=@group AND [Job]=@job and [Snapshot]=@snapshot;")
            If DBOne.Exception <> "" Then Throw New Exception(DBOne.Exception)

            Log(strSnapshot & " deleted")

            Return True

        Catch ex As Exception
            strError = "frmMain.DeleteSnapshotFromDatabase: " & ex.Message & vbCrLf & strError
            Return False
        End Try
    End Function

End Class
