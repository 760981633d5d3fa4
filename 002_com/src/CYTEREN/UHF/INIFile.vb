' Reads and rewrites INI-style text files made of [section] headers and key = value lines through
' a TextFile wrapper, and keeps a cached section offset that a file watcher invalidates. Lookups
' (GetKeyValue, EnumSectionKeys) open the file, use FindSection to seek past the header, then read
' key lines until the next header; values may be quoted, use \\, \n and \t escapes, and repeated
' key lines are joined. Edits (SetKeyValue, DeleteKey, DeleteSection) copy every line into a temp
' file, changing or dropping the affected lines, then rename the temp file over the original and
' flag the file as changed. Shared version settings plus FindINIFile scan a directory for the
' first file whose key matches a value and whose version key meets a minimum.
#Region " Option & Imports "

Option Explicit On
Option Strict Off
Option Compare Binary


#End Region ' Option & Imports

Namespace CYTEREN.UHF
#Region " Class INIFile "
    ''' <summary>
    ''' Marks the class so the debugger steps over its code instead of stopping inside it.
    ''' </summary>
    <Diagnostics.DebuggerNonUserCode()> _
    Public Class INIFile

#Region " Member Var "

        ''' <summary>
        ''' Wrapper over the INI file on disk; every read and write goes through it, and it also
        ''' supplies the temp file that the rewriting methods copy into.
        ''' </summary>
        Private m_oTextFile As TextFile
        ''' <summary>
        ''' Watches the file's directory so outside edits can invalidate the cached section
        ''' position; it stays Nothing off Windows NT, and FindINIFile disposes it for the
        ''' candidates it only reads.
        ''' </summary>
        Private WithEvents m_oFileWatcher As System.IO.FileSystemWatcher
        ''' <summary>
        ''' When True, FindSection discards m_lSectionPos and scans from the top; it is set by the
        ''' constructor, by the watcher handlers and after each rewrite that reaches the rename
        ''' step.
        ''' </summary>
        Private m_bIsFileChanged As Boolean

        ''' <summary>
        ''' Default section used when a method gets a blank section name; only FindSection's second,
        ''' wrap-around pass assigns it.
        ''' </summary>
        Private m_szSectionName As String = Nothing
        ''' <summary>
        ''' Position TextFile reported for the last header FindSection matched; the next search
        ''' starts here, so repeated reads from the same or a later section skip the top of the
        ''' file.
        ''' </summary>
        Private m_lSectionPos As Long = 0

        ''' <summary>
        ''' Version section, key and minimum that FindINIFile checks; shared by every instance and
        ''' changed only through SetFindVersion.
        ''' </summary>
        Private Shared m_szVersionSection As String = "General"
        Private Shared m_szVersionKey As String = "Version"
        Private Shared m_dblFindVersion As Double = 1

#End Region ' Member Var

