''' <summary>
''' Keeps one shared SqlConnection, a set of global fields and the helper functions that the rest of
''' the program calls to build and run SQL text on that connection. Value formatters turn strings,
''' dates, times and numbers into SQL literals, and the time formatters read Versione_Aldelix to
''' pick a base date. The lookup, count and sum helpers assemble a SELECT from a table name or an
''' existing query, run it on dbConnection and return a single value. None of these helpers open the
''' connection, so it must be open before any of them is called. Nearly every function catches its
''' own exceptions, appends a timestamped line to LogFile through WriteToFile and returns a default
''' value; RunCommandFromSQL is the one that rethrows.
''' </summary>
Module modGeneral

#Region "Declarations"

    ' SqlConnection
    Public dbConnection As New SqlClient.SqlConnection()

    ' Campi globali 
    Public DesRagSoc_Glo, Codice_Glo, Data_Reg_Glo, Intestatario_Glo, Note_Glo, Note_Stampa_Glo, Note_Ente_Glo As String
    Public Imponibile_Glo, IVA_Glo, Totale_Glo, Pagare_Glo As Double
    Public Bollo_Des_Glo As String
    Public Bollo_Importo_Glo As Decimal
    Public Codice_Centro As String

    ''' <summary>
    ''' Only the exact string "7" selects the 1900-1-1 base date in Ora_SqlG and TimeBW; any other
    ''' value, Nothing included, selects 1899-12-30.
    ''' </summary>
    Public Versione_Aldelix As String

    ''' <summary>
    ''' Relative path, so the log lands in the process's current directory; every catch block in
    ''' this module appends here.
    ''' </summary>
    Public LogFile As String = "DorveVex.log"

#End Region

#Region "Test"

    ''' <summary>
    ''' op is ignored; the function only echoes and returns the constant text.
    ''' </summary>
    Public Function Test(op As Integer) As String
        Console.WriteLine("Test")
        Return "Test"
    End Function

#End Region

#Region "STORE"

    ''' <summary>
    ''' Opens the file in append mode, creating it if absent, and writes content exactly as given,
    ''' so callers add their own vbCrLf. Errors go to the console and are not rethrown, so a failing
    ''' log write never breaks the caller. Finally closes the writer even when Write throws.
    ''' </summary>
    Public Sub WriteToFile(content As String, path As String)
        Dim w As System.IO.StreamWriter = Nothing
        Try
            w = New System.IO.StreamWriter(path, True)
            w.Write(content)
        Catch ex As System.IO.IOException
            Console.WriteLine(ex.Message)
            Console.Write(ex.StackTrace)
            If ex.InnerException IsNot Nothing Then
                Console.WriteLine("")
                Console.WriteLine(ex.InnerException.Message)
                Console.Write(ex.InnerException.StackTrace)
            End If
        Catch ex As System.Exception
            Console.WriteLine(ex.Message)
            Console.Write(ex.StackTrace)
            If ex.InnerException IsNot Nothing Then
                Console.WriteLine("")
                Console.WriteLine(ex.InnerException.Message)
                Console.Write(ex.InnerException.StackTrace)
            End If
        Finally
            If w IsNot Nothing Then
                w.Close()
            End If
        End Try
    End Sub

#End Region

#Region "Controlli Valori Null e Vuoti"
    ''' <summary>
    ''' Returns True for DBNull, Nothing, or anything whose string form trims to "". Trim(Nothing)
    ''' yields "", so Nothing counts as empty, and the number 5 gives "5", so it returns False. If
    ''' the value cannot be converted to a string, the error is logged and the preset False is
    ''' returned.
    ''' </summary>
    Public Function Nullo_Vuoto(ByVal NomeVar) _
            As Boolean
        Try
            Nullo_Vuoto = False
            If IsDBNull(NomeVar) Then
                Nullo_Vuoto = True
                Exit Function
            ElseIf Trim(NomeVar) = "" Then
                Nullo_Vuoto = True
            End If
        Catch e As System.Exception
            WriteToFile(Now.ToString & " - Errore funzione " & System.Reflection.MethodBase.GetCurrentMethod().ToString & ": " & e.Message & vbCrLf, LogFile)
        End Try
    End Function
#End Region

