Module ModErrorLog

    'By using Exception ex As The caller will show job for error and line src, raise 3 error for ex message (up to 3 nested exception)
    Public Sub GenerateErrorLog(ByRef ex As Exception, ByVal WriteOnlyOnFile As Boolean)
        ' On Error Resume Next makes a missing InnerException skip only its own WriteLog line, so
        ' just the levels that exist reach the log.
        On Error Resume Next

        Dim trace As StackTrace = New StackTrace(ex, True)
        Dim i As Integer
        Dim lineNumber As Integer = 0
        Dim msg As String = Nothing

        'CODE LINE = 0 is for internal method              (1 for user method and 3, 5, 7 for internal code and not Exit code...)
        For i = 0 To trace.FrameCount - 1
            ' GetFileLineNumber gives 0 when no symbol file is available, so those frames are left
            ' out of the trace text.
            lineNumber = 0                                  'Init number of codeline
            lineNumber = trace.GetFrame(i).GetFileLineNumber

            If lineNumber <> 0 Then
                msg &= "(CodeLine=" & lineNumber & " in Method <" & trace.GetFrame(i).GetMethod.Name & ">)" & vbCrLf
            End If
        Next

        ' Only the outer message carries the trace; at most two inner levels follow, and deeper
        ' ones are not logged.
        WriteLog("ERROR:" & ex.Message.ToString & msg, WriteOnlyOnFile)
        WriteLog("ERROR:" & ex.InnerException.Message.ToString, WriteOnlyOnFile)
        WriteLog("ERROR:" & ex.InnerException.InnerException.Message.ToString, WriteOnlyOnFile)

    End Sub

    'Error text for a service reply: time, message and the code lines of the trace (no file, no box)
    Public Function GetErrorLog(ByRef ex As Exception) As String
        On Error Resume Next

        Dim trace As StackTrace = New StackTrace(ex, True)
        Dim i As Integer
        Dim lineNumber As Integer = 0
        Dim msg As String = Nothing

        For i = 0 To trace.FrameCount - 1
            lineNumber = 0
            lineNumber = trace.GetFrame(i).GetFileLineNumber

            If lineNumber <> 0 Then
                msg &= "(CodeLine=" & lineNumber & " in Method <" & trace.GetFrame(i).GetMethod.Name & ">) "
            End If
        Next

        GetErrorLog = AddSpaceToString(Now(), 20) & "> SERVICE ERROR:" & ex.Message.ToString & msg & vbCrLf

    End Function

    'Manage error on std app log file (try to find folders for log file) and MsgBox for visual log
    Public Sub WriteLog(ByVal LogString As String, Optional ByVal WriteOnlyOnFile As Boolean = False)
        Dim MsgStyle As Microsoft.VisualBasic.MsgBoxStyle
        Dim Title As String

        Try
            ' The file is written before the message box, so the entry is kept even if the box
            ' fails. The timestamp is padded or cut to 20 characters: a 19-character date gets one
            ' trailing space.
            WriteLogOnFile(AddSpaceToString(Now(), 20) & "> " & LogString & vbCrLf)

            If Not WriteOnlyOnFile Then
                Title = My.Application.Info.Title.ToString
                MsgStyle = Microsoft.VisualBasic.MsgBoxStyle.Critical
                MsgBox(LogString, MsgStyle, Title)
            End If

        Catch ex As Exception
            'Continue on errror
        End Try

    End Sub

    'Manage error on std app log file (try to find folders for log file)
    Public Sub WriteLogOnFile(ByVal LogString As String)

        Dim FileFullPath As String
        Dim errPath As String
        Dim errFile As String

        errPath = My.Application.Info.DirectoryPath.ToString     'Try with current ExeFile Path fot LogFile (es. for Linux Path like /home/myhome/mylogFile.log)
        errFile = My.Application.Info.AssemblyName               'And Assembly Name for file (please remeber that generally the resulting Exe is named as the Solution Label)

        Try
            ' One file per day beside the executable, named AssemblyName_ddMMyyyy.log. Appending
            ' creates it on the first write of the day.
            Dim FileName As String = errFile & "_" & Format(Today, "ddMMyyyy")           'If there is no file for today I suppose that Assembly Name is changed and if we have a log file for today, we add the day to the filename
            FileFullPath = AddBackslash(errPath) & FileName & ".log"                               'If we don't want the day added we can replace last 2 parameters with: "Log_" & errFile)

            My.Computer.FileSystem.WriteAllText(FileFullPath, LogString, True)     'Write on file

        Catch ex As Exception
            'Continue on error
        End Try

    End Sub

    ''' <summary>
    ''' ("abc", 5) gives "abc  "; ("abcdef", 5) gives "abcde", or "abcdef" when TruncateIfLarge is
    ''' False.
    ''' </summary>
    Private Function AddSpaceToString(ByVal pString As String, ByVal pLenFinalString As Integer, Optional ByVal TruncateIfLarge As Boolean = True) As String
        Dim lenCorrente As Integer, nSpazi As Integer
        'RitornoStringaPiùSpazi o stringa vuota

        If pString <> vbNullString Then
            lenCorrente = Len(pString)
            If lenCorrente < pLenFinalString Then
                'Aggiungi gli spazi
                nSpazi = pLenFinalString - lenCorrente
                AddSpaceToString = pString & Space(nSpazi)
            Else
                If TruncateIfLarge Then
                    'Taglio la stringa al numero dei caratteri
                    AddSpaceToString = Left(pString, pLenFinalString)
                Else
                    'Completa senza troncare
                    AddSpaceToString = pString
                End If
            End If
        Else
            ' Nothing and "" both equal vbNullString here, so either returns vbNullString without
            ' padding.
            AddSpaceToString = vbNullString
        End If
    End Function

    Public Function AddBackslash(ByVal pName As String) As String
        'AggiungiBackslash

        If Len(pName) = 0 Then
            ' Empty input gives an empty result rather than "\", so an empty folder leaves a bare
            ' file name.
            AddBackslash = vbNullString
        ElseIf Right(pName, 1) = "\" Then
            AddBackslash = pName
        Else
            AddBackslash = pName & "\"
        End If

    End Function


End Module
