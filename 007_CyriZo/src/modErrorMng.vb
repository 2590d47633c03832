''' <summary>
''' Records errors and messages in a log file in the application's directory, and can report them to
''' the user. GenerateErrorLog turns the exception's stack into "(CodeLine=… in Method &lt;…&gt;)"
''' entries and logs the message and inner-exception details through WriteLog. WriteLog stamps the
''' current time and passes the line to WriteLogOnFile, which appends it to the program-title .log
''' file. Messages starting with "INFO:" are logged as given and, when asked, shown as information;
''' all others are logged with an "ERROR:" prefix and shown as critical. Each routine runs under On
''' Error Resume Next, so a failing step is skipped and the routine goes on.
''' </summary>
Module modErrorMng

    Public Sub GenerateErrorLog(ByRef ex As Exception, Optional ShowMessage As Boolean = False, Optional ExitApp As Boolean = False)
        Dim st As StackTrace
        Dim i As Integer
        Dim LineNumber As Integer
        Dim ErrString As String
        Dim ProgramTitle As String

        On Error Resume Next

        st = New StackTrace(ex, True)
        LineNumber = 0
        i = 0
        ErrString = vbNullString
        ProgramTitle = My.Application.Info.Title.ToString

        For i = 0 To st.FrameCount - 1
            LineNumber = 0
            LineNumber = st.GetFrame(i).GetFileLineNumber
            If LineNumber <> 0 Then
                ErrString = ErrString & "(CodeLine=" & LineNumber & " in Method <" & st.GetFrame(i).GetMethod.Name & ">)" & vbCrLf
            End If
        Next i

        Select Case Left(ex.Message.ToString, 5)
            Case "INFO:"
                WriteLog(ex.Message.ToString & ErrString)
                WriteLog(ex.InnerException.Message.ToString)
                WriteLog(ex.InnerException.InnerException.Message.ToString)
            Case Else
                WriteLog("ERROR:" & ex.Message.ToString & ErrString)
                If Not IsNothing(ex.InnerException) Then
                    If ex.InnerException.Source = "MailChimp.Net" Then
                        ' For MailChimp.Net errors, only the text from "Detail: " up to just
                        ' before "Errors:" is logged. With pos1 at 10 and pos2 at 30, Mid takes 20
                        ' characters starting at position 10.
                        Dim pos1 As Integer = InStr(ex.InnerException.ToString(), "Detail: ")
                        Dim pos2 As Integer = InStr(ex.InnerException.ToString(), "Errors:")
                        If pos1 > 0 And pos2 > 0 Then WriteLog(Mid(ex.InnerException.ToString(), pos1, pos2 - pos1))
                    Else
                        WriteLog(ex.InnerException.Message.ToString)
                    End If
                End If
                If Not IsNothing(ex.InnerException.InnerException) Then WriteLog(ex.InnerException.InnerException.Message.ToString)
        End Select

        If ShowMessage Then
            Select Case Left(ex.Message.ToString, 5)
                Case "INFO:"
                    MsgBox(ex.Message.ToString, MsgBoxStyle.Information, ProgramTitle)
                Case Else
                    MsgBox(ex.Message.ToString, MsgBoxStyle.Critical, ProgramTitle)
            End Select
        End If

        ' End stops the whole application at once.
        If ExitApp = True Then End

    End Sub

    ''' <summary>Log the message </summary>
    Public Sub WriteLog(ByVal LogString As String)

        Dim FirstString As String
        Dim LastString As String = ""

        On Error Resume Next

        ' Now becomes text in the current culture's date format. It is then padded or cut to 22
        ' characters, so messages line up after "> ".
        FirstString = Now

        FirstString = AddSpaceToString(FirstString, 22, True)

        If LogString.EndsWith(vbNewLine) = True Then
            ' Reversing the text lets Replace with a count of 1 remove only the final newline, so
            ' "abc" & vbNewLine becomes "abc".
            LastString = StrReverse(Replace(StrReverse(LogString), StrReverse(vbNewLine), "", , 1))
        Else
            LastString = LogString
        End If

        FirstString = FirstString & "> " & Trim(LastString) & vbCrLf

        WriteLogOnFile(FirstString)

    End Sub

    Public Sub WriteLogOnFile(ByVal LogString As String)

        Dim DirLogging As String
        Dim ProgramTitle As String

        On Error Resume Next

        DirLogging = My.Application.Info.DirectoryPath.ToString
        ProgramTitle = My.Application.Info.Title.ToString

        My.Computer.FileSystem.WriteAllText(AddBackslash(DirLogging) & ProgramTitle & ".log", LogString, True)

    End Sub

    Public Sub MyMsgBoxEnd(ByVal pMsgText As String, ByVal MsgStyle As Integer)

        Dim pMsgText2 As String

        Dim pMyMsg As String = pMsgText

        pMsgText2 = My.Application.Info.Title.ToString

        On Error Resume Next

        ' Style 1 shows a critical box, style 2 an information box, and any other value shows
        ' none. The application ends in every case.
        Select Case MsgStyle
            Case 1
                MsgBox(pMyMsg, MsgBoxStyle.Critical, pMsgText2)
            Case 2
                MsgBox(pMyMsg, MsgBoxStyle.Information, pMsgText2)
        End Select

        End

    End Sub

    Function AddSpaceToString(ByVal pString As String, ByVal pLenFinalString As Integer, Optional TruncateIfLarge As Boolean = True) As String
        Dim pLen As Integer
        ' "" equals Nothing in VB string comparison, so empty input also returns Nothing. "abc"
        ' with 5 gives "abc  ", and "abcdef" with 5 and truncation gives "abcde".
        If pString = Nothing Then
            AddSpaceToString = Nothing
        Else
            pLen = Len(pString)
            If pLen < pLenFinalString Then
                AddSpaceToString = pString & Space(pLenFinalString - pLen)
            ElseIf TruncateIfLarge Then
                AddSpaceToString = Left(pString, pLenFinalString)
            Else
                AddSpaceToString = pString
            End If
        End If
    End Function

    Function AddBackslash(ByVal pName As String) As String

        ' Empty input gives Nothing, so in WriteLogOnFile the log path reduces to the bare file
        ' name. "C:\App" becomes "C:\App\".
        If Len(pName) = 0 Then
            AddBackslash = Nothing
        ElseIf Right(pName, 1) = "\" Then
            AddBackslash = pName
        Else
            AddBackslash = pName & "\"
        End If

    End Function

End Module
