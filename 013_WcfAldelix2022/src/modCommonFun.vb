' Helpers that turn raw values, which may be DBNull, Nothing or blank, into SQL text fragments or
' safe defaults, plus string splitting, space removal, a blocking process launcher and a log
' writer. Most helpers first ask Nullo_Vuoto whether the input is empty and return a fixed
' fallback if so. They catch their own exceptions, store the message in MsgErrore and append a
' line through WriteLog, which calls FS_WriteTextFile on AppFileLog. TrimSpace depends on BWSplit,
' which in turn consumes its working copy of the input through ReadUntil's ByRef parameter.
Imports System.Web
Imports System.Web.Hosting
Imports System.Web.Script.Serialization
Imports System.Web.HttpContext

Module modCommonFun
    ''' <summary>
    ''' Ritorno, MsgErrore and TuttoOK are kept per thread: a request runs on one thread, so MsgErrore holds
    ''' only the latest error of its own caller.
    ''' </summary>
    <ThreadStatic> Public Ritorno As Short
    <ThreadStatic> Public MsgErrore As String
    <ThreadStatic> Public TuttoOK As Short
    ''' <summary>
    ''' Each of these paths is built once, when the module is first used, from the physical root of
    ''' the hosting web application.
    ''' </summary>
    Public PathDorveVex As String = HostingEnvironment.ApplicationPhysicalPath & "bin\DorveVex.exe"
    Public AppPath As String = HostingEnvironment.ApplicationPhysicalPath
    ''' <summary>
    ''' The log file sits in the application root and is named after the hosting site.
    ''' </summary>
    Public AppFileLog As String = HostingEnvironment.ApplicationPhysicalPath & HostingEnvironment.SiteName.ToString & ".log"

    ''' <summary>
    ''' Blank or null input becomes the SQL empty literal '' (two apostrophes); any other value is
    ''' returned through VB's implicit string conversion.
    ''' </summary>
    Friend Function BW_CStr(ByRef NomeVar As Object) As String
        Const MyMethod As String = "BW_CStr"
        Try
            If Nullo_Vuoto(NomeVar) Then
                BW_CStr = "''"
            Else
                BW_CStr = NomeVar
            End If
        Catch ex As Exception
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & MyMethod & " Messaggio errore: " & MsgErrore)
            BW_CStr = "''"
        End Try
    End Function

    ''' <summary>
    ''' Returns a Short, so "true" comes back as -1, and callers test it as nonzero; Trim(Nothing)
    ''' yields an empty string, so Nothing and whitespace-only text both count as empty.
    ''' </summary>
    Friend Function Nullo_Vuoto(ByRef NomeVar As Object) As Short
        Const MyMethod As String = "Nullo_Vuoto"
        Try
            Nullo_Vuoto = 0
            If IsDBNull(NomeVar) Then
                Nullo_Vuoto = True
                Exit Function
            End If
            If Trim(NomeVar) = Nothing Then
                Nullo_Vuoto = True
                Exit Function
            End If

        Catch ex As Exception
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & MyMethod & " Messaggio errore: " & MsgErrore)
            Nullo_Vuoto = False
        End Try
    End Function

    Friend Function GetErrorLog(ByRef ex As Exception) As String


        ' With On Error Resume Next, no failure while reading frames can stop the log line from
        ' being returned.
        On Error Resume Next
        Dim trace As System.Diagnostics.StackTrace
        trace = New System.Diagnostics.StackTrace(ex, True)
        Dim cnt As Integer
        Dim iLine As Integer = 0
        Dim sBase As String = Nothing

        For cnt = 0 To trace.FrameCount - 1
            iLine = 0
            iLine = trace.GetFrame(cnt).GetFileLineNumber()
            If iLine <> 0 Then
                sBase = sBase & "(CodeLine=" & iLine & " in Method <" & trace.GetFrame(cnt).GetMethod.Name & ">) "
            End If
        Next
        Dim LogError As String = Now
        ' Pads or cuts the timestamp to 20 characters so the log entries line up in a column.
        LogError = AddSpaceToString(LogError, 20, True)
        LogError = LogError & "> SERVICE ERROR:" & ex.Message.ToString & sBase & vbCrLf

        Return LogError

    End Function

    ''' <summary>
    ''' The Nothing argument becomes False for fOverwrite, so each call appends. A failure here only
    ''' sets MsgErrore and does not call WriteLog again.
    ''' </summary>
    Friend Function WriteLog(ByRef St As String)
        Try

            FS_WriteTextFile(AppFileLog, St & vbCrLf, Nothing)

        Catch ex As Exception
            MsgErrore = ex.Message.ToString
        End Try
    End Function

    Friend Function Data_SqlQ(ByRef Datarif As Object) As String
        Const MyMethod As String = "Data_SqlQ"
        Try
            If Nullo_Vuoto(Datarif) Then
                Data_SqlQ = ("''")
                Exit Function
            End If
            Dim wData As Date = Datarif
            ' Builds an ODBC date escape of the form {d 'yyyy-MM-dd'} and drops the time part.
            ' Input that cannot become a Date raises an exception and returns ''.
            Data_SqlQ = ("{d '" & Format(wData, "yyyy") & "-" & Format(wData, "MM") & "-" & Format(wData, "dd") & "'}")

        Catch ex As Exception
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & MyMethod & " Messaggio errore: " & MsgErrore)
            Data_SqlQ = "''"
        End Try
    End Function

    Friend Function CChrQ(ByRef c As Object) As String
        Const MyMethod As String = "CChrQ"
        Try
            If Nullo_Vuoto(c) Then
                Return "''"
            End If
            ' Values that are not empty are handed to SqlFieldQuoteQ to be quoted.
            CChrQ = SqlFieldQuoteQ(c)

        Catch ex As Exception
            CChrQ = "''"
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & MyMethod & " Messaggio errore: " & MsgErrore)
        End Try
    End Function

    Friend Function SqlFieldQuoteQ(ByRef vBuffer As Object)
        Const MyMethod As String = "SqlFieldQuoteQ"
        Try

            ' Values that are not strings are formatted with their default format and wrapped in
            ' apostrophes without any replacement.
            If VarType(vBuffer) <> VariantType.String Then
                SqlFieldQuoteQ = ("'" & Format(vBuffer) & "'")
                Exit Function
            End If

            ' Each apostrophe becomes a double-quote character before wrapping, so O'Neil becomes
            ' 'O"Neil'. The parentheses around vBuffer pass a temporary copy, so StringReplace
            ' cannot change the caller's variable.
            SqlFieldQuoteQ = ("'" & StringReplace((vBuffer), "'"c, ControlChars.Quote) & "'")

        Catch ex As Exception
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & MyMethod & " Messaggio errore: " & MsgErrore)
        End Try
    End Function

    Friend Function StringReplace(ByRef sString As Object, ByRef sSearch As Object, ByRef sReplace As Object) As String
        Const MyMethod As String = "StringReplace"
        Try
            Dim i As Integer

            ' If either the text or the search value is empty, the text is returned unchanged.
            If ((sString) <> "" And ((sSearch) <> "")) Then
                i = InStr(sString, sSearch)
                Do While (i > 0)
                    sString = Left(sString, i - 1) + sReplace + Mid(sString, i + Len(CStr(sSearch)))
                    ' The next search starts after the inserted replacement, so a replacement that
                    ' contains the search value is never scanned again. For example, replacing '
                    ' with " in a'b'c finds position 2, then searches from 3 and finds position 4.
                    i = InStr(i + Len(CStr(sReplace)), sString, sSearch)
                Loop
            End If
            StringReplace = sString

        Catch ex As Exception
            MsgErrore = ex.Message.ToString
            StringReplace = Nothing
            WriteLog("Funzione: " & MyMethod & " Messaggio errore: " & MsgErrore)
        End Try
    End Function

    ''' <summary>
    ''' Blocks the calling thread until the child process exits and returns its exit code; the Using
    ''' block releases the process handle.
    ''' </summary>
    Friend Function ProcExecute(ByVal pPathFileName As String, ByVal pOperation As String, ByVal pParam As String, Optional ByVal WinStyle As ProcessWindowStyle = ProcessWindowStyle.Normal) As Integer
        Using p As New Process
        With p.StartInfo
            .FileName = pPathFileName
            .UseShellExecute = False
            .Verb = pOperation
            .Arguments = pParam
            .LoadUserProfile = True
            .WindowStyle = WinStyle
        End With
        p.Start()
        p.WaitForExit()
        ProcExecute = p.ExitCode
        End Using

    End Function

    Friend Function TrimSpace(ByRef strInput As String) As String

        Const MyMethod As String = "TrimSpace"
        Try
            ' For "a b c", BWSplit yields a, b and c, which are joined as "abc". For input with no
            ' space, BWSplit yields {Nothing, whole text}, and the Len check below drops the empty
            ' first item.
            Dim inArray() As String = BWSplit(strInput, " ")
            Dim outArray(UBound(inArray)) As String

            Dim itemCount As Integer = LBound(inArray)
            Dim itemIdx As Integer
            Dim itemStr As String

            For itemIdx = LBound(inArray) To UBound(inArray)
                itemStr = inArray(itemIdx)
                If Len(itemStr) > 0 Then
                    outArray(itemCount) = itemStr
                    itemCount = itemCount + 1
                End If
            Next
            ' If no pieces are kept, itemCount is 0 and this becomes an empty array, so Join
            ' returns an empty string.
            ReDim Preserve outArray(0 To itemCount - 1)
            TrimSpace = Join(outArray, "")

        Catch ex As Exception
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & MyMethod & " Messaggio errore: " & MsgErrore)
        End Try

    End Function

    Friend Function StringaZeroSeNullo(ByRef NomeVar As Object) As String
        Const MyMethod As String = "StringaZeroSeNullo"
        Try
            If Nullo_Vuoto(NomeVar) Then
                ' Empty input gives Nothing, not the text "0".
                StringaZeroSeNullo = Nothing
                Exit Function
            End If
            StringaZeroSeNullo = NomeVar

        Catch ex As Exception
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & MyMethod & " Messaggio errore: " & MsgErrore)
            StringaZeroSeNullo = Nothing
        End Try
    End Function

    Friend Function Ora_SqlQ(ByRef Orario As Object) As String
        Const MyMethod As String = "Ora_SqlQ"
        Try
            If Nullo_Vuoto(Orario) Then
                Ora_SqlQ = ("''")
                Exit Function
            End If
            Dim Wora As Date = CDate(Orario)
            ' Keeps only the time, in 24-hour form, on the fixed base date, so 14:05:09 becomes
            ' '1900-1-1 14:05:09'.
            Ora_SqlQ = ("'" & "1900-1-1 " & Format(Wora, "HH") & ":" & Format(Wora, "mm") & ":" & Format(Wora, "ss") & "'")

        Catch ex As Exception
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & MyMethod & " Messaggio errore: " & MsgErrore)
            Ora_SqlQ = "''"
        End Try

    End Function

    Friend Function ZeroSeNullo(ByRef NomeVar As Object) As Double
        Const MyMethod As String = "ZeroSeNullo"
        Try

            If Nullo_Vuoto(NomeVar) Then
                ZeroSeNullo = 0
                Exit Function
            End If

            ' Converts implicitly to Double; text that is not numeric throws, is logged and
            ' returns 0.
            ZeroSeNullo = NomeVar

        Catch ex As Exception
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & MyMethod & " Messaggio errore: " & MsgErrore)
            ZeroSeNullo = 0
        End Try
    End Function

    Friend Function Num_SqlQ(ByRef Numero As Object) As String
        Const MyMethod As String = "Num_SqlQ"
        Try
            If Nullo_Vuoto(Numero) Then
                Num_SqlQ = "0"
                Exit Function
            End If

            ' Str always uses a period and puts a leading space before non-negative numbers, so
            ' 3.5 becomes "Convert(Float,  3.5)". Only the first comma, if any, is changed to a
            ' period.
            Dim myVal As Object = Str(Numero)
            Dim p As Object = InStr(myVal, ",")
            If p > 0 Then Mid(myVal, p, 1) = "."
            Num_SqlQ = "Convert(Float, " & myVal & ")"

        Catch ex As Exception
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & MyMethod & " Messaggio errore: " & MsgErrore)
            Num_SqlQ = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns 0 when the first character is an ASCII digit or letter and 1 otherwise, empty input
    ''' included; the first character's code is also left in Ritorno.
    ''' </summary>
    Friend Function Ctrl_Carattere(ByRef a As Object) As Short
        If Nullo_Vuoto(a) Then
            Ctrl_Carattere = 1
            Exit Function
        End If

        If Len(a) = 0 Then
            Ctrl_Carattere = 1
            Exit Function
        End If

        Dim codice As Short = Asc(a)
        Ritorno = codice

        If (codice >= Asc("0")) And (codice <= Asc("9")) Then
            Return (False)
        ElseIf (codice >= Asc("A")) And (codice <= Asc("Z")) Then
            Return (False)
        ElseIf (codice >= Asc("a")) And (codice <= Asc("z")) Then
            Return (False)
        End If

        Ctrl_Carattere = 1
    End Function

    ''' <summary>
    ''' Returns an Object. With a Nothing delimiter it returns the input string itself; otherwise it
    ''' returns a String array. Because sIn is ByVal, the caller's string is not consumed.
    ''' </summary>
    Friend Function BWSplit(ByVal sIn As String, Optional ByRef sDelim As String = Nothing, Optional ByRef nLimit As Integer = -1, Optional ByRef bCompare As CompareMethod = CompareMethod.Binary) As Object
        Const MyMethod As String = "BWSplit"
        Try
            Dim sTmp As String
            Dim sAr() As String
            Dim nElem As Short

            If sDelim = Nothing Then
                BWSplit = sIn
            End If

            ' Each ReadUntil call removes one piece and its delimiter from sIn. When no delimiter
            ' is left it returns Nothing, which equals "" and ends the loop.
            sTmp = ReadUntil(sIn, sDelim, bCompare)
            Do

                ReDim Preserve sAr(nElem)
                sAr(nElem) = sTmp
                nElem = nElem + 1

                ' When nLimit is not -1, the split stops after nLimit pieces, and the unread
                ' remainder becomes the last element.
                If Not nLimit = -1 And nElem >= nLimit Then Exit Do

                ' Every search uses bCompare.
                sTmp = ReadUntil(sIn, sDelim, bCompare)

            Loop Until sTmp = ""
            ReDim Preserve sAr(nElem)

            ' Whatever is left of sIn, the text after the last delimiter found, is always added as
            ' the final element.
            sAr(nElem) = sIn

            If BWSplit Is Nothing Then BWSplit = sAr

        Catch ex As Exception
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & MyMethod & " Messaggio errore: " & MsgErrore)
        End Try
    End Function

    Friend Function ReadUntil(ByRef sIn As String, ByRef sDelim As String, Optional ByRef bCompare As CompareMethod = CompareMethod.Binary) As String
        Const MyMethod As String = "ReadUntil"
        Try
            Dim p As String
            ' An empty sDelim matches at position 1, so this returns an empty string and leaves
            ' sIn unchanged.
            p = InStr(1, sIn, sDelim, bCompare)
            If p > 0 Then
                ReadUntil = Left(sIn, p - 1)
                ' Removes the returned piece and the delimiter from the caller's string. When no
                ' delimiter is found, sIn is left as it is and the result is Nothing.
                sIn = Mid(sIn, p + Len(sDelim))
            End If
        Catch ex As Exception
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & MyMethod & " Messaggio errore: " & MsgErrore)
        End Try
    End Function

    Public Function FS_WriteTextFile(ByVal FileName As String, ByVal Text As String, ByVal fOverwrite As Boolean) As Boolean
        On Error Resume Next

        Dim rv As Boolean

        ' When fOverwrite is False the text is appended, and WriteAllText creates the file if it
        ' does not exist.
        My.Computer.FileSystem.WriteAllText(FileName, Text, Not fOverwrite)
        rv = (Err.Number = 0)
        FS_WriteTextFile = rv

        ' Clearing Err stops this swallowed error from being seen by code that later reads Err.
        Call Err.Clear()
    End Function


    Private Function AddSpaceToString(ByVal pString As String, ByVal pLenFinalString As Integer, Optional ByVal TruncateIfLarge As Boolean = True) As String
        If pString <> Nothing Then
            Dim lenstring As Integer
            Dim stringaNew As String

            lenstring = Len(pString)
            ' Pads on the right, so "abc" with length 5 becomes "abc  "; longer input is cut to
            ' the length unless TruncateIfLarge is False.
            If lenstring < pLenFinalString Then
                stringaNew = pString
                stringaNew = stringaNew & Space(pLenFinalString - lenstring)
            ElseIf TruncateIfLarge = True Then
                stringaNew = Left(pString, pLenFinalString)
            Else
                stringaNew = pString
            End If
            Return stringaNew
        Else
            Return Nothing
        End If
    End Function


End Module
