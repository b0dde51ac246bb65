' Keeps an INI file's sections and key/value pairs readable and editable one line at a time. The
' readers (GetKeyValue, EnumSectionKeys) open the file and let FindSection place the stream just
' after the wanted header. They then read the section body up to the next header. The editors
' (SetKeyValue, DeleteKey, DeleteSection) copy every line into a temp file, dropping or inserting
' lines on the way, and then swap that file in. Values are stored escaped, and quoted when they
' have edge spaces; the readers undo both and join repeated key lines. FindINIFile searches a
' folder for a file whose key holds a given value, filtered by shared version settings.
Imports System.IO
Imports System.Collections.Specialized
Imports Microsoft.VisualBasic.Strings
Imports System.Text

''' <summary>
''' Reads and edits an INI text file through clsTextFile. Edits copy the file line by line into a
''' temp file and rename it over the original, so a failed write leaves the original in place.
''' Section lookups remember the position of the last found header, and the file watcher
''' invalidates that position when the file changes.
''' </summary>
Public Class clsINIFile
    ''' <summary>
    ''' Owns the INI file itself; each public method opens it, works through its stream and closes
    ''' it before returning.
    ''' </summary>
    Private m_oTextFile As clsTextFile
    '파일 변경 체크용 변수
    Private WithEvents m_oFileWatcher As System.IO.FileSystemWatcher
    ''' <summary>
    ''' Raised by the constructor and by any watcher event on this path; FindSection reads and
    ''' clears it, so the next lookup after a change starts scanning from the top of the file.
    ''' </summary>
    Private m_bIsFileChanged As Boolean
    '섹션을 찾는데 필요한 변수
    Private m_szSectionName As String = Nothing
    ''' <summary>
    ''' Name and header position of the section FindSection last matched. The name is the default
    ''' section for the public methods when the caller passes none. Only FindSection updates these
    ''' two fields, so the editing methods read the name but never change either field.
    ''' </summary>
    Private m_lSectionPos As Long = 0

    ''' <summary>
    ''' Version filter applied by FindINIFile: a candidate file must hold a number of at least
    ''' m_dblFindVersion under this section and key. Being Shared, one SetFindVersion call affects
    ''' every later search; a version of 0 or less, or an empty name, turns the filter off.
    ''' </summary>
    Private Shared m_szVersionSection As String = "General"
    Private Shared m_szVersionKey As String = "Version"
    Private Shared m_dblFindVersion As Double = 1.0

    ''' <summary>
    ''' Each watcher handler only compares the event path with this file's path as strings and
    ''' raises the change flag; nothing is read here, so the cost of a change is one rescan from the
    ''' top on the next lookup.
    ''' </summary>
    Private Sub m_oFileWatcher_Changed(ByVal sender As System.Object, _
                                       ByVal e As System.IO.FileSystemEventArgs) Handles m_oFileWatcher.Changed
        If Not m_oTextFile Is Nothing AndAlso e.FullPath = m_oTextFile.FullPath Then '파일이 변경됨.
            m_bIsFileChanged = True
        End If
    End Sub

    Private Sub m_oFileWatcher_Created(ByVal sender As System.Object, _
                                       ByVal e As System.IO.FileSystemEventArgs) Handles m_oFileWatcher.Created
        If Not m_oTextFile Is Nothing AndAlso e.FullPath = m_oTextFile.FullPath Then '파일이 변경됨.
            m_bIsFileChanged = True
        End If
    End Sub

    Private Sub m_oFileWatcher_Deleted(ByVal sender As Object, _
                                       ByVal e As System.IO.FileSystemEventArgs) Handles m_oFileWatcher.Deleted
        If Not m_oTextFile Is Nothing AndAlso e.FullPath = m_oTextFile.FullPath Then '파일이 변경됨.
            m_bIsFileChanged = True
        End If
    End Sub

    ''' <summary>
    ''' For a rename, e.FullPath is the new name, so renaming another file onto this path also
    ''' counts as a change.
    ''' </summary>
    Private Sub m_oFileWatcher_Renamed(ByVal sender As Object, _
                                       ByVal e As System.IO.RenamedEventArgs) Handles m_oFileWatcher.Renamed
        If Not m_oTextFile Is Nothing AndAlso e.FullPath = m_oTextFile.FullPath Then '파일이 변경됨.
            m_bIsFileChanged = True
        End If
    End Sub

    ''' <summary>
    ''' Builds the text-file wrapper and, on Windows NT platforms only, a watcher on the file's
    ''' folder; the file itself is not read here.
    ''' </summary>
    Public Sub New(ByVal szFilePath As String)
        m_bIsFileChanged = True '일단 TRUE로 설정함.
        Me.m_oTextFile = New clsTextFile(szFilePath)
        Dim iIndex As Integer

        ' The last backslash splits folder from file name: "C:\cfg\app.ini" gives 7, so Path
        ' becomes "C:\cfg" and Filter "app.ini"; a path ending in "\" watches every file in that
        ' folder.
        iIndex = InStrRev(szFilePath, "\")
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then
            '윈도우에서만 지원가능함.
            Me.m_oFileWatcher = New System.IO.FileSystemWatcher
            With Me.m_oFileWatcher
                If iIndex > 0 Then
                    .Path = Microsoft.VisualBasic.Left(szFilePath, iIndex - 1)
                    If iIndex < szFilePath.Length Then
                        .Filter = Mid(szFilePath, iIndex + 1)
                    Else
                        .Filter = "*.*"
                    End If
                    .EnableRaisingEvents = True
                Else
                    ' A path without any backslash has no folder to watch, so events stay off; the
                    ' flag then never rises again after the first lookup, but FindSection's
                    ' second, wrap-around scan still reaches every header.
                    .EnableRaisingEvents = False
                End If
            End With
        Else
            ' Off Windows NT there is no watcher at all, with the same effect on the change flag.
            Me.m_oFileWatcher = Nothing
        End If
    End Sub

    Public ReadOnly Property FullPath() As String
        Get
            Return Me.m_oTextFile.FullPath
        End Get
    End Property

    ''' <summary>
    ''' Treats a line as a header when "[" is its first non-blank character and a "]" follows with
    ''' at least one character between them. The trimmed text between the brackets comes back
    ''' through szSectionName, and anything after "]" is ignored. The result is False by default,
    ''' and szSectionName is then left unchanged.
    ''' </summary>
    Private Function IsSectionName(ByRef szLine As String, _
                                   ByRef szSectionName As String) As Boolean
        Dim iIndex0 As Integer
        Dim iIndex1 As Integer

        iIndex0 = InStr(szLine, "[")
        ' Text before the bracket disqualifies the line, so "a = [x]" is not a header, while "
        ' [Main]" is.
        If iIndex0 > 1 Then
            If LTrim(Left(szLine, iIndex0 - 1)).Length > 0 Then
                iIndex0 = 0
            End If
        End If
        If iIndex0 > 0 Then
            iIndex0 += 1
            iIndex1 = InStr(iIndex0, szLine, "]")
            ' The start index has already moved past "[", so "[]" is rejected because its "]" sits
            ' at that start, while "[ ]" is accepted with an empty name.
            If iIndex1 > iIndex0 Then
                szSectionName = Trim(Mid(szLine, iIndex0, iIndex1 - iIndex0))
                IsSectionName = True
            Else
            End If
        Else
        End If
    End Function

    ' 해당 섹션을 찾으면 True를 리턴하며 파일 위치는 섹션 다음 줄이 됩니다.
    Private Function FindSection(ByVal szSectionName As String) As Boolean
        Dim szTextLine As String = Nothing
        Dim szFoundSectionName As String = Nothing

        ' Scans from the position of the last found header to the end, then, if needed, wraps
        ' and rescans the lines before that position. Name matching ignores case.
        FindSection = False
        ' Does nothing on a closed file, so callers open it first; when no header matches, the
        ' saved name and position keep their old values.
        If Me.m_oTextFile.IsOpenFile = True Then
            If Me.m_bIsFileChanged = True Then
                '파일이 변경되었으면 위치를 초기화함.
                Me.m_lSectionPos = 0
                Me.m_bIsFileChanged = False
            End If

            ' Starting at the saved header means a second lookup of the same section matches on
            ' the very first line read, without scanning the lines above it.
            Me.m_oTextFile.Position = Me.m_lSectionPos
            Do While Me.m_oTextFile.ReadLine(szTextLine) = True
                If Me.IsSectionName(szTextLine, szFoundSectionName) = True Then
                    If StrComp(szFoundSectionName, szSectionName, vbTextCompare) = 0 Then
                        Me.m_lSectionPos = Me.m_oTextFile.ReadLinePos
                        Me.m_szSectionName = szSectionName
                        FindSection = True
                        Exit Do
                    Else
                    End If
                Else
                End If
            Loop
            If FindSection = False AndAlso Me.m_lSectionPos <> 0 Then
                Me.m_oTextFile.Position = 0
                Do While Me.m_oTextFile.ReadLine(szTextLine) = True
                    ' Only lines whose ReadLinePos is below the saved one are checked; from there
                    ' on the first loop already covered the file. Example: headers A at 0 and B at
                    ' 50, with B found last. Looking for A, the first loop scans from 50 to the
                    ' end, and this loop finds A at 0 and saves 0.
                    If Me.m_oTextFile.ReadLinePos < Me.m_lSectionPos Then
                        If Me.IsSectionName(szTextLine, szFoundSectionName) = True Then
                            If StrComp(szFoundSectionName, szSectionName, CompareMethod.Text) = 0 Then
                                Me.m_lSectionPos = Me.m_oTextFile.ReadLinePos
                                Me.m_szSectionName = szSectionName
                                FindSection = True
                                Exit Do
                            Else
                            End If
                        Else
                        End If
                    Else
                        Exit Do
                    End If
                Loop
            Else
            End If
        Else
        End If
    End Function


    '//////////////////////////////////////////////////////
    ' 설명 : szSectionName 섹션의 szKeyName 키를 읽어드립니다.
    '//////////////////////////////////////////////////////
    ' 입력 : szSectionName
    '        szKeyName
    ' 출력 : szValue
    '//////////////////////////////////////////////////////
    ' 리턴 : True/False
    '//////////////////////////////////////////////////////
    Public Function GetKeyValue(ByVal szKeyName As String, _
                                ByRef szValue As String, _
                                Optional ByVal szDefault As String = Nothing, _
                                Optional ByVal szSectionName As String = Nothing) As Boolean
        Dim iIndex0 As Integer
        Dim iIndex1 As Integer
        Dim iIndex2 As Integer
        Dim sbuf As New StringBuilder
        Dim szTextLine As String = Nothing
        Dim szKeyNameRead As String
        Dim sztempValue As String
        Dim sztempSectionName As String = Nothing

        ' Stays False, and szValue receives szDefault, when the file can't be opened, the section
        ' is missing or no key line matches.
        GetKeyValue = False
        If Me.m_oTextFile.OpenFile = True Then
            ' Trim returns an empty string for Nothing, so a missing or blank section name falls
            ' back to the last section FindSection found.
            szSectionName = Trim(szSectionName)

            '파라미터 체크
            ' szSectionName 이 없으면 마지막으로 찾은 섹션을 사용함.
            If (szSectionName Is Nothing) OrElse (szSectionName.Length = 0) Then szSectionName = m_szSectionName

            If Me.FindSection(szSectionName) = True Then
                ' Reading goes on from just after the header and stops at the next header or the
                ' end of the file, so only this section's body is searched.
                Do While Me.m_oTextFile.ReadLine(szTextLine) = True
                    ' 한줄 읽어서 현재 라인이 Section 라면 리턴
                    ' 섹션이 아닌경우에 체크
                    If Me.IsSectionName(szTextLine, sztempSectionName) = True Then
                        Exit Do
                    End If

                    iIndex0 = InStr(szTextLine, "=")
                    If iIndex0 > 0 Then
                        ' A ";" or "'" before the first "=" makes the line a comment, so "; a = b"
                        ' is skipped. One that comes after "=" stays part of the value, so "a = b
                        ' ; c" reads as "b ; c".
                        iIndex1 = InStr(szTextLine, ";")
                        If iIndex1 > 0 AndAlso iIndex1 < iIndex0 Then
                            iIndex0 = 0
                        Else
                            iIndex1 = InStr(szTextLine, "'")
                            If iIndex1 > 0 AndAlso iIndex1 < iIndex0 Then
                                iIndex0 = 0
                            End If
                        End If
                    End If

                    If iIndex0 > 0 Then
                        szKeyNameRead = Trim(Left(szTextLine, iIndex0 - 1))
                        'StrComp(대각스트링1, 대각스트링2, 비교옵션)
                        '비교옵션 0 : vbBinaryCompare  대소문자 구분
                        '비교옵션 1 : vbTextCompare    대소문자 구분 없음
                        If (StrComp(szKeyNameRead, szKeyName, vbTextCompare) = 0) Then
                            sztempValue = Trim(Mid(szTextLine, iIndex0 + 1))
                            'KEY의 VALUE가 " " 에 묶여있는 경우 처리
                            iIndex1 = InStr(1, sztempValue, """")
                            ' A value starting with a quote is cut at its first lone closing
                            ' quote, and any text after it is dropped. Example: "a""b" in quotes
                            ' has a quote at 3 followed by another, so the search moves to 6. The
                            ' value becomes a""b and then a"b. Without a closing quote the text is
                            ' kept as read, quotes included.
                            If iIndex1 = 1 Then
                                Do
                                    iIndex2 = InStr(iIndex1 + 1, sztempValue, """")
                                    If iIndex2 > iIndex1 Then
                                        ' A doubled quote stands for one quote inside the value;
                                        ' the first single quote closes it.
                                        If Mid(sztempValue, iIndex2 + 1, 1) = """" Then
                                            iIndex1 = iIndex2 + 1
                                        Else
                                            sztempValue = Mid(sztempValue, 2, iIndex2 - 2)
                                            sztempValue = sztempValue.Replace("""""", """")
                                            Exit Do
                                        End If
                                    Else
                                        Exit Do
                                    End If
                                Loop
                            End If
                            ' Every matching line is appended, so repeated key lines, such as
                            ' SetKeyValue writes with word wrap, come back joined in file order.
                            sbuf.Append(sztempValue)
                            GetKeyValue = True
                        Else
                        End If
                    Else
                    End If
                Loop
                If GetKeyValue = True Then '데이터가 있는 경우
                    ' Undoes SetKeyValue's escaping, parking "\\" as a null char first so it can't
                    ' be read as part of "\n" or "\t". File text a\\nb gives a\nb literally, while
                    ' a\nb gives "a", CR/LF, "b". Unescaping only after the join lets an escape
                    ' split across wrapped lines still decode.
                    sbuf.Replace("\\", vbNullChar)
                    sbuf.Replace("\n", vbCrLf)
                    sbuf.Replace("\t", vbTab)
                    sbuf.Replace(vbNullChar, "\")

                    szValue = sbuf.ToString
                End If
            Else
            End If
            Me.m_oTextFile.CloseFile()
        Else
        End If
        ' szDefault is assigned even when it is Nothing, so whatever szValue held before the call
        ' is not kept.
        If GetKeyValue = False Then '아예 찾지 못한 경우
            szValue = szDefault
        End If
    End Function



    '//////////////////////////////////////////////////////
    ' 설명 : szSectionName 섹션의 szKeyName 키로 szValue값을 설정합니다.
    '//////////////////////////////////////////////////////
    ' 입력 : szSectionName
    '        szKeyName
    '        szValue
    ' 출력 : 
    ' 리턴 : True/False
    '//////////////////////////////////////////////////////
    Public Function SetKeyValue(ByVal szKeyName As String, _
                                ByRef szValue As String, _
                                Optional ByVal szSectionName As String = Nothing, _
                                Optional ByVal iWordWrap As Integer = 0) As Boolean
        Dim szTextLine As String = Nothing
        Dim szKeyNameRead As String
        Dim szFoundSectionName As String = Nothing
        Dim otempTextFile As clsTextFile = Nothing
        Dim szSetValue As String
        Dim szTempValue As String
        Dim i As Integer

        Dim bTempResult As Boolean
        Dim bBlankLine As Boolean
        Dim bNewLineInserted As Boolean
        Dim bFoundTheKey As Boolean
        Dim bSectionFound As Boolean
        Dim bFirstLine As Boolean
        Dim bStillFindSection As Boolean
        Dim bIsKeyFound As Boolean
        Dim bIsSectionFoundProc As Boolean

        'StringBuilder를 이용해 \문자를 \\로 변환, Enter는 \n로, Tab은 \t로 변환
        Dim sbuf As New StringBuilder
        bTempResult = False
        ' Escapes the value so it fits on one line, parking "\" as a null char so the "\\" it
        ' becomes can't be confused with the "\n" and "\t" added next. A backslash followed by t
        ' becomes \\t, while a real tab becomes \t. Only CR/LF pairs are escaped; a lone LF or CR
        ' stays in the text.
        sbuf.Append(szValue)
        sbuf.Replace("\", vbNullChar)
        sbuf.Replace(vbCrLf, "\n")
        sbuf.Replace(vbTab, "\t")
        sbuf.Replace(vbNullChar, "\\")
        szSetValue = sbuf.ToString

        ' A missing file is first created empty as ANSI, so setting a key can start a new file.
        If Me.m_oTextFile.IsFileExist = True Then
            If Me.m_oTextFile.OpenFile = True Then
                otempTextFile = Me.m_oTextFile.CreateTempFile
            Else
            End If
        Else
            If Me.m_oTextFile.CreateFile(clsTextFile.iTXTFileTypeConstants.TXT_FILETYPE_ANSI) = True Then
                '파일을 새로 만듬.
                otempTextFile = Me.m_oTextFile.CreateTempFile
            End If
        End If


        ' Without a temp file, because opening or creating failed, nothing is written and the
        ' result is False.
        If Not otempTextFile Is Nothing Then
            '파라미터 체크
            ' szSectionName 이 없으면 마지막으로 찾은 섹션을 사용함.
            szSectionName = Trim(szSectionName)
            If szSectionName Is Nothing OrElse szSectionName.Length = 0 Then szSectionName = Me.m_szSectionName

            bFoundTheKey = False
            bSectionFound = False
            bFirstLine = True
            bNewLineInserted = False
            bStillFindSection = True
            ' Each pass reads one line and decides two things. bIsSectionFoundProc says whether
            ' the new key line is written now, and bIsKeyFound, True meaning copy, says whether
            ' the read line is copied. The end of the file runs one last pass with no line.
            Do While bStillFindSection = True

                bIsKeyFound = True
                bIsSectionFoundProc = False

                bStillFindSection = Me.m_oTextFile.ReadLine(szTextLine)
                If bStillFindSection = True Then
                    ' Lines are trimmed before being copied, so the rewritten file loses any
                    ' indentation.
                    szTextLine = Trim(szTextLine)
                    If Me.IsSectionName(szTextLine, szFoundSectionName) = True Then
                        If StrComp(szSectionName, szFoundSectionName, vbTextCompare) = 0 Then
                            ' bFoundTheKey records that the target section's header exists in the
                            ' file, so no new header is appended at the end.
                            bSectionFound = True
                            bFoundTheKey = True
                        Else
                            ' Reaching another header while still inside the target section, with
                            ' the key not yet written, means the key is missing there. It is
                            ' written now, before this header and its blank separator are copied,
                            ' so it lands right after the section's last line.
                            If bSectionFound = True AndAlso bNewLineInserted = False Then
                                bIsSectionFoundProc = True
                            End If
                            bSectionFound = False
                        End If

                        ' Any header after the first written line asks for one blank line before
                        ' it, so sections come out separated by exactly one blank line.
                        If bFirstLine = False Then
                            bBlankLine = True
                        End If
                    Else
                    End If
                    If bSectionFound = True Then
                        i = InStr(1, szTextLine, "=")
                        If i > 0 Then
                            szKeyNameRead = Trim(Left(szTextLine, i - 1))
                            If StrComp(szKeyNameRead, szKeyName, vbTextCompare) = 0 Then
                                ' The key keeps the spelling already in the file: an existing
                                ' "Port" stays "Port" when the caller passes "PORT".
                                If szKeyName <> szKeyNameRead Then
                                    szKeyName = szKeyNameRead
                                End If
                                'Add Key Data
                                If bNewLineInserted = False Then
                                    ' The first matching line is replaced in place by the new
                                    ' value. Neither it nor any later matching line in the section
                                    ' is copied, which also removes old word-wrapped pieces.
                                    bIsSectionFoundProc = True
                                End If
                                bIsKeyFound = False
                            Else
                            End If
                        Else
                        End If
                    Else
                    End If
                Else
                    ' At the end of the file, a key not yet written goes here: after the target
                    ' section if it came last, or under a new header appended at the end when the
                    ' section never appeared.
                    If bNewLineInserted = False Then
                        bIsSectionFoundProc = True
                    End If
                    bIsKeyFound = False
                End If


                If bIsSectionFoundProc = True Then
                    If bFoundTheKey = False Then
                        ' bFirstLine still True means nothing has been written yet, so an empty
                        ' file gets no blank line before the new header.
                        If bFirstLine = False Then
                            bTempResult = otempTextFile.WriteLine(Nothing)
                        End If
                        bTempResult = otempTextFile.WriteLine("[" & szSectionName & "]")
                    Else
                    End If

                    If bTempResult = True Then
                        '지정된 값으로 설정할 값을 만듬
                        If iWordWrap = 0 Then
                            ' A value with leading or trailing spaces would lose them to the
                            ' readers' Trim. It is therefore quoted with inner quotes doubled, so
                            ' " a" is written as key = " a".
                            If Trim(szSetValue).Length <> szSetValue.Length Then
                                bTempResult = otempTextFile.WriteLine(szKeyName & " = " & """" & szSetValue.Replace("""", """""") & """")
                            Else
                                bTempResult = otempTextFile.WriteLine(szKeyName & " = " & szSetValue)
                            End If
                        Else
                            ' Word wrap splits the escaped value into pieces of iWordWrap
                            ' characters, each on its own line under the same key. "abcdef" with 4
                            ' gives key = abcd and key = ef, which the readers join back. Each
                            ' piece is quoted on its own when it has edge spaces.
                            For i = 1 To szSetValue.Length Step iWordWrap
                                szTempValue = Mid(szSetValue, i, iWordWrap)
                                If Trim(szTempValue).Length <> szTempValue.Length Then
                                    bTempResult = otempTextFile.WriteLine(szKeyName & " = " & """" & szTempValue.Replace("""", """""") & """")
                                Else
                                    bTempResult = otempTextFile.WriteLine(szKeyName & " = " & szTempValue)
                                End If
                                If bTempResult = False Then
                                    Exit For
                                End If
                            Next i
                        End If

                        ' Once the key line is written it is not written again during this call.
                        If bTempResult = True Then
                            bNewLineInserted = True
                        End If
                    End If
                End If
                ' Copy step with blank-line normalisation: blank lines at the top are dropped. A
                ' run of blank lines shrinks to one pending blank, written only before the next
                ' non-blank line, and trailing blank lines are never written.
                If bIsKeyFound = True Then
                    If szTextLine.Length = 0 Then
                        If bBlankLine = False AndAlso bFirstLine = False Then
                            bBlankLine = True
                        End If
                    Else
                        bFirstLine = False
                        If bBlankLine = True Then
                            bTempResult = otempTextFile.WriteLine(Nothing)
                            bBlankLine = False
                            If bTempResult = False Then
                                Exit Do
                            End If
                        Else
                        End If

                        bTempResult = otempTextFile.WriteLine(szTextLine)
                        If bTempResult = False Then
                            Exit Do
                        Else
                        End If
                    End If
                Else
                End If

            Loop

            ' Both files are closed before the rename so neither stream still holds its file.
            otempTextFile.CloseFile()
            Me.m_oTextFile.CloseFile()
            ' The last write's result decides: success renames the temp file over the original,
            ' failure deletes the temp file, ignoring delete errors.
            If bTempResult = True Then
                bTempResult = otempTextFile.Rename(Me.m_oTextFile.FullPath, True)
            Else
                Try
                    File.Delete(otempTextFile.FullPath)
                Catch ex As Exception
                End Try
            End If
        Else
            Me.m_oTextFile.CloseFile()
        End If
        SetKeyValue = bTempResult
    End Function

    ''' <summary>
    ''' Rewrites the file through a temp file, copying every line except key lines in the target
    ''' section whose key matches case-insensitively. Trimming and blank-line rules are the same as
    ''' in SetKeyValue. Unlike SetKeyValue it never creates a missing file, so OpenFile must
    ''' succeed.
    ''' </summary>
    Public Function DeleteKey(ByVal szKeyName As String, _
                              Optional ByVal szSectionName As String = Nothing) As Boolean
        Dim szTextLine As String = Nothing
        Dim szKeyNameRead As String
        Dim szFoundSectionName As String = Nothing
        Dim otempTextFile As clsTextFile = Nothing
        Dim i As Integer

        Dim bTempResult As Boolean
        Dim bBlankLine As Boolean
        Dim bSectionFound As Boolean
        Dim bFirstLine As Boolean
        Dim bStillFindSection As Boolean
        Dim bIsKeyFound As Boolean

        bTempResult = False

        If Me.m_oTextFile.OpenFile Then
            otempTextFile = Me.m_oTextFile.CreateTempFile
        End If

        If Not otempTextFile Is Nothing Then
            '파라미터 체크
            ' szSectionName 이 없으면 마지막으로 찾은 섹션을 사용함.
            szSectionName = Trim(szSectionName)
            If szSectionName Is Nothing OrElse szSectionName.Length = 0 Then szSectionName = Me.m_szSectionName

            bSectionFound = False
            bFirstLine = True
            bStillFindSection = True
            Do While bStillFindSection = True

                bIsKeyFound = True

                bStillFindSection = Me.m_oTextFile.ReadLine(szTextLine)
                If bStillFindSection = True Then
                    szTextLine = Trim(szTextLine)
                    If Me.IsSectionName(szTextLine, szFoundSectionName) = True Then
                        If StrComp(szSectionName, szFoundSectionName, vbTextCompare) = 0 Then
                            bSectionFound = True
                        Else
                            bSectionFound = False
                        End If

                        If bFirstLine = False Then
                            bBlankLine = True
                        End If
                    Else
                    End If
                    If bSectionFound = True Then
                        i = InStr(1, szTextLine, "=")
                        If i > 0 Then
                            szKeyNameRead = Trim(Left(szTextLine, i - 1))
                            ' Every matching line is dropped, not just the first, so all
                            ' word-wrapped pieces of a value go together; if the section name
                            ' occurs twice the key goes from both, while the same key in another
                            ' section is kept.
                            If StrComp(szKeyNameRead, szKeyName, vbTextCompare) = 0 Then
                                bIsKeyFound = False
                            Else
                            End If
                        Else
                        End If
                    Else
                    End If
                Else
                    bIsKeyFound = False
                End If

                If bIsKeyFound = True Then
                    If szTextLine.Length = 0 Then
                        If bBlankLine = False AndAlso bFirstLine = False Then
                            bBlankLine = True
                        End If
                    Else
                        bFirstLine = False
                        If bBlankLine = True Then
                            bTempResult = otempTextFile.WriteLine(Nothing)
                            bBlankLine = False
                            If bTempResult = False Then
                                Exit Do
                            End If
                        Else
                        End If

                        bTempResult = otempTextFile.WriteLine(szTextLine)
                        If bTempResult = False Then
                            Exit Do
                        Else
                        End If
                    End If
                Else
                End If

            Loop

            otempTextFile.CloseFile()
            Me.m_oTextFile.CloseFile()
            ' Same commit rule as SetKeyValue: the rename happens only when the last write
            ' succeeded.
            If bTempResult = True Then
                bTempResult = otempTextFile.Rename(Me.m_oTextFile.FullPath, True)
            Else
                Try
                    File.Delete(otempTextFile.FullPath)
                Catch ex As Exception
                End Try
            End If
        Else
            Me.m_oTextFile.CloseFile()
        End If
        DeleteKey = bTempResult
    End Function

    ''' <summary>
    ''' Drops the target header and every line up to the next header of another name, copying the
    ''' rest with the same trimming and blank-line rules as the other editors. A section name that
    ''' appears twice is removed both times. An empty name falls back to the last section
    ''' FindSection found.
    ''' </summary>
    Public Function DeleteSection(ByVal szSectionName As String) As Boolean
        Dim szTextLine As String = Nothing
        Dim szFoundSectionName As String = Nothing
        Dim otempTextFile As clsTextFile = Nothing

        Dim bTempResult As Boolean
        Dim bBlankLine As Boolean
        Dim bSectionFound As Boolean
        Dim bFirstLine As Boolean
        Dim bStillFindSection As Boolean
        Dim bIsotherLine As Boolean

        bTempResult = False

        If Me.m_oTextFile.OpenFile Then
            otempTextFile = Me.m_oTextFile.CreateTempFile
        End If

        If Not otempTextFile Is Nothing Then
            szSectionName = Trim(szSectionName)
            If szSectionName Is Nothing OrElse szSectionName.Length = 0 Then szSectionName = Me.m_szSectionName

            bSectionFound = False
            bFirstLine = True
            bStillFindSection = True
            Do While bStillFindSection = True

                bIsotherLine = True

                bStillFindSection = Me.m_oTextFile.ReadLine(szTextLine)
                If bStillFindSection = True Then
                    szTextLine = Trim(szTextLine)
                    If Me.IsSectionName(szTextLine, szFoundSectionName) = True Then
                        If StrComp(szSectionName, szFoundSectionName, vbTextCompare) = 0 Then
                            bSectionFound = True
                        Else
                            bSectionFound = False
                        End If

                        If bFirstLine = False Then
                            bBlankLine = True
                        End If
                    Else
                    End If
                    If bSectionFound = True Then
                        ' The header line itself sets bSectionFound, so the header is skipped
                        ' along with its body.
                        bIsotherLine = False
                    Else
                    End If
                Else
                    bIsotherLine = False
                End If

                If bIsotherLine = True Then
                    If szTextLine.Length = 0 Then
                        If bBlankLine = False AndAlso bFirstLine = False Then
                            bBlankLine = True
                        End If
                    Else
                        bFirstLine = False
                        If bBlankLine = True Then
                            bTempResult = otempTextFile.WriteLine(Nothing)
                            bBlankLine = False
                            If bTempResult = False Then
                                Exit Do
                            End If
                        Else
                        End If

                        bTempResult = otempTextFile.WriteLine(szTextLine)
                        If bTempResult = False Then
                            Exit Do
                        Else
                        End If
                    End If

                Else

                End If

            Loop

            otempTextFile.CloseFile()
            Me.m_oTextFile.CloseFile()
            If bTempResult = True Then
                bTempResult = otempTextFile.Rename(Me.m_oTextFile.FullPath, True)
            Else
                Try
                    File.Delete(otempTextFile.FullPath)
                Catch ex As Exception
                End Try
            End If
        Else
            Me.m_oTextFile.CloseFile()
        End If
        DeleteSection = bTempResult
    End Function


    ''' <summary>
    ''' Lists every header name in file order, duplicates included, creating oSectionNames when
    ''' Nothing and clearing it otherwise. Returns True only if at least one header was found, and
    ''' leaves FindSection's saved name and position alone.
    ''' </summary>
    Public Function EnumSectionNames(ByRef oSectionNames As Collections.Specialized.StringCollection) As Boolean
        Dim szTextLine As String = Nothing
        Dim szFoundSectionName As String = Nothing

        EnumSectionNames = False
        If oSectionNames Is Nothing Then
            oSectionNames = New StringCollection
        Else
            oSectionNames.Clear()
        End If
        If Me.m_oTextFile.OpenFile = True Then
            Do While Me.m_oTextFile.ReadLine(szTextLine) = True
                If Me.IsSectionName(szTextLine, szFoundSectionName) = True Then
                    oSectionNames.Add(szFoundSectionName)
                Else
                End If
            Loop
            If oSectionNames.Count > 0 Then
                EnumSectionNames = True
            End If
            Me.m_oTextFile.CloseFile()
        Else
        End If
    End Function

    ''' <summary>
    ''' Fills oKeyNames and oKeyValues as parallel lists, so index i of both belongs to the same
    ''' key. Comment and quote parsing follows GetKeyValue, and keys repeated in the section are
    ''' joined into one entry.
    ''' </summary>
    Public Function EnumSectionKeys(ByRef szSectionName As String, _
                                    ByRef oKeyNames As Collections.Specialized.StringCollection, _
                                    ByRef oKeyValues As Collections.Specialized.StringCollection, _
                                    Optional ByVal szKeyPrefix As String = Nothing) As Boolean
        Dim bIsKeyPrefixCheck As Boolean = False
        Dim bValid As Boolean
        Dim SearchIndex As Integer
        Dim iIndexPrv, iIndex As Integer
        Dim sbuf As New StringBuilder
        Dim KeyBuf As New StringDictionary
        Dim iTempIndex As Integer
        Dim szTextLine As String = Nothing
        Dim szKeyname As String
        Dim sztempValue As String
        Dim sztempSectionName As String = Nothing

        If oKeyNames Is Nothing Then
            oKeyNames = New StringCollection
        Else
            oKeyNames.Clear()
        End If
        If oKeyValues Is Nothing Then
            oKeyValues = New StringCollection
        Else
            oKeyValues.Clear()
        End If
        ' Trim turns a Nothing prefix into an empty string, so passing no prefix takes every key.
        szKeyPrefix = Trim(szKeyPrefix)
        If szKeyPrefix.Length > 0 Then bIsKeyPrefixCheck = True
        ' The section is looked up through FindSection, which also updates the saved section that
        ' the other methods use as their default.
        If Me.m_oTextFile.OpenFile = True AndAlso Me.FindSection(szSectionName) = True Then
            Do While Me.m_oTextFile.ReadLine(szTextLine) = True
                ' 한줄 읽어서 현재 라인이 Section 라면 리턴
                ' 섹션이 아닌경우에 체크
                If Me.IsSectionName(szTextLine, sztempSectionName) = True Then
                    Exit Do
                End If
                iIndex = InStr(szTextLine, "=")
                If iIndex > 0 Then
                    iIndexPrv = InStr(szTextLine, ";")
                    If iIndexPrv > 0 AndAlso iIndexPrv < iIndex Then
                        iIndex = 0
                    Else
                        iIndexPrv = InStr(szTextLine, "'")
                        If iIndexPrv > 0 AndAlso iIndexPrv < iIndex Then
                            iIndex = 0
                        End If
                    End If
                End If

                If iIndex > 0 Then
                    szKeyname = Trim(Left(szTextLine, iIndex - 1))
                    sztempValue = Trim(Mid(szTextLine, iIndex + 1))
                    'KEY의 VALUE가 " " 에 묶여있는 경우 처리
                    iIndexPrv = InStr(1, sztempValue, """")
                    If iIndexPrv = 1 Then
                        Do
                            iTempIndex = InStr(iIndexPrv + 1, sztempValue, """")
                            If iTempIndex > iIndexPrv Then
                                ' As in GetKeyValue, a doubled quote is one quote of the value.
                                If Mid(sztempValue, iTempIndex + 1, 1) = """" Then
                                    iIndexPrv = iTempIndex + 1
                                Else
                                    sztempValue = Mid(sztempValue, 2, iTempIndex - 2)
                                    sztempValue = sztempValue.Replace("""""", """")
                                    Exit Do
                                End If
                            Else
                                Exit Do
                            End If
                        Loop
                    End If

                    bValid = True
                    If bIsKeyPrefixCheck = True Then
                        ' The prefix must sit at the very start of the key, ignoring case: with
                        ' prefix "port", "Port1" is kept and "MyPort" is not.
                        SearchIndex = InStr(szKeyname, szKeyPrefix, vbTextCompare)
                        If SearchIndex <> 1 Then
                            bValid = False
                        End If
                    End If
                    If bValid = True Then
                        Try
                            ' StringDictionary handles keys without regard to case, so "Port" and
                            ' "PORT" lines join into one entry listed under the spelling seen
                            ' first, matching GetKeyValue's lookup.
                            If KeyBuf.ContainsKey(szKeyname) = True Then
                                KeyBuf.Item(szKeyname) &= sztempValue
                            Else
                                KeyBuf.Add(szKeyname, sztempValue)
                                oKeyNames.Add(szKeyname)
                            End If
                            EnumSectionKeys = True
                        Catch ex As Exception

                            ' An exception ends the scan with False; oKeyValues then stays empty
                            ' even if some names were already added.
                            EnumSectionKeys = False
                            Exit Do
                        End Try
                    End If
                Else
                End If
            Loop

            ' Values are unescaped only after all their lines are joined, as in GetKeyValue. When
            ' no key qualifies the result stays False and both lists stay empty.
            If EnumSectionKeys = True Then
                For i As Integer = 0 To oKeyNames.Count - 1
                    If sbuf.Length > 0 Then
                        sbuf.Remove(0, sbuf.Length)
                    End If
                    sbuf.Append(KeyBuf.Item(oKeyNames.Item(i)))
                    sbuf.Replace("\\", vbNullChar)
                    sbuf.Replace("\n", vbCrLf)
                    sbuf.Replace("\t", vbTab)
                    sbuf.Replace(vbNullChar, "\")
                    oKeyValues.Add(sbuf.ToString)
                Next
            End If
            Me.m_oTextFile.CloseFile()
        Else
            Me.m_oTextFile.CloseFile()
        End If
    End Function


    ''' <summary>
    ''' Sets the shared version filter used by every later FindINIFile call, trimming both names; a
    ''' version of 0, or an empty name, turns the filter off.
    ''' </summary>
    Public Shared Sub SetFindVersion(ByRef dblVersion As Double, ByRef szVersionKey As String, ByRef szVersionSection As String)
        m_szVersionSection = Trim(szVersionSection)
        m_szVersionKey = Trim(szVersionKey)
        m_dblFindVersion = dblVersion
    End Sub

    ''' <summary>
    ''' Changes only the minimum version, keeping the section and key names as they are.
    ''' </summary>
    Public Shared Sub SetFindVersion(ByRef dblVersion As Double)
        m_dblFindVersion = dblVersion
    End Sub
    ''' <summary>
    ''' Returns a new clsINIFile for the first matching file in szDirPath, in extension order and
    ''' then Dir's order. A match holds szFindKey in szSection with a value matching szFindValue,
    ''' and passes the shared version filter. Returns Nothing when any trimmed argument is empty or
    ''' no file matches.
    ''' </summary>
    Public Shared Function FindINIFile(ByVal szDirPath As String, _
                                       ByVal szFindKey As String, _
                                       ByVal szFindValue As String, _
                                       ByVal szSection As String, _
                                       Optional ByVal szSubName As String = "ini,inf", _
                                       Optional ByVal szDelimiter As String = ",") As clsINIFile
        Dim AllFileList As New System.Collections.Specialized.StringCollection
        Dim ocontentINI As clsINIFile
        Dim oFoundINI As clsINIFile = Nothing
        Dim szFindFile As String = Nothing
        Dim szData As String = Nothing
        Dim aryExtList As String()
        Dim i As Integer
        Dim iIndex As Integer
        Dim iIndexPrv As Integer
        Dim bfound As Boolean
        Dim iIndexNext As Integer

        szDirPath = Trim(szDirPath)
        szFindKey = Trim(szFindKey)
        szFindValue = Trim(szFindValue) : szSection = Trim(szSection) : szSubName = Trim(szSubName)
        If szDirPath.Length > 0 AndAlso szFindKey.Length > 0 AndAlso _
                    szFindValue.Length > 0 AndAlso szSection.Length > 0 AndAlso _
                    szSubName.Length > 0 Then
            ' 1. file 수집
            If Right(szDirPath, 1) <> "\" Then szDirPath &= "\"
            ' Extensions are split on commas whatever szDelimiter is, since szDelimiter only
            ' applies to the value list; "ini, inf" works because each part is trimmed.
            aryExtList = Split(szSubName, ",")
            Try
                For i = 0 To aryExtList.Length - 1
                    szFindFile = Dir(szDirPath & "*." & Trim(aryExtList(i)), FileAttribute.Normal)
                    ' Dir with a pattern starts a new listing, and Dir() with no arguments
                    ' continues it. An error part way through is swallowed, and the files
                    ' collected until then are still checked.
                    Do While Not szFindFile Is Nothing AndAlso szFindFile.Length > 0
                        ' 2. file check
                        '  keyword, section
                        AllFileList.Add(szDirPath & szFindFile)

                        '다음파일 찾기.
                        szFindFile = Dir()
                    Loop
                Next
            Catch ex As Exception

            End Try

            szFindFile = Nothing
            For i = 0 To AllFileList.Count - 1
                szFindFile = AllFileList.Item(i)
                ' Each candidate is read through GetKeyValue, so a key written over several lines
                ' is joined before matching.
                ocontentINI = New clsINIFile(szFindFile)
                If ocontentINI.GetKeyValue(szFindKey, szData, , szSection) = True Then
                    ' The whole value may match ignoring case. Otherwise the value is treated as a
                    ' list split by szDelimiter, and one of its trimmed items must equal
                    ' szFindValue exactly, case included.
                    bfound = StrComp(szFindValue, szData, CompareMethod.Text) = 0
                    If bfound = False Then
                        iIndex = InStr(szData, szFindValue, CompareMethod.Binary)
                        ' Walks the list item by item from the first occurrence of szFindValue.
                        ' iIndexPrv is the start of the current item, just after the previous
                        ' delimiter, and iIndex moves on to the start of the next item. Example:
                        ' value "a, bb,c" with "bb" and ",": the first hit is at 4 and the
                        ' previous comma at 2 gives start 3. The next comma is at 6, so the item "
                        ' bb" trims to "bb" and matches.
                        While iIndex > 0
                            If iIndex = 1 Then
                                iIndexPrv = 1
                            Else
                                iIndexPrv = InStrRev(szData, szDelimiter, iIndex - 1, vbBinaryCompare)
                                If iIndexPrv > 0 Then
                                    iIndexPrv += 1
                                End If
                            End If

                            '구분자 Index확인.
                            iIndexNext = InStr(iIndex + szFindValue.Length, szData, szDelimiter, vbBinaryCompare)
                            ' When no delimiter follows, the item runs to the end of the value and
                            ' iIndex becomes 0, so the loop ends after this item.
                            iIndex = iIndexNext
                            If iIndexNext = 0 Then
                                iIndexNext = szData.Length + 1
                            Else
                                iIndex += 1
                            End If

                            ' An item that does not start at position 1 and has no delimiter
                            ' before it gets iIndexPrv 0 and is skipped.
                            If iIndexPrv > 0 AndAlso _
                                StrComp(Trim(Mid(szData, iIndexPrv, iIndexNext - iIndexPrv)), _
                                        szFindValue, vbBinaryCompare) = 0 Then
                                bfound = True
                                Exit While
                            Else
                            End If
                        End While
                    End If

                    If bfound = True Then
                        ' With the version filter on, a matching file is accepted only when its
                        ' version value converts with CDbl to at least the minimum. A missing or
                        ' non-numeric version skips the file, the conversion error being
                        ' swallowed. CDbl reads the number in the current culture's format.
                        If m_dblFindVersion > 0.0 AndAlso m_szVersionSection.Length > 0 AndAlso m_szVersionKey.Length > 0 Then
                            bfound = False
                            If ocontentINI.GetKeyValue(m_szVersionKey, szData, , m_szVersionSection) = True Then
                                Try
                                    If CDbl(szData) >= m_dblFindVersion Then
                                        bfound = True
                                        Exit For
                                    Else
                                    End If
                                Catch ex As Exception

                                End Try

                            End If
                        Else '버전 체크 필요 없음.
                            ' bfound only stays True on the paths that leave the loop here, so
                            ' after the loop it tells whether szFindFile names a match.
                            Exit For
                        End If
                    End If
                Else
                End If

            Next
            If bfound = True Then '찾기 성공.
                ' A fresh instance is returned rather than the one used for checking, so its saved
                ' section name and position start empty.
                oFoundINI = New clsINIFile(szFindFile)
            End If
        End If

        Return oFoundINI

    End Function

End Class
