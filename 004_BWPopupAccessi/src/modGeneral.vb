' Provides shared helpers for a program that reads and writes a database through one global
' connection, logs errors to a text file beside the executable, and builds pieces of SQL text.
' Formatting helpers turn values into SQL literals, and the lookup helpers build a SELECT, read it
' through GetReaderFromSQL on cnGlob and return one value. Most helpers catch their own
' exceptions, store the message in MsgErrore, append a line to the log through WriteLog and
' FS_WriteTextFile, and return an empty or zero result. RunCommandFromSQL and GetReaderFromSQL do
' not catch, so their exceptions reach the caller.
Imports System.Data.SqlClient

Module modGeneral
    ''' <summary>
    ''' Shared by DLookUpQ, DCountQ and DMaxQ through GetReaderFromSQL; it must already be open when
    ''' they run, and only one reader can be open on it at a time.
    ''' </summary>
    Public cnGlob As New SqlConnection
    ''' <summary>
    ''' Holds the message of the most recent exception caught by any helper here; it is overwritten
    ''' and never cleared.
    ''' </summary>
    Public MsgErrore As String = Nothing

    Public Const TITOLO As String = "*** ALDELIX Popup Accessi ***"
    Public Const TIMER_INTERVAL As Integer = 1000

    Public AppPath As String = My.Application.Info.DirectoryPath
    ''' <summary>
    ''' Log file path: the application folder plus the assembly name with a ".log" extension.
    ''' </summary>
    Public AppFileLog As String = My.Application.Info.DirectoryPath.ToString & "\" & My.Application.Info.AssemblyName.ToString & ".log"

    Public Function GetAppVersion() As String
        Try
            ' Minor is padded to two digits and Revision to three, so major 1, minor 2 and
            ' revision 5 give "1.02.005"; the Build part is not used.
            GetAppVersion = My.Application.Info.Version.Major & "." & Format(My.Application.Info.Version.Minor, "00") & "." & Format(My.Application.Info.Version.Revision, "000")
        Catch
            GetAppVersion = "0.00.000"
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing when quoting fails, because Exit Function leaves the result unassigned.
    ''' </summary>
    Friend Function CChrQ(ByRef c As Object) As String
        Dim StErr As String = "CChrQ"

        Try
            CChrQ = SqlFieldQuoteQ(c)
        Catch ex As Exception
            MsgErrore = ex.Message.ToString
            StErr = StErr & " Messaggio errore: " & MsgErrore
            WriteLog(StErr)
            Exit Function
        End Try
    End Function
    Friend Function SqlFieldQuoteQ(ByRef vBuffer As Object)
        Dim StErr As String = "SqlFieldQuoteQ"

        Try
            ' Non-string values are formatted with Format in the current culture, so the number 5
            ' becomes '5'; a string O'Brien becomes 'O"Brien', because each single quote is
            ' swapped for one double-quote character rather than doubled.
            If VarType(vBuffer) <> VariantType.String Then
                SqlFieldQuoteQ = "'" & Format(vBuffer) & "'"
            Else
                ' The extra parentheses pass a copy, so the ByRef StringReplace cannot rewrite the
                ' caller's vBuffer.
                SqlFieldQuoteQ = "'" & StringReplace((vBuffer), "'", """") & "'"
            End If
        Catch ex As Exception
            MsgErrore = ex.Message.ToString
            StErr = StErr & " Messaggio errore: " & MsgErrore
            WriteLog(StErr)
            Exit Function
        End Try
    End Function
    ''' <summary>
    ''' sString is ByRef, so the caller's variable also receives the replaced text. An empty string
    ''' or empty search returns the input unchanged.
    ''' </summary>
    Friend Function StringReplace(ByRef sString As Object, ByRef sSearch As Object, ByRef sReplace As Object) As String
        Dim iPos As Integer
        Dim StErr As String = "StringReplace"
        Try


            ' A Nothing argument compares equal to "", so it also skips the loop.
            If sString <> "" And sSearch <> "" Then
                iPos = InStr(CStr(sString), CStr(sSearch))
                Do While iPos > 0
                    ' Splices the replacement in place of the match at the 1-based position iPos.
                    sString = Left(sString, iPos - 1) + sReplace +
                              Mid(sString, iPos + Len(sSearch))
                    ' Searching again from just after the inserted text keeps a replacement that
                    ' contains the search text from being matched again and looping forever; for
                    ' example, replacing "a" with "aa" in "ab" gives "aab" and stops.
                    iPos = InStr(iPos + Len(sReplace), CStr(sString), CStr(sSearch))
                Loop
            End If
            StringReplace = sString
        Catch ex As Exception
            MsgErrore = ex.Message.ToString
            StringReplace = Nothing
            StErr = StErr & " Messaggio errore: " & MsgErrore
            WriteLog(StErr)
            Exit Function
        End Try
    End Function
    Friend Sub WriteLog(ByRef St As String)
        ' Passing False for fOverwrite appends, so each call adds one line prefixed with the
        ' current date and time and a colon; write failures are swallowed by FS_WriteTextFile.
        FS_WriteTextFile(AppFileLog, (Now & ":" & St & vbCrLf), False)
    End Sub

    ''' <summary>
    ''' Esegue il comando t-sql passato come parametro. 
    ''' Se passato, viene eseguito nel contesto della transazione passata
    ''' </summary>
    ''' <param name="dbConnection">Riferimento alla connessione al database</param>
    ''' <param name="SQLScript">Istruzione SQL</param>
    ''' <param name="pObjTrans">Oggetto transazione falcutativo</param>
    Friend Function RunCommandFromSQL(ByRef dbConnection As SqlConnection, ByVal SQLScript As String, Optional ByVal pObjTrans As SqlTransaction = Nothing, Optional ByVal pTimeOutCommand As Integer = 30) As Integer
        ' Returns the number of rows affected reported by ExecuteNonQuery; there is no error
        ' handling, so SQL errors and timeouts reach the caller.
        Dim iNumRowsAff As Integer
        Dim mySqlCmd As New SqlCommand
        mySqlCmd.Connection = dbConnection
        mySqlCmd.CommandType = CommandType.Text
        mySqlCmd.CommandText = SQLScript

        ' When a transaction is given it must belong to dbConnection, or SqlClient refuses to run
        ' the command.
        If Not IsNothing(pObjTrans) Then
            mySqlCmd.Transaction = pObjTrans
        End If

        ' Timeout is in seconds, with the default of 30.
        mySqlCmd.CommandTimeout = pTimeOutCommand
        iNumRowsAff = mySqlCmd.ExecuteNonQuery

        mySqlCmd.Dispose()
        mySqlCmd = Nothing
        RunCommandFromSQL = iNumRowsAff
    End Function

    ''' <summary>
    ''' Esegue il comando t-sql passato come parametro. 
    ''' Se passato, viene eseguito nel contesto della transazione passata
    ''' </summary>
    ''' <param name="dbConnection">Riferimento alla connessione al database</param>
    ''' <param name="SQLScript">Istruzione SQL</param>
    ''' <param name="pObjTrans">Oggetto transazione falcutativo</param>
    Friend Function GetReaderFromSQL(ByRef dbConnection As SqlConnection, ByVal SQLScript As String, Optional ByVal pObjTrans As SqlTransaction = Nothing, Optional ByVal pTimeOutCommand As Integer = 30) As SqlDataReader
        ' The caller receives an open reader and must close it before any other reader is opened
        ' on the same connection; the connection must already be open.
        Dim oCmd As New SqlCommand
        Dim oDA As New SqlDataAdapter

        oCmd.Connection = dbConnection
        oCmd.CommandType = CommandType.Text

        If Not IsNothing(pObjTrans) Then
            oCmd.Transaction = pObjTrans
        End If

        oCmd.CommandTimeout = pTimeOutCommand
        oCmd.CommandText = SQLScript

        ' The adapter only carries the command here, and the reader is taken straight from its
        ' SelectCommand.
        oDA.SelectCommand = oCmd
        GetReaderFromSQL = oDA.SelectCommand.ExecuteReader()

        ' The reader stays usable after the command and adapter are disposed, because it is tied
        ' to the connection.
        oCmd.Dispose()
        oDA.Dispose()

        oCmd = Nothing
    End Function
    Public Function FS_WriteTextFile(ByVal FileName As String, ByVal Text As String, ByVal fOverwrite As Boolean) As Boolean
        ' Any error, such as a missing folder or a locked file, is suppressed, and the result is
        ' False instead.
        On Error Resume Next
        Dim fRet As Boolean = False

        ' The third argument is the append flag, so fOverwrite True replaces the file and False
        ' adds to its end.
        My.Computer.FileSystem.WriteAllText(FileName, Text, Not fOverwrite)
        fRet = (Err.Number = 0)
        FS_WriteTextFile = fRet
        Err.Clear()
    End Function

    Friend Function Data_SqlQ(ByRef Datarif As Object) As String
        Dim StErr As String = "Data_SqlQ"

        Try
            ' Null, Nothing and blank values give "", not a NULL literal, so callers must handle
            ' the empty result.
            If Nullo_Vuoto(Datarif) Then
                Data_SqlQ = ""
            Else
                ' Builds an ODBC date escape in the form {d 'yyyy-MM-dd'}, with each part
                ' formatted separately so the culture's date separator is never used.
                Data_SqlQ = "{d '" & Format(Datarif, "yyyy") & "-" & Format(Datarif, "MM") & "-" & Format(Datarif, "dd") & "'}"
            End If
        Catch ex As Exception
            MsgErrore = ex.Message.ToString
            StErr = StErr & " Messaggio errore: " & MsgErrore
            WriteLog(StErr)
            Exit Function
        End Try
    End Function
    Friend Function Ora_SqlQ(ByRef Orario As Object) As String
        Dim VersioneImpostazioni As String

        Dim StErr As String = "Ora_SqlQ"
        Try


            ' Reads the Version column on every call, even when Orario is empty, so each
            ' conversion costs one query on cnGlob.
            VersioneImpostazioni = DLookUpQ("Version", "ImpostazioniBW", "(1=1)")
            If Nullo_Vuoto(Orario) Then
                Ora_SqlQ = ""
            ElseIf CShort(Microsoft.VisualBasic.Left(VersioneImpostazioni, 1)) >= 6 Then
                ' Keeps only hours, minutes and seconds in 24-hour form on the chosen base date,
                ' so 14:05:09 becomes that base date followed by 14:05:09 inside single quotes.
                Ora_SqlQ = "'1900-1-1 " & Format(Orario, "HH") & ":" & Format(Orario, "mm") & ":" & Format(Orario, "ss") & "'"
            Else
                Ora_SqlQ = "'1899-12-30 " & Format(Orario, "HH") & ":" & Format(Orario, "mm") & ":" & Format(Orario, "ss") & "'"
            End If
        Catch ex As Exception
            MsgErrore = ex.Message.ToString
            StErr = StErr & " Messaggio errore: " & MsgErrore
            WriteLog(StErr)
            Ora_SqlQ = ""
            Exit Function
        End Try
    End Function

    Friend Function DLookUpQ(ByRef NomeCampo As Object, ByRef NomeTabella As Object, ByRef Condizione As Object) As Object
        Dim St As String
        Dim ValExit As Object
        Dim NomeAlias As Object
        Dim TempSt As Object
        Dim PosFromField As Object

        Dim StErr As String = "DLookupQ"

        Dim myReader As SqlDataReader

        Try
            ' If NomeTabella is itself a SELECT (upper case after trimming), its column list is
            ' dropped and only the text from the first FROM onward is kept, so "SELECT a FROM T
            ' ORDER BY a" with NomeCampo "b" becomes "SELECT b FROM T " before the WHERE is added.
            If Microsoft.VisualBasic.Left(Trim(NomeTabella), 6) = "SELECT" Then
                ' Compare mode 1 makes the FROM search case-insensitive; with no FROM,
                ' PosFromField is 0 and Right returns the whole text.
                PosFromField = InStr(1, NomeTabella, "FROM", 1)
                TempSt = Microsoft.VisualBasic.Right(NomeTabella, Len(NomeTabella) - PosFromField + 1)
                ' Rimuove eventuali clausole Order By all'interno della select
                NomeAlias = InStr(1, TempSt, "ORDER BY", 1)
                If NomeAlias <> 0 Then
                    TempSt = Microsoft.VisualBasic.Left(TempSt, NomeAlias - 1)
                End If
                St = "SELECT " & NomeCampo & " "
                St = St & TempSt
            Else
                St = "SELECT " & NomeCampo
                St = St & " FROM " & NomeTabella
            End If

            ' Condizione is required and is appended as raw SQL; callers pass "(1=1)" to match
            ' every row.
            St = St & " WHERE " & Condizione

            myReader = GetReaderFromSQL(cnGlob, St)

            ' Only the first row's first column is used; a null or blank value, no rows and any
            ' error all give "", so a real empty string cannot be told apart from a missing row.
            If (myReader.HasRows) Then
                While (myReader.Read())
                    If Not Nullo_Vuoto(myReader(0)) Then
                        ValExit = myReader(0)
                    Else
                        ValExit = ""
                    End If
                    Exit While
                End While
            Else
                ValExit = ""
            End If
            ' Closing the reader frees cnGlob for the next lookup.
            myReader.Close()
        Catch ex As Exception
            MsgErrore = ex.Message.ToString
            StErr = StErr & " Messaggio errore: " & MsgErrore
            WriteLog(StErr)
            ValExit = ""
        Finally
            myReader = Nothing
        End Try

        DLookUpQ = ValExit
    End Function
    ''' <summary>
    ''' Returns -1 (True) for DBNull, Nothing or whitespace-only text and 0 otherwise, so callers
    ''' can test it directly in If.
    ''' </summary>
    Friend Function Nullo_Vuoto(ByRef NomeVar As Object) As Short
        Dim StErr As String = "Nullo_Vuoto"
        Try
            Nullo_Vuoto = 0
            If IsDBNull(NomeVar) Then
                Nullo_Vuoto = -1
                Exit Function
            End If

            ' Trim needs a value that converts to a string; an object that cannot be converted
            ' throws, and the catch reports it as not empty.
            If Trim(NomeVar) = "" Then
                Nullo_Vuoto = -1
            End If
        Catch ex As Exception
            MsgErrore = ex.Message.ToString
            StErr = StErr & " Messaggio errore: " & MsgErrore
            WriteLog(StErr)
            Nullo_Vuoto = 0
        End Try
    End Function

    Friend Function DCountQ(ByRef NomeCampo As Object, ByRef NomeTabella As Object, ByRef Condizione As Object, Optional ByRef op As Object = 0) As Integer
        Dim St As String
        Dim ValExit As Object
        Dim NomeAlias As Object
        Dim TempSt As Object
        Dim PosFromField As Object

        Dim StErr As String = "DCountQ"

        Dim myReader As SqlDataReader

        Try
            If Microsoft.VisualBasic.Left(Trim(NomeTabella), 6) = "SELECT" Then
                PosFromField = InStr(1, NomeTabella, "FROM", 1)
                TempSt = Microsoft.VisualBasic.Right(NomeTabella, Len(NomeTabella) - PosFromField + 1)
                ' Rimuove eventuali clausole Order By all'interno della select
                NomeAlias = InStr(1, TempSt, "ORDER BY", 1)
                If NomeAlias <> 0 Then
                    TempSt = Microsoft.VisualBasic.Left(TempSt, NomeAlias - 1)
                End If
                ' NomeCampo "*" counts all rows; any other name is wrapped in square brackets, so
                ' it must be a single column name and not an expression.
                If NomeCampo = "*" Then
                    St = "SELECT Count(*) AS E1 "
                Else
                    St = "SELECT Count([" & NomeCampo & "]) AS E1 "
                End If
                St = St & TempSt
            Else
                If NomeCampo = "*" Then
                    St = "SELECT Count(*) AS E1 "
                Else
                    ' A nonzero op switches to Count(Distinct ...), but only in this plain-table
                    ' branch; the subquery branch above ignores op.
                    If op = 0 Then
                        St = "SELECT Count([" & NomeCampo & "]) AS E1 "
                    Else
                        St = "SELECT Count(Distinct [" & NomeCampo & "]) AS E1 "
                    End If
                End If
                St = St & " FROM " & NomeTabella
            End If
            St = St & " WHERE " & Condizione

            myReader = GetReaderFromSQL(cnGlob, St)

            ' A COUNT without GROUP BY always returns one row, so the zero fallback mainly covers
            ' errors.
            If (myReader.HasRows) Then
                While (myReader.Read())
                    ValExit = myReader(0)
                    Exit While
                End While
            Else
                ValExit = 0
            End If
            myReader.Close()
        Catch ex As Exception
            MsgErrore = ex.Message.ToString
            StErr = StErr & " Messaggio errore: " & MsgErrore
            WriteLog(StErr)
            ValExit = 0
            Exit Function
        Finally
            myReader = Nothing
        End Try

        DCountQ = ValExit
    End Function

    Friend Function Num_SqlQ(ByRef Numero As Object) As String
        Dim Punto As Object
        Dim NumTemp As Object

        Dim StErr As String = "Num_SqlQ"

        Try
            ' Se Numero e' Vuoto lo azzera
            If Nullo_Vuoto(Numero) Then
                Num_SqlQ = "0"
                Exit Function
            End If

            ' Str always uses a period as the decimal separator and puts a leading space before
            ' non-negative numbers, so 12.5 gives " 12.5" and the result is "Convert(Float,
            ' 12.5)".
            NumTemp = Str(Numero)
            Punto = InStr(NumTemp, ",")
            If Punto > 0 Then
                ' Mid$ used as a statement replaces the first comma in place with a period.
                Mid$(NumTemp, Punto, 1) = "."
            End If
            Num_SqlQ = "Convert(Float, " & NumTemp & ")"
        Catch ex As Exception
            MsgErrore = ex.Message.ToString
            StErr = StErr & " Messaggio errore: " & MsgErrore
            WriteLog(StErr)
            Num_SqlQ = ""
            Exit Function
        End Try
    End Function
    Friend Function DMaxQ(ByRef NomeCampo As Object, ByRef NomeTabella As Object, ByRef Condizione As Object) As Integer
        Dim St As String
        Dim ValExit As Object
        Dim NomeAlias As Object
        Dim TempSt As Object
        Dim PosFromField As Object

        Dim StErr As String = "DMaxQ"

        Dim myReader As SqlDataReader

        Try
            If Microsoft.VisualBasic.Left(Trim(NomeTabella), 6) = "SELECT" Then
                PosFromField = InStr(1, NomeTabella, "FROM", 1)
                TempSt = Microsoft.VisualBasic.Right(NomeTabella, Len(NomeTabella) - PosFromField + 1)
                ' Rimuove eventuali clausole Order By all'interno della select
                NomeAlias = InStr(1, TempSt, "ORDER BY", 1)
                If NomeAlias <> 0 Then
                    TempSt = Microsoft.VisualBasic.Left(TempSt, NomeAlias - 1)
                End If

                ' NomeCampo is not bracketed here, so an expression such as a sum of columns can
                ' be passed.
                St = "SELECT Max(" & NomeCampo & ") "
                St = St & TempSt
            Else
                St = "SELECT Max(" & NomeCampo & ")"
                St = St & " FROM " & NomeTabella
            End If

            St = St & " WHERE " & Condizione

            myReader = GetReaderFromSQL(cnGlob, St)

            If (myReader.HasRows) Then
                ' The loop does not exit early, so if the query returns several rows the last one
                ' wins; a NULL maximum, as when no rows match, gives 0.
                While (myReader.Read())
                    If Not Nullo_Vuoto(myReader(0)) Then
                        ValExit = myReader(0)
                    Else
                        ValExit = 0
                    End If
                End While
            End If
            myReader.Close()
        Catch ex As Exception
            MsgErrore = ex.Message.ToString
            StErr = StErr & " Messaggio errore: " & MsgErrore
            WriteLog(StErr)
            ValExit = 0
            Exit Function
        Finally
            myReader = Nothing
        End Try

        ' The result is converted to Integer, so a fractional or very large maximum is rounded or
        ' overflows, and the overflow is not caught here.
        DMaxQ = ValExit
    End Function
    Friend Function DLookup(ByVal col As String, ByVal tab As String,
                      ByVal where As String, ByVal ConnStr As String)
        Try
            ' Opens its own connection from ConnStr and closes it at End Using, so it does not
            ' depend on cnGlob being open.
            Using conn As New SqlClient.SqlConnection(ConnStr)
            Dim cmd As New SqlClient.SqlCommand("select " & col &
                                        " from " & tab & " where " & where, conn)
            conn.Open()
            ' ExecuteScalar returns the first column of the first row, Nothing when there are no
            ' rows and DBNull when the value is NULL; errors also give Nothing.
            DLookup = cmd.ExecuteScalar()
            End Using
        Catch ex As Exception
            Dim StErr As String
            StErr = "Error in Dlookup - " & ex.Message
            WriteLog(StErr)
            DLookup = Nothing
            Exit Function
        End Try
    End Function
    Friend Function GetDBFromAccessOleDbConnectionString(ByVal ConnectionStringOLEDB As String)
        Dim Conn_array() As String
        Dim i As Integer
        Dim NomeDatabase As String = Nothing

        ' Scans the ";"-separated parts and takes the first that contains "Initial Catalog="
        ' (case-sensitive); for "Data Source=SRV;Initial Catalog=DB" it returns "DB", and Nothing
        ' when the key is absent.
        Conn_array = Split(ConnectionStringOLEDB, ";")

        For i = 0 To UBound(Conn_array)
            If InStr(1, Conn_array(i), "Initial Catalog=") > 0 Then
                ' Only the text between the first and second "=" is kept, then trimmed.
                NomeDatabase = Trim(pParseWord(Conn_array(i), 2, "="))
                Exit For
            End If
        Next

        GetDBFromAccessOleDbConnectionString = NomeDatabase
    End Function
    Friend Function GetServerFromAccessOleDbConnectionString(ByVal ConnectionStringOLEDB As String)
        Dim Conn_array() As String
        Dim i As Integer
        Dim NomeServer As String = Nothing

        ' Same scan as GetDBFromAccessOleDbConnectionString, but for the first part containing
        ' "Data Source=".
        Conn_array = Split(ConnectionStringOLEDB, ";")

        For i = 0 To UBound(Conn_array)
            If InStr(1, Conn_array(i), "Data Source=") > 0 Then
                NomeServer = Trim(pParseWord(Conn_array(i), 2, "="))
                Exit For
            End If
        Next

        GetServerFromAccessOleDbConnectionString = NomeServer
    End Function
    ''' <summary>
    ''' Returns the word at a 1-based position after splitting on strDelimiter; a negative number
    ''' counts from the end, so word 2 of "a=b=c" is "b" and word -1 is "c", while 0 returns the
    ''' whole phrase.
    ''' </summary>
    Private Function pParseWord(varPhrase As Object, _
            iWordNum As Integer, Optional strDelimiter As String = " ", _
            Optional bRemoveLeadingDelimiters As Boolean = False, _
            Optional bIgnoreDoubleDelimiters As Boolean = False) As String
        Dim arrStrings As Object
        Dim varTemp As String
        Dim strPhrase As String
        Dim lenLastPhrase As Long
        Dim lenDelimiter As Long
        Dim bWordNotFound As Boolean

        ' First test handling Empty values and errors

        If IsError(varPhrase) Then
            bWordNotFound = True
        Else
            ' IIf evaluates both branches, and a null or blank phrase becomes Nothing, which
            ' compares equal to vbNullString and ends the search.
            strPhrase = IIf(Nullo_Vuoto(varPhrase), Nothing, varPhrase)
            If strPhrase = vbNullString Then bWordNotFound = True
        End If

        If iWordNum = 0 And Not bWordNotFound Then
            varTemp = strPhrase
            bWordNotFound = True
        End If

        If Not bWordNotFound Then
            lenDelimiter = Len(strDelimiter)
            ' An empty delimiter cannot split anything, so the result is an empty string.
            If lenDelimiter = 0 Then bWordNotFound = True

        End If

        If Not bWordNotFound Then
            ' Need to check the phrase itself for beginning delimeter and remove it if so

            strPhrase = varPhrase
            ' Strips repeated copies of the delimiter from the front of the phrase, so "==a" with
            ' word 1 gives "a" instead of an empty word.
            If bRemoveLeadingDelimiters Then
                strPhrase = IIf(Nullo_Vuoto(varPhrase), Nothing, varPhrase)
                Do While Microsoft.VisualBasic.Left(strPhrase, lenDelimiter) = strDelimiter
                    strPhrase = Mid(strPhrase, 1 + lenDelimiter)
                    ' Alert, here we use Mid to trim from Left -- we're throwing away the first characters, we are not using Mid to grab items from the middle of a string
                Loop
            End If

            ' The Do loop removes any double delimiters by default, unless the End User thinks that
            ' they should be treated as Null strings.  I wish Microsoft would have included this flag
            ' in the InStr function, I would have preferred double delimiters to be ignored completely
            ' treating RTRIM(strPhrase=" CAT   DOG  ",1,0) the same as RTRIM(strPhrase = " CAT DOG",1,0)

            If bIgnoreDoubleDelimiters Then
                ' Collapses runs of delimiters until the length stops shrinking, and only when
                ' bIgnoreDoubleDelimiters is True; otherwise "a==b" splits into "a", "" and "b".
                Do
                    lenLastPhrase = Len(strPhrase)
                    strPhrase = Replace(strPhrase, strDelimiter & strDelimiter, strDelimiter)
                Loop Until Len(strPhrase) = lenLastPhrase
            End If

            ' Just in case there are just delimiters and no data, we will test for a null phrase at this point

            If Len(strPhrase) = 0 Then bWordNotFound = True

        End If

        If Not bWordNotFound Then

            arrStrings = Split(strPhrase, strDelimiter)

            '  If negative iWordNum reverses the word order
            If UBound(arrStrings) >= 0 Then
                If iWordNum > 0 Then
                    iWordNum = iWordNum - 1
                    If iWordNum <= UBound(arrStrings) Then varTemp = arrStrings(iWordNum)
                Else
                    ' Converts a negative index to a 0-based one from the end: with three words,
                    ' -1 becomes 2 and -3 becomes 0; anything smaller is out of range and leaves
                    ' the result empty.
                    iWordNum = UBound(arrStrings) + iWordNum + 1
                    If iWordNum >= 0 Then varTemp = arrStrings(iWordNum)
                End If
            End If
        End If

        ' Any word number beyond the last word also leaves varTemp unset, so the function returns
        ' an empty string rather than raising an error.
        If varTemp <> vbNullString Then
            pParseWord = varTemp
            ' The function name is a temporary holding place for the function's output, treating
            ' the function name as a variable name, we store/temporary variables in the function name
        Else
            pParseWord = vbNullString
        End If
    End Function
End Module