#Region " Event Handler "

        ''' <summary>
        ''' The watcher handlers only raise the flag, and only for events whose full path equals
        ''' this file's path under case-sensitive string equality; the file is rescanned lazily by
        ''' the next FindSection.
        ''' </summary>
        Private Sub m_oFileWatcher_Changed(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) Handles m_oFileWatcher.Changed
            If m_oTextFile IsNot Nothing Then
                If e.FullPath = m_oTextFile.FullPath Then
                    m_bIsFileChanged = True
                End If
            End If
        End Sub

        Private Sub m_oFileWatcher_Created(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) Handles m_oFileWatcher.Created
            If m_oTextFile IsNot Nothing Then
                If e.FullPath = m_oTextFile.FullPath Then
                    m_bIsFileChanged = True
                End If
            End If
        End Sub

        Private Sub m_oFileWatcher_Deleted(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) Handles m_oFileWatcher.Deleted
            If m_oTextFile IsNot Nothing Then
                If e.FullPath = m_oTextFile.FullPath Then
                    m_bIsFileChanged = True
                End If
            End If
        End Sub

        ''' <summary>
        ''' For a rename, e.FullPath is the new name, so a file renamed onto this path flags a
        ''' change, while renaming this file away does not match here.
        ''' </summary>
        Private Sub m_oFileWatcher_Renamed(ByVal sender As Object, ByVal e As System.IO.RenamedEventArgs) Handles m_oFileWatcher.Renamed
            If m_oTextFile IsNot Nothing Then
                If e.FullPath = m_oTextFile.FullPath Then
                    m_bIsFileChanged = True
                End If
            End If
        End Sub

#End Region ' Event Handler

#Region " Constructor "

        ''' <summary>
        ''' Calls the path constructor first so the TextFile exists before its encoding is switched
        ''' to the INI default.
        ''' </summary>
        Public Sub New(ByVal szFilePath As String, ByVal bIsINIDefaultANSIEncoding As Boolean)
            Me.New(szFilePath)
            If bIsINIDefaultANSIEncoding Then SetANSIEncodingToINIDefault()
        End Sub

        ''' <summary>
        ''' Same order as above, but passes the given encoding straight to TextFile.
        ''' </summary>
        Public Sub New(ByVal szFilePath As String, ByVal oANSIEncoding As System.Text.Encoding)
            Me.New(szFilePath)
            Me.ANSIEncoding = oANSIEncoding
        End Sub

        Public Sub New(ByVal szFilePath As String)
            Dim i As Integer

            ' Starts flagged so the first FindSection scans from offset zero.
            m_bIsFileChanged = True

            m_oTextFile = New TextFile(szFilePath)

            ' The last backslash splits the path into the watched directory and the file name used
            ' as filter; for C:\cfg\app.ini, i is 7, Path becomes C:\cfg and Filter app.ini.
            i = InStrRev(szFilePath, "\")
            ' Only Windows NT-family platforms get a watcher; elsewhere only this object's own
            ' rewrites set the change flag.
            If Environment.OSVersion.Platform = PlatformID.Win32NT Then
                m_oFileWatcher = New System.IO.FileSystemWatcher
                With m_oFileWatcher
                    If i > 0 Then
                        .Path = Left(szFilePath, i - 1)
                        If i < szFilePath.Length Then
                            .Filter = Mid(szFilePath, i + 1)
                        Else
                            ' A path ending in a backslash has no file name, so every file in the
                            ' directory is watched.
                            .Filter = "*.*"
                        End If
                        .EnableRaisingEvents = True
                    Else
                        ' With no backslash there is no directory to watch, so the watcher exists
                        ' but raises no events.
                        .EnableRaisingEvents = False
                    End If
                End With
            Else
                m_oFileWatcher = Nothing
            End If
        End Sub

#End Region ' Constructor

#Region " Properties "

        Public ReadOnly Property FullPath() As String
            Get
                Return m_oTextFile.FullPath
            End Get
        End Property

#End Region ' Properties

#Region " Private Methods "

        ''' <summary>
        ''' Reports whether a line is a section header and returns its trimmed name through
        ''' szSectionName; the '[' must be the first non-blank character, a ']' must follow with at
        ''' least one character between, and text after the ']' is ignored. For '  [ Main ] x' the
        ''' name is Main, '[ ]' yields an empty name, and '[]' or 'a [b]' are not headers.
        ''' </summary>
        Private Function IsSectionName(ByRef szLine As String, ByRef szSectionName As String) As Boolean
            Dim i, j As Integer
            Dim bIsSectionName As Boolean = False

            i = InStr(szLine, "[")
            If i > 1 Then
                If LTrim(Left(szLine, i - 1)).Length > 0 Then
                    i = 0
                End If
            End If
            If i > 0 Then
                i = i + 1
                j = InStr(i, szLine, "]")
                If j > i Then
                    szSectionName = Trim(Mid(szLine, i, j - i))
                    bIsSectionName = True
                End If
            End If
            Return bIsSectionName
        End Function

        ''' <summary>
        ''' Positions the already open file just past the named header, matched case-insensitively,
        ''' and returns True if found; callers then read the section's lines with ReadLine. If the
        ''' file is not open it returns False without reading.
        ''' </summary>
        Private Function FindSection(ByVal szSectionName As String) As Boolean

            Dim szLine As String = Nothing
            Dim szSN As String = Nothing
            Dim bFoundSection As Boolean = False

            If m_oTextFile.IsOpenFile Then
                ' Any change since the last search makes the cached offset unreliable, so the
                ' search restarts at the top.
                If m_bIsFileChanged Then
                    m_lSectionPos = 0
                    m_bIsFileChanged = False
                End If
                ' Starting from the cached header lets consecutive lookups in the same or a later
                ' section avoid rereading earlier lines.
                m_oTextFile.Position = m_lSectionPos
                While m_oTextFile.ReadLine(szLine)
                    If IsSectionName(szLine, szSN) Then
                        If StrComp(szSN, szSectionName, CompareMethod.Text) = 0 Then
                            m_lSectionPos = m_oTextFile.ReadLinePos
                            bFoundSection = True
                            Exit While
                        End If
                    End If
                End While
                ' A miss from a nonzero cached offset means the section, if present, lies above
                ' it; e.g. with the cache at [B] and a request for [A] earlier in the file, the
                ' first pass runs to end of file and the second finds [A].
                If bFoundSection = False AndAlso m_lSectionPos <> 0 Then
                    'rescan through top part of the file to find the beginning of the section
                    m_oTextFile.Position = 0
                    ' The ReadLinePos check stops the rescan before it re-enters the range the
                    ' first pass already covered.
                    While m_oTextFile.ReadLine(szLine) AndAlso (m_oTextFile.ReadLinePos < m_lSectionPos)
                        If IsSectionName(szLine, szSN) Then
                            If StrComp(szSN, szSectionName, CompareMethod.Text) = 0 Then
                                m_lSectionPos = m_oTextFile.ReadLinePos
                                m_szSectionName = szSectionName  'save the section name found 
                                bFoundSection = True
                                Exit While
                            End If
                        End If
                    End While
                End If
            End If
            Return bFoundSection
        End Function

#End Region ' Private Methods

#Region " Public Methods "

        ''' <summary>
        ''' Looks up a key in a section (blank means m_szSectionName) and returns its decoded value
        ''' through szValue; on any miss, including a file that cannot be opened, szValue becomes
        ''' szDefault and the result is False. Lines are read from just past the header until the
        ''' next header, and every matching key line is appended, so a value written in word-wrapped
        ''' pieces is rebuilt whole.
        ''' </summary>
        Public Function GetKeyValue( _
            ByVal szKeyName As String, _
            ByRef szValue As String, _
            Optional ByVal szDefault As String = Nothing, _
            Optional ByVal szSectionName As String = Nothing) As Boolean

            Dim i, j, k As Integer
            Dim szLine As String = Nothing
            Dim szSN As String = Nothing
            Dim szCompareName As String
            Dim sb As New System.Text.StringBuilder
            Dim bFoundValue As Boolean = False

            If m_oTextFile.OpenFile(True) Then
                ' Trim turns Nothing into an empty string, so an omitted section falls through to
                ' the default.
                szSectionName = Trim(szSectionName)
                If szSectionName Is Nothing OrElse szSectionName.Length = 0 Then
                    szSectionName = m_szSectionName
                End If
                If FindSection(szSectionName) Then
                    While m_oTextFile.ReadLine(szLine)
                        If IsSectionName(szLine, szSN) Then
                            Exit While
                        End If
                        ' A line counts as a key only if it has '=' with no ';' or apostrophe
                        ' before it, so '; a = 1' is skipped as a comment; a ';' after the '='
                        ' stays part of the value.
                        i = InStr(szLine, "=", CompareMethod.Binary)
                        If i > 0 Then
                            j = InStr(szLine, ";", CompareMethod.Binary)
                            If j > 0 AndAlso j < i Then
                                i = 0
                            Else
                                j = InStr(szLine, "'", CompareMethod.Binary)
                                If j > 0 AndAlso j < i Then
                                    i = 0
                                End If
                            End If
                        End If
                        If i > 0 Then
                            szCompareName = Trim(Left(szLine, i - 1))
                            If StrComp(szCompareName, szKeyName, CompareMethod.Text) = 0 Then
                                szCompareName = Trim(Mid(szLine, i + 1))
                                ' A value starting with a quote is unquoted: doubled quotes are
                                ' stepped over and the text up to the first lone quote is kept
                                ' with doubled quotes collapsed. For "say ""hi""" the closing
                                ' quote is at 12 and the value becomes say "hi"; without a closing
                                ' quote the value is kept as written.
                                j = InStr(1, szCompareName, """")
                                If j = 1 Then
                                    Do
                                        k = InStr(j + 1, szCompareName, """")
                                        If k > j Then
                                            If Mid(szCompareName, k + 1, 1) = """" Then
                                                j = k + 1
                                            Else
                                                szCompareName = Mid(szCompareName, 2, k - 2).Replace("""""", """")
                                                Exit Do
                                            End If
                                        End If
                                    Loop While k > 0
                                End If
                                ' Appending rather than assigning joins repeated key lines in file
                                ' order, which is the form SetKeyValue writes when word-wrapping.
                                sb.Append(szCompareName)
                                bFoundValue = True
                            End If
                        End If
                    End While
                    If bFoundValue Then
                        ' NUL parks escaped backslashes so one cannot pair with the next letter:
                        ' stored a\\nb becomes a, NUL, n, b, so "\n" finds no match and the result
                        ' is a literal a\nb, while stored a\nb becomes a, line break, b.
                        sb.Replace("\\", vbNullChar)
                        sb.Replace("\n", vbCrLf)
                        sb.Replace("\t", vbTab)
                        sb.Replace(vbNullChar, "\")
                        szValue = sb.ToString
                    End If
                End If
                ' The file is closed on every path where it was opened.
                m_oTextFile.CloseFile()
            End If

            If bFoundValue = False Then
                szValue = szDefault
            End If
            Return bFoundValue
        End Function

        ''' <summary>
        ''' Writes a key into a section by copying the whole file line by line into a temp file,
        ''' replacing or inserting the key on the way, then renaming the temp file over the
        ''' original. Copied lines are trimmed, runs of blank lines shrink to one, leading and
        ''' trailing blanks vanish, and each section header after the first written line gets one
        ''' blank line before it. A missing file is created first and a missing section is appended
        ''' at the end.
        ''' </summary>
        Public Function SetKeyValue( _
                ByVal szKeyName As String, _
                ByRef szValue As String, _
                Optional ByVal szSectionName As String = Nothing, _
                Optional ByVal iWordWrap As Integer = 0) As Boolean

            Dim szLine As String = Nothing
            Dim bTrimLine As Boolean
            Dim bAddEmptyLine As Boolean
            Dim szSN As String = Nothing
            Dim bMatchSection As Boolean
            Dim bSectionTopFound As Boolean
            Dim bFirstLine As Boolean
            Dim bValueSet As Boolean
            Dim bReadNext As Boolean
            Dim bSectionMatched As Boolean
            Dim oTempFile As TextFile = Nothing
            Dim szCompareName As String
            Dim szNewLine As String
            Dim i As Integer
            Dim bIsSuccess As Boolean = False
            Dim sb As New System.Text.StringBuilder

            ' Encoding mirrors GetKeyValue's decoding: backslashes are parked as NUL, CRLF and tab
            ' become \n and \t, then each NUL becomes a doubled backslash, so C:\x, line break, y
            ' is stored as C:\\x\ny.
            sb.Append(szValue)
            sb.Replace("\", vbNullChar)
            sb.Replace(vbCrLf, "\n")
            sb.Replace(vbTab, "\t")
            sb.Replace(vbNullChar, "\\")
            szNewLine = sb.ToString

            With m_oTextFile
                ' An existing file is opened for the copy and a missing one is created as ANSI so
                ' there is a source to read; either way output goes to a temp file from TextFile,
                ' and without one nothing is written.
                If .IsFileExist Then
                    If .OpenFile(False) Then
                        oTempFile = m_oTextFile.CreateTempFile()
                    End If
                Else
                    If .CreateFile(TextFile.iTXTFileTypeConstants.TXT_FILETYPE_ANSI) Then
                        oTempFile = m_oTextFile.CreateTempFile()
                    End If
                End If
            End With
            If oTempFile IsNot Nothing Then
                szSectionName = Trim(szSectionName)
                If szSectionName Is Nothing OrElse szSectionName.Length = 0 Then
                    szSectionName = m_szSectionName
                End If
                bMatchSection = False
                bSectionMatched = False
                bFirstLine = True          'no line has been written yet
                bValueSet = False
                bReadNext = True
                ' Each pass reads one line and decides whether the key goes in before it
                ' (bSectionTopFound), whether the line itself is copied (bTrimLine) and whether a
                ' blank separator is pending (bAddEmptyLine); one last pass runs after end of file
                ' so a key not yet written can be appended.
                While bReadNext 'keep looping if there are more lines to read
                    bTrimLine = True
                    bSectionTopFound = False
                    bReadNext = m_oTextFile.ReadLine(szLine)
                    If bReadNext Then
                        szLine = Trim(szLine)
                        ' Section match ignores case. Leaving the matched section without having
                        ' written the value marks the insert point, so a new key lands right after
                        ' the section's last nonblank line, ahead of the separator and next
                        ' header.
                        If IsSectionName(szLine, szSN) Then
                            If StrComp(szSectionName, szSN, CompareMethod.Text) = 0 Then
                                bMatchSection = True
                                bSectionMatched = True
                            Else
                                If bMatchSection AndAlso Not bValueSet Then
                                    bSectionTopFound = True  'reached start of next section
                                End If
                                bMatchSection = False
                            End If
                            If Not bFirstLine Then
                                bAddEmptyLine = True
                            End If
                        End If

                        If bMatchSection Then
                            i = InStr(1, szLine, "=")
                            If i > 0 Then
                                szCompareName = Trim(Left(szLine, i - 1))
                                If StrComp(szCompareName, szKeyName, CompareMethod.Text) = 0 Then
                                    ' Adopts the file's spelling of the key so a case-only
                                    ' difference does not change the name written back.
                                    If szKeyName <> szCompareName Then
                                        szKeyName = szCompareName
                                    End If
                                    ' Only the first occurrence is replaced; since bTrimLine is
                                    ' cleared for every match, later lines of the same key, such
                                    ' as older word-wrapped pieces, are dropped.
                                    If Not bValueSet Then
                                        bSectionTopFound = True  'replace existing key
                                    End If
                                    bTrimLine = False
                                End If
                            End If
                        End If
                    Else
                        ' At end of file a value still unwritten means its section was the last
                        ' one or does not exist.
                        If Not bValueSet Then
                            bSectionTopFound = True   'end of file
                        End If
                        bTrimLine = False
                    End If

                    If bSectionTopFound Then   'insert new key-value
                        ' When the section never appeared, its header is appended, preceded by a
                        ' blank line unless nothing has been written yet.
                        If Not bSectionMatched Then   'if section not found, create section
                            If Not bFirstLine Then    'insert newline if last section is not the last line of file
                                bIsSuccess = oTempFile.WriteLine(Nothing)
                            End If
                            bIsSuccess = oTempFile.WriteLine("[" & szSectionName & "]")
                        End If
                        If bIsSuccess Then
                            ' Values with leading or trailing whitespace are quoted with inner
                            ' quotes doubled so GetKeyValue's Trim keeps the spaces; ' a' is
                            ' written as key = " a".
                            If iWordWrap = 0 Then
                                If Trim(szNewLine).Length <> szNewLine.Length Then
                                    bIsSuccess = oTempFile.WriteLine(szKeyName & " = """ & szNewLine.Replace("""", """""") & """")
                                Else
                                    bIsSuccess = oTempFile.WriteLine(szKeyName & " = " & szNewLine)
                                End If
                            Else
                                ' Word wrap splits the encoded value into iWordWrap-character
                                ' pieces, one key line each, which GetKeyValue joins again; with
                                ' iWordWrap 4, abcdefghij becomes key = abcd, key = efgh and key =
                                ' ij, and each piece is quoted on its own when it has edge spaces.
                                Dim iLastIndex As Integer = szNewLine.Length
                                For i = 1 To iLastIndex Step iWordWrap
                                    szCompareName = Mid(szNewLine, i, iWordWrap)
                                    If Trim(szCompareName).Length <> szCompareName.Length Then
                                        bIsSuccess = oTempFile.WriteLine(szKeyName & " = """ & szCompareName.Replace("""", """""") & """")
                                    Else
                                        bIsSuccess = oTempFile.WriteLine(szKeyName & " = " & szCompareName)
                                    End If
                                    If Not bIsSuccess Then
                                        Exit For
                                    End If
                                Next
                            End If
                            ' bValueSet prevents a second insertion later in the pass.
                            If bIsSuccess Then
                                bValueSet = True
                            End If
                        End If
                    End If

                    ' Blank lines only set a pending separator, which is written once before the
                    ' next nonblank line.
                    If bTrimLine Then
                        If szLine.Length = 0 Then   'an empty line
                            If Not bAddEmptyLine AndAlso Not bFirstLine Then
                                bAddEmptyLine = True
                            End If
                        Else
                            bFirstLine = False
                            If bAddEmptyLine Then
                                bIsSuccess = oTempFile.WriteLine(Nothing)
                                bAddEmptyLine = False
                                ' A failed write ends the copy with bIsSuccess False, so the temp
                                ' file is discarded below.
                                If Not bIsSuccess Then
                                    Exit While
                                End If
                            End If
                            bIsSuccess = oTempFile.WriteLine(szLine)
                            If Not bIsSuccess Then
                                Exit While
                            End If
                        End If
                    End If
                End While
                oTempFile.CloseFile()
                m_oTextFile.CloseFile()

                ' On success the temp file replaces the original and the flag makes the next
                ' FindSection drop its cached offset, which may point into the old layout; on
                ' failure the temp file is deleted and the original is left untouched.
                If bIsSuccess Then
                    bIsSuccess = oTempFile.Rename(m_oTextFile.FullPath, True)
                    m_bIsFileChanged = True
                Else
                    Try
                        System.IO.File.Delete(oTempFile.FullPath)
                    Catch ex As Exception
                        Debug.Print("INIFILE.SetKeyValue - " & ex.ToString)
                    End Try
                End If
            Else
                m_oTextFile.CloseFile()
            End If
            Return bIsSuccess
        End Function

        ''' <summary>
        ''' Rewrites the file without every line of the key in the given section (name compared
        ''' case-insensitively), so all word-wrapped pieces go too, while other lines are trimmed
        ''' and blank runs tidied as in SetKeyValue. The file must already exist. The result is True
        ''' whenever the copy and rename succeed, even if no such key was present; if nothing at all
        ''' was written it is False and the file stays as is.
        ''' </summary>
        Public Function DeleteKey(ByVal szKeyName As String, Optional ByVal szSectionName As String = Nothing) As Boolean
            Dim szLine As String = Nothing
            Dim bMatchLine As Boolean
            Dim szSN As String = Nothing
            Dim bMatchSection As Boolean
            Dim bSectionTopFound As Boolean
            Dim bFirstLine As Boolean
            Dim bValueDeleted As Boolean = False
            Dim bReadNext As Boolean
            Dim oTempFile As TextFile = Nothing
            Dim szCompareName As String
            Dim i As Integer

            With m_oTextFile
                If .OpenFile(False) Then
                    oTempFile = m_oTextFile.CreateTempFile()
                End If
            End With
            If oTempFile IsNot Nothing Then
                szSectionName = Trim(szSectionName)
                If szSectionName Is Nothing OrElse szSectionName.Length = 0 Then
                    szSectionName = m_szSectionName
                End If
                bMatchSection = False
                bFirstLine = True          'no line has been written yet
                bReadNext = True
                While bReadNext 'keep looping if there are more lines to read
                    ' bMatchLine True means the line is kept; bSectionTopFound here means a blank
                    ' separator is pending.
                    bMatchLine = True
                    bReadNext = m_oTextFile.ReadLine(szLine)
                    If bReadNext Then
                        szLine = Trim(szLine)
                        If IsSectionName(szLine, szSN) Then
                            If StrComp(szSectionName, szSN, CompareMethod.Text) = 0 Then
                                bMatchSection = True
                            Else
                                bMatchSection = False
                            End If
                            If Not bFirstLine Then
                                bSectionTopFound = True
                            End If
                        End If
                        If bMatchSection Then
                            ' Only the trimmed text before the first '=' is compared, so a line
                            ' like '; k = 1' never matches key k.
                            i = InStr(1, szLine, "=")
                            If i > 0 Then
                                szCompareName = Trim(Left(szLine, i - 1))
                                If StrComp(szCompareName, szKeyName, CompareMethod.Text) = 0 Then
                                    bMatchLine = False
                                End If
                            End If
                        End If
                    Else
                        ' End of file: nothing to copy on this last pass.
                        bMatchLine = False
                    End If

                    If bMatchLine Then
                        If szLine.Length = 0 Then   'an empty line
                            If Not bSectionTopFound AndAlso Not bFirstLine Then
                                bSectionTopFound = True
                            End If
                        Else
                            bFirstLine = False
                            If bSectionTopFound Then
                                bValueDeleted = oTempFile.WriteLine(Nothing)
                                bSectionTopFound = False
                                If Not bValueDeleted Then
                                    Exit While
                                End If
                            End If

                            bValueDeleted = oTempFile.WriteLine(szLine)
                            If Not bValueDeleted Then
                                Exit While
                            End If
                        End If
                    End If

                End While
                oTempFile.CloseFile()
                m_oTextFile.CloseFile()
                ' Same commit step as SetKeyValue: rename and flag on success, delete the temp
                ' file otherwise.
                If bValueDeleted Then
                    bValueDeleted = oTempFile.Rename(m_oTextFile.FullPath, True)
                    m_bIsFileChanged = True
                Else
                    Try
                        System.IO.File.Delete(oTempFile.FullPath)
                    Catch ex As Exception
                        Debug.Print("INIFILE.DeleteKey - " & ex.ToString)
                    End Try
                End If
            Else
                m_oTextFile.CloseFile()
            End If
            Return bValueDeleted
        End Function

        ''' <summary>
        ''' Rewrites the file without the named section: its header and every line up to the next
        ''' header, comments and blanks included, are dropped, and a blank line still separates the
        ''' surrounding sections. A blank name falls back to m_szSectionName, and a name not found
        ''' still yields a tidied rewrite and True. When no line survives, as when the file held
        ''' only that section, the result is False and the file stays unchanged.
        ''' </summary>
        Public Function DeleteSection(ByVal szSectionName As String) As Boolean
            Dim szLine As String = Nothing
            Dim bMatchLine As Boolean
            Dim szSN As String = Nothing
            Dim bMatchSection As Boolean
            Dim bSectionTopFound As Boolean
            Dim bFirstLine As Boolean
            Dim bReadNext As Boolean
            Dim bSectionDeleted As Boolean = False
            Dim oTempFile As TextFile = Nothing

            With m_oTextFile
                If .OpenFile(False) Then
                    oTempFile = m_oTextFile.CreateTempFile()
                End If
            End With
            If oTempFile IsNot Nothing Then
                szSectionName = Trim(szSectionName)
                If szSectionName Is Nothing OrElse szSectionName.Length = 0 Then
                    szSectionName = m_szSectionName
                End If
                bMatchSection = False
                bFirstLine = True          'no line has been written yet
                bReadNext = True
                While bReadNext 'keep looping if there are more lines to read
                    bMatchLine = True
                    bReadNext = m_oTextFile.ReadLine(szLine)
                    If bReadNext Then
                        szLine = Trim(szLine)
                        If IsSectionName(szLine, szSN) Then
                            If StrComp(szSectionName, szSN, CompareMethod.Text) = 0 Then
                                bMatchSection = True
                            Else
                                bMatchSection = False
                            End If
                            If Not bFirstLine Then
                                bSectionTopFound = True
                            End If
                        End If
                        ' While inside the matched section every line, its header included, is
                        ' dropped.
                        If bMatchSection Then
                            bMatchLine = False
                        End If
                    Else
                        bMatchLine = False
                    End If

                    If bMatchLine Then
                        If szLine.Length = 0 Then   'an empty line
                            If Not bSectionTopFound AndAlso Not bFirstLine Then
                                bSectionTopFound = True
                            End If
                        Else
                            bFirstLine = False
                            If bSectionTopFound Then
                                bSectionDeleted = oTempFile.WriteLine(Nothing)
                                bSectionTopFound = False
                                If Not bSectionDeleted Then
                                    Exit While
                                End If
                            End If

                            bSectionDeleted = oTempFile.WriteLine(szLine)
                            If Not bSectionDeleted Then
                                Exit While
                            End If
                        End If
                    End If

                End While
                oTempFile.CloseFile()
                m_oTextFile.CloseFile()
                If bSectionDeleted Then
                    bSectionDeleted = oTempFile.Rename(m_oTextFile.FullPath, True)
                    m_bIsFileChanged = True
                Else
                    Try
                        System.IO.File.Delete(oTempFile.FullPath)
                    Catch ex As Exception
                        Debug.Print("INIFILE.DeleteSection - " & ex.ToString)
                    End Try
                End If
            Else
                m_oTextFile.CloseFile()
            End If
            Return bSectionDeleted
        End Function

        ''' <summary>
        ''' Fills oSectionNames, created if Nothing, with every header name in file order,
        ''' duplicates included, and returns True if at least one was found; the collection is
        ''' emptied even when the file cannot be opened.
        ''' </summary>
        Public Function EnumSectionNames(ByRef oSectionNames As System.Collections.Specialized.StringCollection) As Boolean
            Dim szLine As String = Nothing
            Dim szSN As String = Nothing
            Dim bFoundSection As Boolean = False

            If oSectionNames Is Nothing Then
                oSectionNames = New System.Collections.Specialized.StringCollection
            Else
                oSectionNames.Clear()
            End If
            If m_oTextFile.OpenFile(False) Then
                While m_oTextFile.ReadLine(szLine)
                    If IsSectionName(szLine, szSN) Then
                        oSectionNames.Add(szSN)
                    End If
                End While
                If oSectionNames.Count > 0 Then bFoundSection = True
                m_oTextFile.CloseFile()
            End If
            Return bFoundSection
        End Function

        ''' <summary>
        ''' Lists the keys of one section, optionally only those starting with szKeyPrefix, into two
        ''' collections aligned by index. Key lines are parsed as in GetKeyValue, and repeated keys
        ''' keep their first position with their values joined. A blank section name is passed to
        ''' FindSection as is rather than replaced by the default.
        ''' </summary>
        Public Function EnumSectionKeys( _
            ByRef szSectionName As String, _
            ByRef oKeyNames As System.Collections.Specialized.StringCollection, _
            ByRef oKeyValues As System.Collections.Specialized.StringCollection, _
            Optional ByVal szKeyPrefix As String = Nothing) As Boolean

            Dim bMatchPrefix As Boolean = False
            Dim bIsKeyEnabled As Boolean
            Dim i, j, k As Integer
            Dim szLine As String = Nothing
            Dim szSN As String = Nothing
            Dim szKeyName As String
            Dim szKeyValue As String
            Dim bFoundKey As Boolean = False
            Dim sb As New System.Text.StringBuilder
            Dim htTemp As New System.Collections.Specialized.StringDictionary

            If oKeyNames Is Nothing Then
                oKeyNames = New System.Collections.Specialized.StringCollection
            Else
                oKeyNames.Clear()
            End If
            If oKeyValues Is Nothing Then
                oKeyValues = New System.Collections.Specialized.StringCollection
            Else
                oKeyValues.Clear()
            End If
            ' Trim maps a missing prefix to an empty string, which turns the filter off.
            szKeyPrefix = Trim(szKeyPrefix)
            If szKeyPrefix.Length > 0 Then
                bMatchPrefix = True
            End If
            If m_oTextFile.OpenFile(False) Then
                If FindSection(szSectionName) Then
                    While m_oTextFile.ReadLine(szLine)
                        If IsSectionName(szLine, szSN) Then
                            Exit While
                        End If
                        i = InStr(szLine, "=")
                        If i > 0 Then
                            j = InStr(szLine, ";")
                            If j > 0 AndAlso j < i Then
                                i = 0
                            Else
                                j = InStr(szLine, "'")
                                If j > 0 AndAlso j < i Then
                                    i = 0
                                End If
                            End If
                        End If
                        If i > 0 Then
                            szKeyName = Trim(Left(szLine, i - 1))
                            szKeyValue = Trim(Mid(szLine, i + 1))
                            j = InStr(1, szKeyValue, """")
                            If j = 1 Then
                                Do
                                    k = InStr(j + 1, szKeyValue, """")
                                    If k > j Then
                                        If Mid(szKeyValue, k + 1, 1) = """" Then
                                            j = k + 1
                                        Else
                                            szKeyValue = Mid(szKeyValue, 2, k - 2).Replace("""""", """")
                                            Exit Do
                                        End If
                                    End If
                                Loop While k > 0
                            End If
                            bIsKeyEnabled = True
                            If bMatchPrefix Then
                                ' The prefix must sit at position 1 of the key, ignoring case; for
                                ' prefix Item, ItemA and itemB pass and MyItem does not.
                                If InStr(szKeyName, szKeyPrefix, CompareMethod.Text) <> 1 Then
                                    bIsKeyEnabled = False
                                End If
                            End If

                            If bIsKeyEnabled Then
                                Try
                                    ' StringDictionary keys ignore case, so Key and KEY merge into
                                    ' one entry listed under the first spelling seen.
                                    If htTemp.ContainsKey(szKeyName) Then
                                        htTemp(szKeyName) = htTemp(szKeyName) & szKeyValue
                                    Else
                                        htTemp.Add(szKeyName, szKeyValue)
                                        oKeyNames.Add(szKeyName)
                                    End If
                                    bFoundKey = True
                                Catch ex As Exception
                                    Debug.Print("INIFILE.EnumSectionKeys - " & ex.ToString)
                                    bFoundKey = False
                                    Exit While
                                End Try
                            End If
                        End If
                    End While

                    ' Values are unescaped only after joining, so an escape split across two
                    ' wrapped lines is still decoded.
                    If bFoundKey Then
                        For k = 0 To oKeyNames.Count - 1
                            If sb.Length > 0 Then sb.Remove(0, sb.Length)
                            sb.Append(htTemp(oKeyNames(k)))
                            sb.Replace("\\", vbNullChar)
                            sb.Replace("\n", vbCrLf)
                            sb.Replace("\t", vbTab)
                            sb.Replace(vbNullChar, "\")
                            oKeyValues.Add(sb.ToString)
                        Next
                    End If
                End If
                m_oTextFile.CloseFile()
            End If

            Return bFoundKey
        End Function

        ''' <summary>
        ''' Sets the shared version filter for every later FindINIFile call; names are trimmed, and
        ''' an empty key or section or a version of zero or less turns the check off.
        ''' </summary>
        Public Shared Sub SetFindVersion(ByVal dblVersion As Double, ByVal szVersionKey As String, ByVal szVersionSection As String)
            m_szVersionSection = Trim(szVersionSection)
            m_szVersionKey = Trim(szVersionKey)
            m_dblFindVersion = dblVersion
        End Sub

        ''' <summary>
        ''' Changes only the minimum version and keeps the current key and section.
        ''' </summary>
        Public Shared Sub SetFindVersion(ByVal dblVersion As Double)
            m_dblFindVersion = dblVersion
        End Sub

        ''' <summary>
        ''' Searches without switching candidates to the INI default encoding.
        ''' </summary>
        Public Shared Function FindINIFile(ByVal szDirPath As String, ByVal szFindKey As String, ByVal szFindValue As String, ByVal szSection As String, Optional ByVal szSubName As String = "ini,inf", Optional ByVal szDelimiter As String = ",") As INIFile
            Return FindINIFile(False, szDirPath, szFindKey, szFindValue, szSection, szSubName, szDelimiter)
        End Function

        ''' <summary>
        ''' Returns a new INIFile for the first file in szDirPath, with one of the comma-separated
        ''' extensions in szSubName, whose key in szSection equals szFindValue or lists it as a
        ''' delimited item and which, with the version filter on, has a version at or above the
        ''' minimum. Blank arguments or no match give Nothing. Candidates are checked in extension
        ''' order, then in the order Dir returns names.
        ''' </summary>
        Public Shared Function FindINIFile(ByVal bIsINIDefaultANSIEncoding As Boolean, ByVal szDirPath As String, ByVal szFindKey As String, ByVal szFindValue As String, ByVal szSection As String, Optional ByVal szSubName As String = "ini,inf", Optional ByVal szDelimiter As String = ",") As INIFile
            Dim ocInIFiles As New System.Collections.Specialized.StringCollection
            Dim i As Integer
            Dim szSubNames() As String
            Dim szFoundFilePath As String
            Dim szCompareValue As String = Nothing
            Dim iStartIndex, iEndIndex, iDelimiterIndex As Integer
            Dim oINIFile As INIFile
            Dim bIsFound As Boolean
            Dim oFoundINIFile As INIFile = Nothing

            szDirPath = Trim(szDirPath)
            szFindKey = Trim(szFindKey)
            szFindValue = Trim(szFindValue)
            szSection = Trim(szSection)
            szSubName = Trim(szSubName)

            ' Trim turns Nothing into an empty string, so a missing argument fails this test
            ' instead of throwing.
            If szDirPath.Length > 0 AndAlso _
                szFindKey.Length > 0 AndAlso _
                szFindValue.Length > 0 AndAlso _
                szSection.Length > 0 AndAlso _
                szSubName.Length > 0 Then

                If Right(szDirPath, 1) <> "\" Then
                    szDirPath = szDirPath & "\"
                End If

                szSubNames = Split(szSubName, ",")
                Try
                    For i = 0 To szSubNames.Length - 1          'find all ini files
                        ' Dir with a pattern starts a listing and Dir() returns each next name
                        ' until an empty string; an exception stops the listing but keeps files
                        ' already collected.
                        szFoundFilePath = Dir(szDirPath & "*." & Trim(szSubNames(i)))
                        While (szFoundFilePath IsNot Nothing) AndAlso (szFoundFilePath.Length > 0)
                            ocInIFiles.Add(szDirPath & szFoundFilePath)
                            szFoundFilePath = Dir()
                        End While
                    Next
                Catch ex As Exception
                    Debug.Print("INIFILE.FindINIFile - " & ex.ToString)
                End Try

                szFoundFilePath = Nothing
                For i = 0 To ocInIFiles.Count - 1
                    szFoundFilePath = ocInIFiles.Item(i)
                    ' Each candidate is only read here, so its watcher is disposed at once; the
                    ' object returned is built separately below.
                    oINIFile = New INIFile(szFoundFilePath, bIsINIDefaultANSIEncoding)
                    If oINIFile.m_oFileWatcher IsNot Nothing Then oINIFile.m_oFileWatcher.Dispose()
                    If oINIFile.GetKeyValue(szFindKey, szCompareValue, Nothing, szSection) Then
                        ' A whole-value match ignores case; otherwise each occurrence of
                        ' szFindValue is tested as an item bounded by szDelimiter or the value's
                        ' ends and compared, after trimming, with case. For A, B,C and B the
                        ' occurrence at 4 gives start 3 and end 5, and Mid yields ' B', which
                        ' trims to B.
                        bIsFound = (StrComp(szFindValue, szCompareValue, CompareMethod.Text) = 0)
                        If Not bIsFound Then
                            iDelimiterIndex = InStr(szCompareValue, szFindValue)
                            While iDelimiterIndex > 0
                                If iDelimiterIndex = 1 Then
                                    iStartIndex = 1
                                Else
                                    ' When the occurrence is not at position 1 and no delimiter
                                    ' precedes it, iStartIndex stays 0 and the occurrence is
                                    ' rejected; for AB,B the B at 2 is skipped and the one at 4
                                    ' matches.
                                    iStartIndex = InStrRev(szCompareValue, szDelimiter, iDelimiterIndex - 1)
                                    If iStartIndex > 0 Then
                                        iStartIndex = iStartIndex + 1
                                    End If
                                End If
                                ' The next delimiter after the occurrence ends the item and is
                                ' where the next search starts; with none, the item runs to the
                                ' end and the loop finishes.
                                iEndIndex = InStr(iDelimiterIndex + szFindValue.Length, szCompareValue, szDelimiter)
                                iDelimiterIndex = iEndIndex
                                If iEndIndex = 0 Then
                                    iEndIndex = szCompareValue.Length + 1
                                Else
                                    iDelimiterIndex = InStr(iDelimiterIndex + 1, szCompareValue, szFindValue)
                                End If
                                If iStartIndex > 0 AndAlso StrComp(Trim(Mid(szCompareValue, iStartIndex, iEndIndex - iStartIndex)), szFindValue, CompareMethod.Binary) = 0 Then
                                    bIsFound = True
                                    Exit While
                                End If
                            End While
                        End If
                        If bIsFound Then
                            ' With the filter on, a value match is not enough: the version key
                            ' must convert to a Double at or above m_dblFindVersion, and a missing
                            ' or unconvertible version skips the file.
                            If m_dblFindVersion > 0 AndAlso m_szVersionSection.Length > 0 AndAlso m_szVersionKey.Length > 0 Then
                                bIsFound = False
                                If oINIFile.GetKeyValue(m_szVersionKey, szCompareValue, Nothing, m_szVersionSection) Then
                                    Try
                                        If CDbl(szCompareValue) >= m_dblFindVersion Then
                                            bIsFound = True
                                            Exit For
                                        End If
                                    Catch ex As Exception
                                        Debug.Print("INIFILE.FindINIFile - " & ex.ToString)
                                    End Try
                                End If
                            Else
                                Exit For
                            End If
                        End If

                    End If
                Next
                ' szFoundFilePath still holds the qualifying file because both exits leave the
                ' loop right after it was assigned.
                If bIsFound Then
                    oFoundINIFile = New INIFile(szFoundFilePath, bIsINIDefaultANSIEncoding)
                End If
            End If
            Return oFoundINIFile
        End Function

        ''' <summary>
        ''' Encoding TextFile uses for ANSI text, read and written straight through.
        ''' </summary>
        Public Property ANSIEncoding As System.Text.Encoding
            Get
                Return m_oTextFile.ANSIEncoding
            End Get
            Set(value As System.Text.Encoding)
                m_oTextFile.ANSIEncoding = value
            End Set
        End Property

        ''' <summary>
        ''' Chooses the big5 code page, falling back to ASCII when GetEncoding throws because that
        ''' code page is unavailable.
        ''' </summary>
        Public Sub SetANSIEncodingToINIDefault()
            Dim bEncodingError As Boolean
            Try
                m_oTextFile.ANSIEncoding = System.Text.Encoding.GetEncoding("big5")
            Catch ex As Exception
                bEncodingError = True
            End Try
            If bEncodingError Then
                m_oTextFile.ANSIEncoding = System.Text.Encoding.ASCII
            End If
        End Sub

#End Region ' Public Methods

    End Class
#End Region ' Class INIFile

End Namespace