#Region "SQL Quote Q"

    ' Stringhe
    Public Function CChrQ(ByRef c) _
            As String
        ' DBNull becomes '', an empty SQL string literal, rather than NULL.
        If IsDBNull(c) Then
            CChrQ = "''"
        Else
            CChrQ = SqlFieldQuoteQ(c)
        End If
    End Function

    ' Serve per convertire una stringa in formato SQL utility 4 Q
    Private Function SqlFieldQuoteQ(
        ByRef vBuffer) As Object
        ' Non-strings are rendered with Format and wrapped in quotes without any replacement, so
        ' 12 becomes '12'. Strings have every single quote replaced with a double-quote character,
        ' so O'Neil becomes 'O"Neil'.
        If VarType(vBuffer) <> VariantType.String Then
            SqlFieldQuoteQ = "'" & Format(vBuffer, "") & "'"
        Else
            ' The parentheses around vBuffer pass a copy, so StringReplace's reassignment of its
            ' ByRef sString does not reach back to this argument.
            SqlFieldQuoteQ = "'" & StringReplace((vBuffer), "'", """") & "'"
        End If
    End Function

    ' Per fare i rimpiazzi
    Private Function StringReplace(
        ByRef sString,
        ByRef sSearch,
        ByRef sReplace) As String
        ' Empty input or an empty search string returns sString unchanged. sString is ByRef, so a
        ' caller passing a plain variable gets that variable rewritten too.
        Try
            Dim nPos As Integer
            If sString <> "" And sSearch <> "" Then
                nPos = InStr(sString, sSearch)
                Do While nPos > 0
                    sString = Left(sString, nPos - 1) + sReplace + Mid(sString, nPos + Len(sSearch))
                    ' Resumes the search after the inserted replacement, so a replacement that
                    ' contains the search text cannot loop forever. Trace for a'b'c: a match at 2
                    ' gives a"b'c, the search from 3 finds 4 and gives a"b"c, and the search from
                    ' 5 finds nothing.
                    nPos = InStr(nPos + Len(sReplace), sString, sSearch)
                Loop
            End If
            StringReplace = sString
        Catch e As System.Exception
            WriteToFile(Now.ToString & " - Errore funzione " & System.Reflection.MethodBase.GetCurrentMethod().ToString & ": " & e.Message & vbCrLf, LogFile)
        End Try
    End Function

    ' Date
    Public Function Data_SqlQ(ByVal Dat)
        ' Nothing becomes the SQL keyword Null. Any other value is emitted as an ODBC date escape
        ' {d 'yyyy-MM-dd'}, and its time part is dropped.
        If IsNothing(Dat) Then Return "Null" : Exit Function
        Data_SqlQ = "{d '" & Format(Dat, "yyyy") & "-" & Format(Dat, "MM") & "-" & Format(Dat, "dd") & "'}"
    End Function

    ' Orari
    Public Function Ora_SqlG(ByVal Orario)
        If IsNothing(Orario) Then Return "Null" : Exit Function
        ' Produces a quoted datetime literal holding the time of day on a fixed base date, with a
        ' 24-hour clock. For example, 14:05:09 becomes '1899-12-30 14:05:09' when Versione_Aldelix
        ' is not "7".
        If Versione_Aldelix = "7" Then
            Ora_SqlG = "'1900-1-1 " & Format(Orario, "HH") & ":" & Format(Orario, "mm") & ":" & Format(Orario, "ss") & "'"
        Else
            Ora_SqlG = "'1899-12-30 " & Format(Orario, "HH") & ":" & Format(Orario, "mm") & ":" & Format(Orario, "ss") & "'"
        End If
    End Function

    ' Numeri 
    Public Function Num_SqlQ(ByVal Numero)
        Dim Appo As String, i As Short
        ' Nothing returns the number 0 rather than a string.
        If IsNothing(Numero) Then Num_SqlQ = 0 : Exit Function
        ' Str prefixes non-negative numbers with a space, and only the first comma is turned into
        ' a period. For example, 12.5 becomes "Convert(Float,  12.5)".
        Appo = Str(Numero)
        i = InStr(Appo, ",")
        If i > 0 Then Mid(Appo, i, 1) = "."
        Num_SqlQ = "Convert(Float, " & Appo & ")"
    End Function

#End Region

#Region "Euro"

    ''' <summary>
    ''' With ArrDex 0 it rounds to two decimals, half away from zero, by reading the third decimal
    ''' digit of the text form. With ArrDex 1 it snaps to a whole or half unit using the first two
    ''' decimals. It finds the decimal point by looking for a comma in CStr's output; when there is
    ''' none (integers, or a culture using a period), the value comes back only rounded to 10
    ''' places. On error it logs and returns Nothing.
    ''' </summary>
    Public Function Conversione_Euro_Dett(ByVal Valore, Optional ArrDex = 0)
        Try
            Dim i As Integer, Appo As String, PrimaVirg As Integer
            If Nullo_Vuoto(Valore) Then Conversione_Euro_Dett = 0 : Exit Function
            ' Rounding to 10 places first removes binary noise, so 0.1+0.2 prints as 0,3 instead
            ' of a long tail that would shift the digit checks.
            Valore = Math.Round(Valore, 10)
            Appo = CStr(Valore)
            i = InStr(1, Appo, ",")
            If i = 0 Then
                Conversione_Euro_Dett = CDbl(Appo)
            Else
                ' With at most two decimals, ArrDex 0 keeps the value as is. ArrDex 1 goes through
                ' CLng, which rounds to a whole number: 12,4 gives 12, whereas 12,405 takes the
                ' half-step branch below and gives 12.5.
                If Len(Appo) - i <= 2 Then
                    If ArrDex = 1 Then
                        Conversione_Euro_Dett = CLng(Appo)
                    Else
                        Conversione_Euro_Dett = CDbl(Appo)
                    End If
                Else
                    If ArrDex = 0 Then
                        If CInt(Mid(Appo, i + 3, 1)) < 5 Then
                            Conversione_Euro_Dett = CDbl(Left(Appo, i + 2))
                        Else
                            ' Trace: 12,345 gives Left "12,34", and the third decimal 5 adds 0.01
                            ' to make 12.35. For -12,345 the sign term subtracts, giving -12.35.
                            Conversione_Euro_Dett = CDbl(Left(Appo, i + 2)) + 0.01 * Math.Sign(CDbl(Valore))
                        End If
                    Else
                        ' The first two decimals decide the step: below 10 truncates, 10 to 59
                        ' adds 0.5, and 60 or more adds 1. So 12,345 reads 34 and gives 12.5, and
                        ' 12,755 reads 75 and gives 13.
                        PrimaVirg = CInt(Mid(Appo, i + 1, 2))
                        If PrimaVirg < 10 Then
                            Conversione_Euro_Dett = CDbl(Left(Appo, i - 1))
                        ElseIf PrimaVirg >= 10 And PrimaVirg < 60 Then
                            Conversione_Euro_Dett = CDbl(Left(Appo, i - 1)) + 0.5
                        Else
                            Conversione_Euro_Dett = CDbl(Left(Appo, i - 1)) + 1
                        End If
                    End If
                End If
            End If
        Catch e As System.Exception
            WriteToFile(Now.ToString & " - Errore funzione " & System.Reflection.MethodBase.GetCurrentMethod().ToString & ": " & e.Message & vbCrLf, LogFile)
        End Try
    End Function

#End Region

#Region "SQL Lookup, Count, Sum"
    ''' <summary>
    ''' Returns the first column of the single row fetched, DBNull mapped to Nothing. If there is no
    ''' row or an error occurs, it returns Nothing. ReturnNull does not affect the result.
    ''' </summary>
    Public Function DLookupQ(
        ByVal NomeCampo, ByVal NomeTabella,
        Optional ByVal Condizione = Nothing,
        Optional ReturnNull = Nothing) As Object
        'Ritorna il risultato di una select che restituisce un solo campo e una casella
        'NomeCampo		stringa, nome del campo da restituire
        'NomeTabella	stringa, nome dellatabella o della query dove prendere il campo
        'Condizione:	stringa, condizione SQL che il campo restituito deve soddisfare
        'ma potrebbe essere un ordinamento

        Dim DataCommand As New SqlClient.SqlCommand
        Dim DataAdapter As New SqlClient.SqlDataAdapter
        Dim dbReader As SqlClient.SqlDataReader = Nothing
        Dim i As Integer, j As String, k As Integer
        Dim Comando As String

        Try
            DataCommand.Connection = dbConnection
            DataCommand.CommandType = CommandType.Text

            ' When given a full query, its own select list is discarded: the text from the first
            ' FROM onward is kept and cut at ORDER BY. For example, field b with "SELECT a,b FROM
            ' T ORDER BY a" becomes "SELECT TOP 1 b FROM T ". Without an ORDER BY, which row TOP 1
            ' returns is up to the server.
            If Left(Trim(NomeTabella), 6) = "SELECT" Then
                i = InStr(1, NomeTabella, "FROM", CompareMethod.Text)
                j = Right(NomeTabella, Len(NomeTabella) - i + 1)
                k = InStr(1, j, "ORDER BY", CompareMethod.Text)
                If k <> 0 Then
                    j = Left(j, k - 1)
                End If
                Comando = "SELECT TOP 1 " & NomeCampo & " " : Comando &= j
            Else
                Comando = "SELECT TOP 1 " & NomeCampo
                Comando = Comando & " FROM " & NomeTabella
            End If
            If Not Nullo_Vuoto(Condizione) Then
                If Not Nullo_Vuoto(Condizione) Then
                    Comando = Comando & " WHERE " & Condizione
                End If
            End If
            DataCommand.CommandText = Comando
            DataAdapter.SelectCommand = DataCommand
            dbReader = DataAdapter.SelectCommand.ExecuteReader
            If dbReader.HasRows Then
                While dbReader.Read()
                    If Not IsDBNull(dbReader.Item(0)) Then
                        DLookupQ = dbReader.Item(0)
                    Else
                        DLookupQ = Nothing
                    End If
                End While
            Else
                DLookupQ = Nothing
            End If
            dbReader.Close()
            dbReader = Nothing
        Catch e As System.Exception
            WriteToFile(Now.ToString & " - Errore funzione " & System.Reflection.MethodBase.GetCurrentMethod().ToString & ": " & e.Message & vbCrLf, LogFile)
        Finally
            ' Closes the reader if an exception left it open, so the shared connection is not left
            ' holding it.
            If dbReader IsNot Nothing AndAlso Not dbReader.IsClosed Then dbReader.Close()
        End Try
    End Function

    ''' <summary>
    ''' Counts rows: "*" gives Count(*), op 0 counts non-null values of the bracketed field, and any
    ''' other op counts distinct values. It returns 0 when there is no row, the result is NULL, or
    ''' an error occurs.
    ''' </summary>
    Public Function DCountQ(
         ByVal NomeCampo, ByVal NomeTabella,
         Optional ByVal Condizione = Nothing,
         Optional ByVal op = 0) As Integer

        Dim DataCommand As New SqlClient.SqlCommand
        Dim DataAdapter As New SqlClient.SqlDataAdapter
        Dim dbReader As SqlClient.SqlDataReader
        Dim c As String
        Try
            DataCommand.Connection = dbConnection
            DataCommand.CommandType = CommandType.Text
            ' Both searches are case-sensitive. When the text is a derived table aliased "AS
            ' Vista", cutting at ORDER BY would also drop the closing parenthesis and alias, so
            ' they are re-appended: "(SELECT x FROM T ORDER BY x) AS Vista" becomes "(SELECT x
            ' FROM T ) AS Vista".
            Dim vista As Integer = InStr(1, NomeTabella, "AS Vista", CompareMethod.Binary)
            Dim ordin As Integer = InStr(1, NomeTabella, "ORDER BY", CompareMethod.Binary)
            If ordin > 0 Then
                If vista > 0 Then
                    NomeTabella = Left(NomeTabella, ordin - 1) & ") AS Vista"
                Else
                    NomeTabella = Left(NomeTabella, ordin - 1)
                End If
            End If
            If Left(Trim(NomeTabella), 6) = "SELECT" Then
                Dim i As Integer = InStr(1, NomeTabella, "FROM", CompareMethod.Text)
                Dim j As String = Right(NomeTabella, Len(NomeTabella) - i + 1)
                Dim k As Integer = InStr(1, j, "ORDER BY", CompareMethod.Text)
                If k <> 0 Then
                    j = Left(j, k - 1)
                End If
                If NomeCampo = "*" Then
                    c = "SELECT Count(*) AS E1 "
                ElseIf op = 0 Then
                    c = "SELECT Count([" & NomeCampo & "]) AS E1 "
                Else
                    c = "SELECT Count(Distinct [" & NomeCampo & "]) AS E1 "
                End If
                c &= j
            Else
                If NomeCampo = "*" Then
                    c = "SELECT Count(*) AS E1 "
                ElseIf op = 0 Then
                    c = "SELECT Count([" & NomeCampo & "]) AS E1 "
                Else
                    c = "SELECT Count(Distinct [" & NomeCampo & "]) AS E1 "
                End If
                c = c & " FROM " & NomeTabella
            End If
            If Not Nullo_Vuoto(Condizione) Then
                c &= " WHERE " & Condizione
            End If
            DataCommand.CommandText = c
            DataAdapter.SelectCommand = DataCommand
            dbReader = DataAdapter.SelectCommand.ExecuteReader
            If dbReader.HasRows Then
                While dbReader.Read()
                    If Not IsDBNull(dbReader.Item(0)) Then
                        DCountQ = CInt(dbReader.Item(0))
                    Else
                        DCountQ = 0
                    End If
                End While
            Else
                DCountQ = 0
            End If
            dbReader.Close()
            dbReader = Nothing
        Catch e As System.Exception
            WriteToFile(Now.ToString & " - Errore funzione " & System.Reflection.MethodBase.GetCurrentMethod().ToString & ": " & e.Message & vbCrLf, LogFile)
        End Try
    End Function

    ''' <summary>
    ''' Builds the same kind of SELECT as DLookupQ but with Sum. NomeCampo is not bracketed, so it
    ''' may be an expression.
    ''' </summary>
    Public Function DSumQ(
        ByRef NomeCampo,
        ByRef NomeTabella,
        ByRef Condizione) As Double
        'Ritorna il risultato della somma di un campo di una tabella o query
        'NomeCampo          stringa, nome del campo da restituire
        'NomeTabella        stringa, nome dellatabella o della query dove prendere il campo
        'Condizione:        stringa, condizione SQL che devono soddisfare i campi da sommare
        Dim i, j, k As Object, c As String, dbReader As SqlClient.SqlDataReader
        Try
            If Left(Trim(NomeTabella), 6) = "SELECT" Then
                i = InStr(1, NomeTabella, "FROM", CompareMethod.Text)
                j = Right(NomeTabella, Len(NomeTabella) - i + 1)
                k = InStr(1, j, "ORDER BY", CompareMethod.Text)
                If k <> 0 Then
                    j = Left(j, k - 1)
                End If
                c = "SELECT Sum(" & NomeCampo & ") " : c &= j
            Else
                c = "SELECT Sum(" & NomeCampo & ")"
                c = c & " FROM " & NomeTabella
            End If
            If Not IsNothing(Condizione) Then
                If Not Nullo_Vuoto(Condizione) Then
                    c = c & " WHERE " & Condizione
                End If
            End If
            ' If GetReaderFromSQL fails it logs and returns Nothing; HasRows then throws, the
            ' catch below logs a second line, and the sum is 0.
            dbReader = GetReaderFromSQL(c)
            If dbReader.HasRows Then
                While dbReader.Read()
                    ' Sum over no matching rows is NULL, which ZeroSeNullo turns into 0. Only the
                    ' first row is read.
                    DSumQ = ZeroSeNullo(dbReader.Item(0))
                    Exit While
                End While
            Else
                DSumQ = 0
            End If
            dbReader.Close()
        Catch e As System.Exception
            WriteToFile(Now.ToString & " - Errore funzione " & System.Reflection.MethodBase.GetCurrentMethod().ToString & ": " & e.Message & vbCrLf, LogFile)
            DSumQ = 0
        Finally
            dbReader = Nothing
        End Try
    End Function

    ''' <summary>
    ''' DBNull, Nothing or blank give 0; anything else is converted to Double. A non-numeric string
    ''' such as "abc" fails conversion, is logged, and gives 0.
    ''' </summary>
    Public Function ZeroSeNullo(ByRef NomeVar) As Double
        Try
            If Nullo_Vuoto(NomeVar) Then
                ZeroSeNullo = 0
            Else
                ZeroSeNullo = NomeVar
            End If
        Catch e As System.Exception
            WriteToFile(Now.ToString & " - Errore funzione " & System.Reflection.MethodBase.GetCurrentMethod().ToString & ": " & e.Message & vbCrLf, LogFile)
            ZeroSeNullo = 0
        End Try
    End Function
#End Region

#Region "Dati SQL"
    ''' <summary>
    ''' op 0 asks the server for the client host name; op 1 appends the login name to it. Any other
    ''' op leaves the command text unset, so ExecuteReader throws and "" is returned.
    ''' </summary>
    Public Function AcquisisciHostName(op) As String
        Dim dbReader As SqlClient.SqlDataReader = Nothing
        Try
            Dim DataAdapter As New SqlClient.SqlDataAdapter
            Dim dbSelectCom As String
            Dim DataCommand As New SqlClient.SqlCommand
            Dim i As Integer, Tmp1 As String, String1 As String
            DataCommand.Connection = dbConnection
            DataCommand.CommandType = CommandType.Text
            Select Case op
                Case 0
                    dbSelectCom = "SELECT Host_Name() AS NomeHost"
                Case 1
                    dbSelectCom = "SELECT Host_Name()+SUser_SName() AS NomeHost"
            End Select
            DataCommand.CommandText = dbSelectCom
            DataAdapter.SelectCommand = DataCommand
            dbReader = DataAdapter.SelectCommand.ExecuteReader
            While dbReader.Read()
                String1 = dbReader.Item(0)
            End While
            dbReader.Close()
            For i = 1 To Len(String1)
                Tmp1 = Mid(String1, i, 1)
                If Ctrl_Carattere(Tmp1) = 1 Then
                    String1 = Replace(String1, Tmp1, "_")
                End If
            Next
            Return String1
        Catch e As System.Exception
            If dbReader IsNot Nothing AndAlso Not dbReader.IsClosed Then dbReader.Close()
            WriteToFile(Now.ToString & " - Errore funzione " & System.Reflection.MethodBase.GetCurrentMethod().ToString & ": " & e.Message & vbCrLf, LogFile)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Returns 0 only when the first character is an ASCII digit or letter (codes 48-57, 65-90 or
    ''' 97-122), and 1 otherwise, including for Nothing and "".
    ''' </summary>
    Public Function Ctrl_Carattere(a) As Integer
        Try
            If IsNothing(a) Then
                Ctrl_Carattere = 1
                Exit Function
            End If
            If Len(a) = 0 Then
                Ctrl_Carattere = 1
                Exit Function
            End If
            Dim Carattere As Integer
            Carattere = Asc(a)
            If Carattere >= 48 And Carattere <= 57 Then
                Ctrl_Carattere = 0
                Exit Function
            End If
            If Carattere >= 65 And Carattere <= 90 Then
                Ctrl_Carattere = 0
                Exit Function
            End If
            If Carattere >= 97 And Carattere <= 122 Then
                Ctrl_Carattere = 0
                Exit Function
            End If
            Ctrl_Carattere = 1
        Catch e As ApplicationException
            WriteToFile(Now.ToString & " - Errore funzione " & System.Reflection.MethodBase.GetCurrentMethod().ToString & ": " & e.Message & vbCrLf, LogFile)
        End Try
    End Function
#End Region

#Region "SqlClient"
    ''' <summary>
    ''' Runs the query on the shared dbConnection with a default 30-second timeout and hands back an
    ''' open reader that the caller must close, as DSumQ does. On failure it logs and returns
    ''' Nothing.
    ''' </summary>
    Public Function GetReaderFromSQL(SQLScript As String, Optional pTimeOutCommand As Int32 = 30) As SqlClient.SqlDataReader
        Dim dbSelectCom As New SqlClient.SqlCommand()
        Dim dbDataAdapter As New SqlClient.SqlDataAdapter()
        Try
            dbSelectCom.Connection = dbConnection
            dbSelectCom.CommandType = CommandType.Text
            dbSelectCom.CommandTimeout = pTimeOutCommand
            dbSelectCom.CommandText = SQLScript
            dbDataAdapter.SelectCommand = dbSelectCom
            GetReaderFromSQL = dbDataAdapter.SelectCommand.ExecuteReader
            dbSelectCom.Dispose()
            dbDataAdapter.Dispose()
            dbSelectCom = Nothing
            dbDataAdapter = Nothing
        Catch e As Exception
            WriteToFile(Now.ToString & " - Errore funzione " & System.Reflection.MethodBase.GetCurrentMethod().ToString & ": " & e.Message & vbCrLf, LogFile)
        End Try
    End Function

    ''' <summary>
    ''' Returns ExecuteNonQuery's affected-row count. Unlike the reader helpers, it logs and then
    ''' rethrows, so callers see the failure.
    ''' </summary>
    Public Function RunCommandFromSQL(SQLScript As String, Optional pTimeOutCommand As Int32 = 30) As Int32
        Dim dbCom As New SqlClient.SqlCommand()
        Dim intTmp As Int32
        Try
            dbCom.Connection = dbConnection
            dbCom.CommandType = CommandType.Text
            dbCom.CommandText = SQLScript
            dbCom.CommandTimeout = pTimeOutCommand
            intTmp = dbCom.ExecuteNonQuery()
            dbCom.Dispose()
            dbCom = Nothing
            Return intTmp
        Catch e As Exception
            WriteToFile(Now.ToString & " - Errore funzione " & System.Reflection.MethodBase.GetCurrentMethod().ToString & ": " & e.Message & vbCrLf, LogFile)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Same as the single-connection overload, but runs on the connection passed in, which shadows
    ''' the module-level dbConnection inside this function.
    ''' </summary>
    Public Function GetReaderFromSQL(ByRef dbConnection As SqlClient.SqlConnection,
                                     SQLScript As String,
                                     Optional ByVal pObjTrans As SqlClient.SqlTransaction = Nothing,
                                     Optional pTimeOutCommand As Int32 = 30) As SqlClient.SqlDataReader
        Dim dbSelectCom As New SqlClient.SqlCommand()
        Dim dbDataAdapter As New SqlClient.SqlDataAdapter()
        Try
            dbSelectCom.Connection = dbConnection
            dbSelectCom.CommandType = CommandType.Text
            dbSelectCom.CommandTimeout = pTimeOutCommand
            dbSelectCom.CommandText = SQLScript
            dbDataAdapter.SelectCommand = dbSelectCom
            GetReaderFromSQL = dbDataAdapter.SelectCommand.ExecuteReader
            dbSelectCom.Dispose()
            dbDataAdapter.Dispose()
            dbSelectCom = Nothing
            dbDataAdapter = Nothing
        Catch e As Exception
            WriteToFile(Now.ToString & " - Errore funzione " & System.Reflection.MethodBase.GetCurrentMethod().ToString & ": " & e.Message & vbCrLf, LogFile)
        End Try
    End Function
#End Region

#Region "TimeBW"
    ''' <summary>
    ''' Puts the time of day on the same base date as Ora_SqlG and parses it back with CDate, so
    ''' every result shares one date part. OrarioTmp is ByVal, so the caller's value is untouched.
    ''' For example, 08:30:00 becomes 1900-01-01 08:30:00 when Versione_Aldelix is "7".
    ''' </summary>
    Public Function TimeBW(OrarioTmp As Object) As Object
        If Versione_Aldelix = "7" Then
            OrarioTmp = "1900-1-1 " & Format(OrarioTmp, "HH") & ":" & Format(OrarioTmp, "mm") & ":" & Format(OrarioTmp, "ss")
        Else
            OrarioTmp = "1899-12-30 " & Format(OrarioTmp, "HH") & ":" & Format(OrarioTmp, "mm") & ":" & Format(OrarioTmp, "ss")
        End If
        Dim orario As Date = CDate(OrarioTmp)
        Return orario
    End Function
#End Region

#Region "Email"
    Public Function ValidateEmail(strCheck As String) As Boolean
        Try
            Dim aMailAddress As New System.Net.Mail.MailAddress(strCheck)
        Catch
            Return False
        End Try
        Return True
    End Function
#End Region

#Region "SHA1"
    ''' <summary>
    ''' Encoding.ASCII turns each non-ASCII character into "?" before hashing, so different accented
    ''' strings can share a hash. The result is 40 lowercase hex characters, two per hash byte.
    ''' Nothing input throws here uncaught.
    ''' </summary>
    Public Function getSHA1Hash(ByVal strToHash As String) As String
        Dim sha1Obj As New System.Security.Cryptography.SHA1CryptoServiceProvider
        Dim bytesToHash() As Byte = System.Text.Encoding.ASCII.GetBytes(strToHash)
        bytesToHash = sha1Obj.ComputeHash(bytesToHash)
        Dim strResult As String = ""
        For Each b As Byte In bytesToHash
            strResult += b.ToString("x2")
        Next
        Return strResult
    End Function
#End Region

End Module
