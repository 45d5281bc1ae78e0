''' <summary>
''' Globals and helpers of the program. A list is names each followed by vbTab. Each helper puts its
''' errors in front of strError, which frmMain.tmrError shows and logs.
''' </summary>
Public Module mdlCommon
    Public strCurrentDirectory As String = Application.StartupPath & "\" 'Tracker data directory, changed by Redirect.txt
    Public strError As String = "" 'Errors not yet shown and logged
    Public strAllUnits As String = "" 'List of tracker units in Units.txt
    Public strAllLines As String = "" 'List of tracker lines of those units in Lines.txt
    Public strAllCommonNames As String = "" 'List of the common names of those lines

    Private Const INUSEFILE As String = "Automatic Access Database IN USE.txt"

    Public Sub ReadFile(ByRef strCalledFrom As String, ByVal strFile As String, ByRef strText As String)
        Try
            strText = System.IO.File.ReadAllText(strFile)
        Catch ex As Exception
            strError = strCalledFrom & ".ReadFile: " & ex.Message & vbCrLf & strError
        End Try
    End Sub

    Public Sub GetFileLength(ByRef strCalledFrom As String, ByVal strFile As String, ByRef lngFileLength As Long)
        Try
            lngFileLength = New System.IO.FileInfo(strFile).Length
        Catch ex As Exception
            strError = strCalledFrom & ".GetFileLength: " & ex.Message & vbCrLf & strError
        End Try
    End Sub

    Public Sub GetFileLastWriteTime(ByRef strCalledFrom As String, ByVal strFile As String, ByRef dteLastWriteTime As Date)
        Try
            dteLastWriteTime = System.IO.File.GetLastWriteTime(strFile)
        Catch ex As Exception
            strError = strCalledFrom & ".GetFileLastWriteTime: " & ex.Message & vbCrLf & strError
        End Try
    End Sub

    ''' <summary>List of the sub-directory names of a directory; "" when it is not there.</summary>
    Public Sub GetDirectories(ByRef strCalledFrom As String, ByVal strDirectory As String, ByRef strDirectories As String)
        Try
            strDirectories = ""
            If System.IO.Directory.Exists(strDirectory) Then strDirectories = NameList(System.IO.Directory.GetDirectories(strDirectory))
        Catch ex As Exception
            strError = strCalledFrom & ".GetDirectories: " & ex.Message & vbCrLf & strError
        End Try
    End Sub

    ''' <summary>List of the file names, with extension, in a directory; "" when it is not there.</summary>
    Public Sub GetFiles(ByRef strCalledFrom As String, ByVal strDirectory As String, ByRef strFiles As String)
        Try
            strFiles = ""
            If System.IO.Directory.Exists(strDirectory) Then strFiles = NameList(System.IO.Directory.GetFiles(strDirectory))
        Catch ex As Exception
            strError = strCalledFrom & ".GetFiles: " & ex.Message & vbCrLf & strError
        End Try
    End Sub

    Private Function NameList(ByVal strPaths() As String) As String
        Return String.Concat(Array.ConvertAll(strPaths, Function(strPath) System.IO.Path.GetFileName(strPath) & vbTab))
    End Function

    ''' <summary>Sorts a list, descending (newest timestamp first) when bolDescending.</summary>
    Public Sub SortFiles(ByRef strCalledFrom As String, ByVal strFiles As String, ByVal bolDescending As Boolean, ByRef strSortedFiles As String)
        Try
            Dim strNames() As String = strFiles.Split(New String() {vbTab}, StringSplitOptions.RemoveEmptyEntries)
            Array.Sort(strNames, StringComparer.Ordinal)
            If bolDescending Then Array.Reverse(strNames)
            strSortedFiles = ""
            For Each strName In strNames
                strSortedFiles += strName & vbTab
            Next
        Catch ex As Exception
            strError = strCalledFrom & ".SortFiles: " & ex.Message & vbCrLf & strError
        End Try
    End Sub

    Public Sub DeleteFiles(ByRef strCalledFrom As String, ByVal strDirectory As String, ByVal strPattern As String)
        Try
            For Each strPath In System.IO.Directory.GetFiles(strDirectory, strPattern)
                System.IO.File.Delete(strPath)
            Next
        Catch ex As Exception
            strError = strCalledFrom & ".DeleteFiles: " & ex.Message & vbCrLf & strError
        End Try
    End Sub

    ''' <summary>Tells other programs that this one is running.</summary>
    Public Sub InUseFileCreate(ByRef strCalledFrom As String)
        Try
            System.IO.File.WriteAllText(strCurrentDirectory & INUSEFILE, Format(Now(), "yyyy/MM/dd HH:mm:ss"))
        Catch ex As Exception
            strError = strCalledFrom & ".InUseFileCreate: " & ex.Message & vbCrLf & strError
        End Try
    End Sub

    Public Sub InUseFileDelete(ByRef strCalledFrom As String)
        Try
            System.IO.File.Delete(strCurrentDirectory & INUSEFILE)
        Catch ex As Exception
            strError = strCalledFrom & ".InUseFileDelete: " & ex.Message & vbCrLf & strError
        End Try
    End Sub

    ''' <summary>"[20261215@081500] Batch 7" and "20261215@081500 Unit 1" give "20261215@081500".</summary>
    Public Sub ExtractTimestampPrefix(ByRef strCalledFrom As String, ByVal strName As String, ByRef strTimestamp As String)
        Try
            strTimestamp = strName.TrimStart("["c).Substring(0, 15)
        Catch ex As Exception
            strError = strCalledFrom & ".ExtractTimestampPrefix: " & ex.Message & vbCrLf & strError
        End Try
    End Sub

    ''' <summary>"[20261215@081500] Batch 7 [20261215@170000]" gives "20261215@170000".</summary>
    Public Sub ExtractTimestampSuffix(ByRef strCalledFrom As String, ByVal strName As String, ByRef strTimestamp As String)
        Try
            strName = strName.TrimEnd("]"c)
            strTimestamp = strName.Substring(strName.Length - 15)
        Catch ex As Exception
            strError = strCalledFrom & ".ExtractTimestampSuffix: " & ex.Message & vbCrLf & strError
        End Try
    End Sub

    ''' <summary>"20261215@081500 Unit 1" gives "Unit 1".</summary>
    Public Sub ExtractFilenameSuffix(ByRef strCalledFrom As String, ByVal strName As String, ByRef strSuffix As String)
        Try
            strSuffix = strName.Substring(strName.IndexOf(" ") + 1)
        Catch ex As Exception
            strError = strCalledFrom & ".ExtractFilenameSuffix: " & ex.Message & vbCrLf & strError
        End Try
    End Sub

    ''' <summary>"yyyyMMdd@HHmmss" as a date.</summary>
    Public Sub ConvertTimestampToDate(ByRef strCalledFrom As String, ByVal strTimestamp As String, ByRef dteDate As Date)
        Try
            dteDate = Date.ParseExact(strTimestamp, "yyyyMMdd@HHmmss", Globalization.CultureInfo.InvariantCulture)
        Catch ex As Exception
            strError = strCalledFrom & ".ConvertTimestampToDate: " & ex.Message & vbCrLf & strError
        End Try
    End Sub

    ''' <summary>The day directory of a job's snapshots, "yyyyMMdd\".</summary>
    Public Sub DatePathByDate(ByRef strCalledFrom As String, ByVal dteDate As Date, ByRef strPath As String)
        strPath = Format(dteDate, "yyyyMMdd") & "\"
    End Sub

    ''' <summary>Units.txt, a unit a line, into strAllUnits.</summary>
    Public Function GetAllTrackerUnits(ByRef strCalledFrom As String, ByVal strDirectory As String) As Boolean
        Try
            strAllUnits = ""
            For Each strUnit In System.IO.File.ReadAllLines(strDirectory & "Units.txt")
                If strUnit <> "" Then strAllUnits += strUnit & vbTab
            Next
            Return True
        Catch ex As Exception
            strError = strCalledFrom & ".GetAllTrackerUnits: " & ex.Message & vbCrLf & strError
            Return False
        End Try
    End Function

    ''' <summary>The lines of the listed units into strAllLines.</summary>
    Public Function GetAllTrackerLines(ByRef strCalledFrom As String, ByVal strDirectory As String, ByVal strUnits As String) As Boolean
        Try
            strAllLines = LinesColumn(strDirectory, 0, strUnits, 1)
            Return True
        Catch ex As Exception
            strError = strCalledFrom & ".GetAllTrackerLines: " & ex.Message & vbCrLf & strError
            Return False
        End Try
    End Function

    ''' <summary>The common names of the listed lines into strAllCommonNames.</summary>
    Public Sub GetAllTrackerCommonNames(ByRef strCalledFrom As String, ByVal strDirectory As String, ByVal strLines As String)
        Try
            strAllCommonNames = LinesColumn(strDirectory, 1, strLines, 2)
        Catch ex As Exception
            strError = strCalledFrom & ".GetAllTrackerCommonNames: " & ex.Message & vbCrLf & strError
        End Try
    End Sub

    ''' <summary>
    ''' Lines.txt holds "unit TAB line TAB common name" a row: the list of column intColumn of the rows
    ''' whose column intMatch is in strList.
    ''' </summary>
    Private Function LinesColumn(ByVal strDirectory As String, ByVal intMatch As Integer, ByVal strList As String, ByVal intColumn As Integer) As String
        Dim strValues As String = ""

        For Each strRow In System.IO.File.ReadAllLines(strDirectory & "Lines.txt")
            Dim strColumns() As String = strRow.Split(vbTab)
            If strColumns.Length > intColumn AndAlso (vbTab & strList).Contains(vbTab & strColumns(intMatch) & vbTab) Then strValues += strColumns(intColumn) & vbTab
        Next
        Return strValues
    End Function
End Module
