' Reads the mailing selection from wTmp_Mailing over the shared dbConnection, filters it, and
' hands it on as delimited strings. Small SQL helpers and a reversible character cipher sit
' alongside. GetMailingCustomers empties wTmp_ModPrezzi, then picks either confirmed rows or, for
' automatic sends, the rows of the current task and communication. It also sets the module-wide
' MainIdAudience, MainSubject and MainTemplateID. SetMailingCustomers writes each resulting string
' into wTmp_Sospesi_Oggi_SQL, while MarkMailingCustomers sets the Conferma flag that the manual
' selection filters on. Errors go to GenerateErrorLog and come back as Nothing, False or 0, except
' in RunCommandFromSQL, which lets them propagate.
Imports System.Data.SqlClient

Module AldelixMailing

    ''' <summary>
    ''' Restituisce i dati dei clienti confermati per il mailing da portare su Mailchimp
    ''' </summary>
    ''' <returns>Elenco dei clienti caricato dalla query di selezione del mailing</returns>
    Public Function GetMailingCustomers() As List(Of String)
        ' Declared outside the Try so the Catch can still close the reader.
        Dim localDataReader As SqlDataReader = Nothing
        Try
            Dim localLista As New List(Of String)
            Dim localNome As String = Nothing
            Dim localEmail As String = Nothing
            Dim localCognome As String = Nothing
            Dim localCodice_Cliente As String = Nothing

            Dim localDataAdapter As New SqlDataAdapter
            Dim localSelectCommand As New SqlCommand
            Dim localSQL As String = Nothing

            localSelectCommand.Connection = dbConnection
            localSelectCommand.CommandType = CommandType.Text

            ' Emptied on every call, before the loop checks each email against this table.
            RunCommandFromSQL("DELETE FROM wTmp_ModPrezzi")

            localSQL = "SELECT IDK,Codice_Cliente,Nome,Cognome, Email,Oggetto_Messaggio,ID_Modello,ID_Audience " &
                       "FROM wTmp_Mailing " &
                       "WHERE Conferma <> 0 AND ISNULL(Email,'')<>''"

            '20170829 - In caso di invio automatico non utilizzo Conferma e prendo quelli del task corrente
            If IsAutomaticSend Then
                localSQL = "SELECT IDK,Codice_Cliente,Nome,Cognome, Email,Oggetto_Messaggio,ID_Modello,ID_Audience " &
                           "FROM wTmp_Mailing " &
                           "WHERE ID_Task=" & ID_Task & " AND Cd_Comunicazione=" & Cd_Comunicazione & " AND ISNULL(Email,'')<>''"
            End If

            localSelectCommand.CommandText = localSQL
            localDataAdapter.SelectCommand = localSelectCommand
            localDataReader = localDataAdapter.SelectCommand.ExecuteReader

            Do While localDataReader.Read

                ' Indexes follow the SELECT order: 0 IDK, 1 Codice_Cliente, 2 Nome, 3 Cognome, 4
                ' Email, 5 Oggetto_Messaggio, 6 ID_Modello, 7 ID_Audience. A null becomes Nothing,
                ' which later concatenates as empty text.
                localCodice_Cliente = IIf(IsDBNull(localDataReader(1)), Nothing, localDataReader(1))
                localCognome = IIf(IsDBNull(localDataReader(3)), Nothing, localDataReader(3))
                localNome = IIf(IsDBNull(localDataReader(2)), Nothing, localDataReader(2))
                ' Read without a DBNull check because both queries exclude null or empty emails.
                localEmail = localDataReader(4)

                ' A row is listed only when CheckEmail accepts the address and wTmp_ModPrezzi has
                ' no Descrizione equal to it. Quotes are doubled for the literal, so x'y@z becomes
                ' 'x''y@z'. DCount returns 0 on failure, so a failed count lets the address
                ' through.
                If CheckEmail(localEmail) = True _
                AndAlso DCount("Descrizione", "wTmp_ModPrezzi", "Descrizione='" & Replace(localEmail, "'", "''") & "'", dbConnection.ConnectionString) = 0 Then
                    ' Entry format is IDK<>Codice_Cliente<>Nome<>Cognome<>Email. For example, IDK
                    ' 12 with a null Cognome gives "12<>C1<>N<><>addr".
                    localLista.Add(localDataReader(0) & "<>" & localCodice_Cliente & "<>" & localNome & "<>" & localCognome & "<>" & localEmail)
                    '20171206
                    RunCommandFromSQL("INSERT INTO wTmp_ModPrezzi_SQL(Codice,Descrizione) " &
                                      "VALUES ('" &
                                      Replace(localCodice_Cliente, "'", "''") & "','" &
                                      Replace(localEmail, "'", "''") & "')")
                End If
                ' Set on every row, filtered or not, so after the loop these globals hold the last
                ' row's values. The template ID falls back to 0 instead of Nothing.
                MainIdAudience = IIf(IsDBNull(localDataReader(7)), Nothing, localDataReader(7))
                MainSubject = IIf(IsDBNull(localDataReader(5)), Nothing, localDataReader(5))
                MainTemplateID = IIf(IsDBNull(localDataReader(6)), 0, localDataReader(6))
            Loop

            localDataReader.Close()
            localDataReader = Nothing

            GetMailingCustomers = localLista

        Catch ex As Exception
            ' Callers get Nothing here, not an empty list.
            GetMailingCustomers = Nothing
            If localDataReader IsNot Nothing Then localDataReader.Close()
            Call GenerateErrorLog(ex, False, False)
        End Try
    End Function
    Public Function SetMailingCustomers(ByVal pElencoMailing As List(Of String)) As Boolean
        Dim returnBool As Boolean = False

        Try
            ' If GetMailingCustomers returns Nothing, the Count call throws, and the Catch returns
            ' False.
            pElencoMailing = GetMailingCustomers()
            If pElencoMailing.Count > 0 Then

                For Each local As String In pElencoMailing
                    ' The whole delimited entry is stored as Codice_Cliente, with Utilita3 fixed
                    ' at 1.
                    RunCommandFromSQL("INSERT INTO wTmp_Sospesi_Oggi_SQL (Codice_Cliente, Utilita3) " &
                                      "VALUES ('" &
                                      Replace(local, "'", "''") & "',1)")
                Next

            End If
            ' True also when the selection is empty.
            returnBool = True
        Catch ex As Exception
            returnBool = False
            Call GenerateErrorLog(ex, False, False)
        Finally
            SetMailingCustomers = returnBool
        End Try
    End Function

    ''' <summary>
    ''' Runs on the shared dbConnection, which must already be open, and returns the row count from
    ''' ExecuteNonQuery. There is no Try, so failures reach the caller; inside GetMailingCustomers
    ''' they end in its Catch.
    ''' </summary>
    Public Function RunCommandFromSQL(ByVal SQLScript As String, Optional pObjTrans As SqlTransaction = Nothing, Optional ByVal pTimeOutCommand As Integer = 30) As Integer
        '-----------------------------------------------------------------------
        ' Name:         RunCommandFromSQL
        ' Module:       Common Module
        ' Purpose:      Runs any SQL Script
        ' Arguments:    T-SQL Script
        ' Revision:     20150824
        '-----------------------------------------------------------------------
        Dim localSQLCommand As New SqlCommand

        localSQLCommand.Connection = dbConnection

        localSQLCommand.CommandType = CommandType.Text
        localSQLCommand.CommandText = SQLScript
        ' The command joins a transaction only when one is passed.
        If Not IsNothing(pObjTrans) Then
            localSQLCommand.Transaction = pObjTrans
        End If
        localSQLCommand.CommandTimeout = pTimeOutCommand '20170914 - Se non specificato è 30 secondi
        Dim Retval As Integer = localSQLCommand.ExecuteNonQuery     '20170914

        localSQLCommand.Dispose()
        localSQLCommand = Nothing

        RunCommandFromSQL = Retval

    End Function
    ''' <summary>
    ''' Builds SELECT pCol FROM pTab WHERE pWhere and returns the first column of the first row.
    ''' This is Nothing when no row matches and DBNull when the value is null; on error it logs and
    ''' returns Nothing.
    ''' </summary>
    Public Function DLookUp(ByVal pCol As String, ByVal pTab As String, ByVal pWhere As String) As Object
        Try
            Dim returnObject As Object
            Dim localRes As New List(Of String)

            Dim localDataAdapter As New SqlDataAdapter
            Dim localSelectCommand As New SqlCommand
            Dim localSQL As String = Nothing

            localSelectCommand.Connection = dbConnection
            localSelectCommand.CommandType = CommandType.Text

            localSQL = "SELECT " & pCol & " " &
                              "FROM " & pTab & " " &
                              "WHERE " & pWhere

            localSelectCommand.CommandText = localSQL

            localDataAdapter.SelectCommand = localSelectCommand

            returnObject = localDataAdapter.SelectCommand.ExecuteScalar

            DLookUp = returnObject

        Catch ex As Exception
            DLookUp = Nothing
            Call GenerateErrorLog(ex, False, False)
        End Try
    End Function
    ''' <summary>
    ''' Transforms each character on its own. At odd positions it adds pNumber, at even positions it
    ''' subtracts it, and it then XORs with 10 - pNumber. With pNumber 3, "A" (65) at position 1
    ''' becomes 68, and 68 Xor 7 = 67, which is "C". An empty input returns Nothing.
    ''' </summary>
    Public Function EncryptString_ACCESS(ByVal pNumber As Byte, ByVal pDecryptedString As String) As String
        Dim returnString As String = Nothing
        Dim localI As Integer = 1
        Dim localJ As Integer = 0

        Do Until localI = Len(pDecryptedString) + 1
            localJ = Asc(Mid(pDecryptedString, localI, 1))
            If localI Mod 2 = 0 Then
                localJ -= pNumber
            Else
                localJ += pNumber
            End If
            localJ = localJ Xor (10 - pNumber)
            returnString = returnString & Chr(localJ)
            localI += 1
        Loop

        EncryptString_ACCESS = returnString
    End Function
    ''' <summary>
    ''' Reverses EncryptString_ACCESS by undoing the XOR first, then the shift with the opposite
    ''' sign. With pNumber 3, "C" (67) at position 1 gives 67 Xor 7 = 68, minus 3 = 65, which is
    ''' "A". Swapping the two steps would not restore the input.
    ''' </summary>
    Public Function DecryptString_ACCESS(ByVal pNumber As Byte, ByVal pEncryptedString As String) As String
        Dim returnString As String = Nothing
        Dim localI As Integer = 1
        Dim localJ As Integer = 0

        Do Until localI = Len(pEncryptedString) + 1
            localJ = Asc(Mid(pEncryptedString, localI, 1))
            localJ = localJ Xor (10 - pNumber)
            If localI Mod 2 = 0 Then
                localJ += pNumber
            Else
                localJ -= pNumber
            End If
            returnString = returnString & Chr(localJ)
            localI += 1
        Loop

        DecryptString_ACCESS = returnString
    End Function
    ''' <summary>
    ''' Counts over its own connection built from ConnStr, separate from dbConnection. On error it
    ''' logs with the first flag True and returns 0.
    ''' </summary>
    Private Function DCount(ByVal col As String, _
                            ByVal tab As String, _
                            ByVal where As String, _
                            ByVal ConnStr As String) As Integer
        'http://support.microsoft.com/kb/304295/it
        Try
            ' An empty filter counts every row, an empty table name returns 0 without querying,
            ' and an empty column counts with *.
            If where = String.Empty Then where = "1 = 1"
            If tab = String.Empty Then
                Return 0
            End If
            If col = String.Empty Then col = "*"

            Using conn As New SqlConnection(ConnStr)
            Dim cmd As New SqlCommand("select count(" & col & ") " & _
                                      "from " & tab & " where " & where, conn)
            conn.Open()
            DCount = cmd.ExecuteScalar()
            conn.Close()
            cmd.Dispose()
            End Using
        Catch ex As Exception
            GenerateErrorLog(ex, True, False)
            DCount = 0
        End Try
    End Function

    Public Function MarkMailingCustomers(ByVal pEmail As String, Optional pOn As Boolean = True) As Boolean
        Dim returnBool As Boolean = False
        Dim localSQL As String = Nothing
        ' CInt(True) is -1 in Visual Basic, so Abs turns True into 1 and False into 0.
        Dim localConferma As Integer = Math.Abs(CInt(pOn))
        Try

            ' A blank email leaves out the WHERE, so every row of wTmp_Mailing gets the same
            ' Conferma value.
            If IsNullOrWhiteSpaceOrEmpty(pEmail) Then
                localSQL = "UPDATE wTmp_Mailing " & _
                                  "SET Conferma=" & localConferma

            Else
                localSQL = "UPDATE wTmp_Mailing " & _
                                  "SET Conferma=" & localConferma & " " & _
                           "WHERE Email='" & Replace(pEmail, "'", "''") & "'"
            End If
            RunCommandFromSQL(localSQL)
            returnBool = True
        Catch ex As Exception
            returnBool = False
            Call GenerateErrorLog(ex, False, False)
        Finally
            MarkMailingCustomers = returnBool
        End Try

    End Function

End Module
