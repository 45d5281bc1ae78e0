''' <summary>
''' Fields.txt and snapshot files: "[Section]" lines, each followed by "name=value" lines. In Fields.txt
''' the value is the field's format, in a snapshot file its value. The first section is the root section.
''' </summary>
Public Module mdlFieldDefinitions

    Public Structure structField
        Dim strFieldname As String
        Dim strFormat As String
        Dim strValue As String
    End Structure

    Public Structure structSection
        Dim strSection As String
        Dim Fields() As structField
    End Structure

    Public Structure structSnapshot
        Dim Section() As structSection
    End Structure

    ''' <summary>A file's sections in the file's order, each field's text after "=" as its value.</summary>
    Private Function ReadSections(ByVal strFile As String) As structSection()
        Dim Sections() As structSection = {}
        Dim intPos As Integer

        For Each strLine In System.IO.File.ReadAllText(strFile).Replace(vbCr, "").Split(vbLf)
            strLine = strLine.Trim()
            If strLine.StartsWith("[") AndAlso strLine.EndsWith("]") Then
                ReDim Preserve Sections(Sections.Length)
                Sections(Sections.Length - 1) = New structSection With {.strSection = strLine.Substring(1, strLine.Length - 2), .Fields = {}}
            ElseIf Sections.Length > 0 AndAlso strLine.Contains("=") Then
                intPos = strLine.IndexOf("=")
                With Sections(Sections.Length - 1)
                    ReDim Preserve .Fields(.Fields.Length)
                    .Fields(.Fields.Length - 1) = New structField With {.strFieldname = strLine.Substring(0, intPos), .strFormat = "", .strValue = strLine.Substring(intPos + 1)}
                End With
            End If
        Next

        Return Sections
    End Function

    Public Function ReadFieldDefinitions(ByRef strCalledFrom As String, ByVal strFile As String, ByRef FieldDefs As structSnapshot) As Boolean
        Try
            FieldDefs.Section = ReadSections(strFile)
            'The value read is the field's format
            For Each Section In FieldDefs.Section
                For f = 0 To Section.Fields.Length - 1
                    Section.Fields(f).strFormat = Section.Fields(f).strValue
                    Section.Fields(f).strValue = ""
                Next
            Next
            Return True

        Catch ex As Exception
            strError = strCalledFrom & ".ReadFieldDefinitions: " & ex.Message & vbCrLf & strError
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Section(0) is the root section of FieldDefs with the file's values, then each further section
    ''' of the file that FieldDefs defines, in the file's order. Fields take their names and formats
    ''' from FieldDefs, and their values from the file, "" where it has none.
    ''' </summary>
    Public Sub ReadFileToSnapshot(ByRef strCalledFrom As String, ByRef FieldDefs As structSnapshot, ByVal strFile As String, ByRef Snapshot As structSnapshot, ByVal bolRootSectionOnly As Boolean)
        Dim FileSections() As structSection
        Dim strRoot As String

        Try
            Snapshot.Section = {}
            FileSections = ReadSections(strFile)
            strRoot = FieldDefs.Section(0).strSection
            Snapshot.Section = {SectionWithValues(FieldDefs.Section(0), Array.Find(FileSections, Function(FileSection) FileSection.strSection = strRoot))}
            If bolRootSectionOnly Then Return

            For Each FileSection In FileSections
                Dim intDefinition As Integer = Array.FindIndex(FieldDefs.Section, Function(Definition) Definition.strSection = FileSection.strSection)
                If intDefinition > 0 Then
                    ReDim Preserve Snapshot.Section(Snapshot.Section.Length)
                    Snapshot.Section(Snapshot.Section.Length - 1) = SectionWithValues(FieldDefs.Section(intDefinition), FileSection)
                End If
            Next

        Catch ex As Exception
            strError = strCalledFrom & ".ReadFileToSnapshot: " & ex.Message & vbCrLf & strError
        End Try
    End Sub

    ''' <summary>A copy of the definition with the values of the file's section (which may be empty).</summary>
    Private Function SectionWithValues(ByVal Definition As structSection, ByVal FileSection As structSection) As structSection
        Dim Section As New structSection With {.strSection = Definition.strSection, .Fields = CType(Definition.Fields.Clone(), structField())}

        For f = 0 To Section.Fields.Length - 1
            Dim strFieldname As String = Section.Fields(f).strFieldname
            Section.Fields(f).strValue = If(Array.Find(If(FileSection.Fields, {}), Function(Field) Field.strFieldname = strFieldname).strValue, "")
        Next

        Return Section
    End Function

End Module
