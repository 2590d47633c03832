' Rounds comma-decimal amounts, expands package and article bills into a per-customer work table,
' and sends SMS messages through an HTTP gateway, as private helpers of clsWebClass. The two
' expansion functions call themselves once for each child group and share the class-level depth
' counters Livello and Livello_p with every nested call. All three functions open the shared
' connection cnGlob if it is closed. On an exception each one sets TuttoOK to False, stores the
' message in MsgErrore and writes a log line before returning.
Imports System.Security.Cryptography
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Web.Script.Serialization
Imports System.Linq
Imports System.Xml.Linq
Imports System.Xml.XPath
Imports System.ServiceModel.Description

Partial Public Class clsWebClass

    ''' <summary>
    ''' Rounds a string amount with a comma decimal separator to two decimals, half away from zero.
    ''' Amounts with at most two decimals, or with no comma, are converted unchanged.
    ''' </summary>
    Private Function Conversione_Euro_Dett(ByRef Valore) As Double
        Dim NomeFunzione As String = "Conversione_Euro_Dett"
        Dim Valore_Con As String
        Dim Tipo As Integer
        Dim Virgola As Integer
        Dim Valore1 As Int16

        Try
            ' An empty or null input returns 0 without any conversion.
            If Nullo_Vuoto(Valore) Then
                Conversione_Euro_Dett = 0
                Exit Function
            End If

            Valore_Con = CType(Valore, String)
            ' InStr is 1-based, so Virgola is the comma's position, or 0 when there is none.
            Virgola = InStr(1, Valore_Con, ",")

            If Virgola = 0 Then
                Conversione_Euro_Dett = CType(Valore_Con, Double)
            ElseIf Len(Valore_Con) - Virgola <= 2 Then
                ' Tipo is never assigned in this function, so it holds 0 here and the Double
                ' conversion is used.
                If Tipo = 1 Then
                    Conversione_Euro_Dett = CType(Valore_Con, Integer)
                Else
                    Conversione_Euro_Dett = CType(Valore_Con, Double)
                End If
            Else
                ' Example: "12,345" gives Virgola = 3, so the third decimal is "5"; Left(…, 5) =
                ' "12,34", and with a comma-decimal culture 12.34 + 0.01 = 12.35. For "-1,235" the
                ' sign of the value makes it -1.23 - 0.01 = -1.24.
                If Tipo = 0 Then 'solo euro
                    Valore1 = CType(Mid(Valore_Con, Virgola + 3, 1), Int16)

                    If Valore1 < 5 Then
                        Conversione_Euro_Dett = CType(Left(Valore_Con, Virgola + 2), Double)
                    Else
                        Conversione_Euro_Dett = CType((Left(Valore_Con, Virgola + 2)), Double) + 0.01 * Math.Sign(CDbl(Valore))
                    End If
                Else
                    ' Rounds to a whole or half unit using the first two decimals: "7,456" reads
                    ' 45, which falls in 10–59, so the result is 7 + 0.5 = 7.5.
                    Valore1 = CType(Mid(Valore_Con, Virgola + 1, 2), Int16)

                    If Valore1 < 10 Then
                        Conversione_Euro_Dett = CType(Left(Valore_Con, Virgola - 1), Double)
                    ElseIf (Valore1 >= 10 And Valore1 < 60) Then
                        Conversione_Euro_Dett = CType(Left(Valore_Con, Virgola - 1), Double) + 0.5
                    Else
                        Conversione_Euro_Dett = CType((Left(Valore_Con, Virgola - 1)), Double) + 1
                    End If
                End If
            End If

        Catch ex As Exception
            ' Any conversion failure, such as non-numeric text, is logged and yields 0.
            TuttoOK = False
            MsgErrore = ex.Message.ToString
            Dim strMsgErr As String = "Funzione: " & NomeFunzione & " " & "Numero errore: " & Err.Number & " " & "Messaggio errore: " & MsgErrore
            WriteLog(strMsgErr)
            Conversione_Euro_Dett = 0
        End Try
    End Function

    ''' <summary>
    ''' Recursively writes the component tree of Articolo into wTmp_DistinteWeb_SQL, tagged with
    ''' Radice and Cliente. Packages and multi-packages are inserted as plain rows, and only
    ''' children found in Tabella_Gruppi are expanded further. Returns 1 on success and 0 on error
    ''' or for a childless item at depth zero.
    ''' </summary>
    Private Function Esplosione_Gruppi_Pacchetti(ByRef Radice, ByRef Articolo, ByRef Cliente)
        Dim NomeFunzione As String = "Esplosione_Gruppi_Pacchetti"
        Dim rs As SqlClient.SqlDataReader
        Dim sSQL As String
        Dim Art As String
        Dim prodotto_figlioF As Object
        Dim prodotto_figlioP As String

        Try
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' Both counters go up on entry and come down on every exit that returns 1, so nested
            ' calls write their own depth into Livello_figlio and Livello_padre.
            Livello = Livello + 1
            Livello_p = Livello_p + 1


            ' When the incremented Livello_p is 0, a childless item returns 0 with nothing
            ' written. At deeper levels the row the caller just inserted is flagged as a leaf.
            If DCountQ("*", "Distinte_Pacchetti", "Codice_Padre=" & CChrQ(Articolo), 0) = 0 Then
                If Livello_p = 0 Then
                    Esplosione_Gruppi_Pacchetti = 0
                    Exit Function
                Else
                    ' Matches every row for this child code and customer, not only those under the
                    ' current root.
                    sSQL = "UPDATE wTmp_DistinteWeb_SQL " & " " & _
                           "SET Foglia = -1 " & " " & _
                           "WHERE Cd_figlio=" & CChrQ(Articolo) & " AND Codice_Cliente=" & CChrQ(Cliente)
                    RunCommandFromSQL(sSQL)

                    Livello = Livello - 1
                    Livello_p = Livello_p - 1
                    Esplosione_Gruppi_Pacchetti = 1
                    Exit Function
                End If
            End If

            ' Direct children that are packages are written with Fatto = 0 at the current levels
            ' and are not expanded.
            sSQL = "INSERT INTO wTmp_DistinteWeb_SQL (Cd_Radice, Cd_Padre, Cd_Figlio, Livello_figlio, Livello_padre, Prodotto_figlio, Fatto, Codice_Cliente) " & " " & _
                   "SELECT " & CChrQ(Radice) & ", " & CChrQ(Articolo) & ", Distinte_Pacchetti.Codice_Figlio, " & Num_SqlQ(Livello) & ", " & Num_SqlQ(Livello_p) & ", Anagrafica_Pacchetti.Descrizione, 0, " & CChrQ(Cliente) & " " & _
                   "FROM Distinte_Pacchetti INNER JOIN Anagrafica_Pacchetti ON Distinte_Pacchetti.Codice_Figlio = Anagrafica_Pacchetti.Codice_Pacchetto " & _
                   " WHERE (Distinte_Pacchetti.Codice_Padre = " & CChrQ(Articolo) & ") " & " " & _
                   " ORDER BY Anagrafica_Pacchetti.Descrizione"
            RunCommandFromSQL(sSQL)

            ' The same insert for children found among the multi-packages.
            sSQL = "INSERT INTO wTmp_DistinteWeb_SQL (Cd_Radice, Cd_Padre, Cd_Figlio, Livello_figlio, Livello_padre, Prodotto_figlio, Fatto, Codice_Cliente) " & " " & _
                   "SELECT " & CChrQ(Radice) & ", " & CChrQ(Articolo) & ", Distinte_Pacchetti.Codice_Figlio, " & Num_SqlQ(Livello) & ", " & Num_SqlQ(Livello_p) & ", Anagrafica_Pacchetti_Multipli.Descrizione, 0, " & CChrQ(Cliente) & " " & _
                   "FROM Distinte_Pacchetti INNER JOIN Anagrafica_Pacchetti_Multipli ON Distinte_Pacchetti.Codice_Figlio = Anagrafica_Pacchetti_Multipli.Codice_PacchettoM " & _
                   " WHERE (Distinte_Pacchetti.Codice_Padre = " & CChrQ(Articolo) & ") " & " " & _
                   " ORDER BY Anagrafica_Pacchetti_Multipli.Descrizione"
            RunCommandFromSQL(sSQL)

            ' Only children that are groups are read back and expanded. They are ordered by code,
            ' while the inserts above are ordered by description.
            sSQL = "SELECT Tabella_Gruppi.DesGruppo AS Descrizione,Distinte_Pacchetti.Codice_Padre,Distinte_Pacchetti.Codice_Figlio " & " " & _
                   " FROM Distinte_Pacchetti INNER JOIN Tabella_Gruppi ON Distinte_Pacchetti.Codice_Figlio = Tabella_Gruppi.Codice " & _
                   " WHERE (Distinte_Pacchetti.Codice_Padre = " & CChrQ(Articolo) & ")" & _
                   " ORDER BY Distinte_Pacchetti.Codice_Figlio"
            rs = GetReaderFromSQL(sSQL)

            If rs.HasRows Then
                Do While rs.Read()
                    Art = rs("Codice_Figlio")
                    prodotto_figlioP = rs("Codice_Padre")
                    prodotto_figlioF = rs("Descrizione")

                    ' Writes the group row with its group description before descending, so a
                    ' childless group can find this row when it sets Foglia.
                    sSQL = "INSERT INTO wTmp_DistinteWeb_SQL (Cd_Radice, Cd_Padre, Cd_Figlio, Livello_figlio, Livello_padre, Prodotto_figlio, Codice_Cliente) " & " " & _
                           "VALUES (" & CChrQ(Radice) & ", " & CChrQ(Articolo) & ", " & CChrQ(Art) & ", " & Livello & ", " & Livello_p & ", " & CChrQ(prodotto_figlioF) & ", " & CChrQ(Cliente) & ")"
                    RunCommandFromSQL(sSQL)

                    ' The result is kept in Ritorno and not checked. The nested call restores
                    ' Livello and Livello_p before the loop moves to the next group.
                    Ritorno = Esplosione_Gruppi_Pacchetti(Radice, Art, Cliente)
                Loop
            Else
                ' With no group children, a closing row with a Null child and Fatto = 1 is written
                ' at this level.
                sSQL = "INSERT INTO wTmp_DistinteWeb_SQL (Cd_Radice, Cd_Padre, Cd_Figlio, Livello_figlio, Livello_padre, Prodotto_figlio, Fatto, Codice_Cliente) " & " " & _
                       "VALUES (" & CChrQ(Radice) & ", " & CChrQ(Articolo) & ", Null, " & Livello & ", " & Livello_p & ", Null, 1, " & CChrQ(Cliente) & ")"
                RunCommandFromSQL(sSQL)
            End If
            rs.Close()

            Livello = Livello - 1
            Livello_p = Livello_p - 1
            Esplosione_Gruppi_Pacchetti = 1

        Catch ex As Exception
            TuttoOK = False
            MsgErrore = ex.Message.ToString
            Dim strMsgErr As String = "Funzione: " & NomeFunzione & " " & "Numero errore: " & Err.Number & " " & "Messaggio errore: " & MsgErrore
            WriteLog(strMsgErr)
            ' An exception ends this call with 0. The depth counters are not decremented on this
            ' path.
            Esplosione_Gruppi_Pacchetti = 0
        Finally
            rs = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same recursive expansion over Distinte_Articoli. It has a single insert for plain articles
    ''' from Anagrafica_Articoli, and groups come from Tabella_Gruppi_Articoli. The return values
    ''' and leaf flagging follow the package version.
    ''' </summary>
    Private Function Esplosione_Gruppi_Articoli(ByRef Radice, ByRef Articolo, ByRef Cliente)
        Dim NomeFunzione As String = "Esplosione_Gruppi_Articoli"
        Dim rs As SqlClient.SqlDataReader
        Dim sSQL As String
        Dim Art As String
        Dim prodotto_figlioF As Object
        Dim prodotto_figlioP As String

        Try
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            Livello = Livello + 1
            Livello_p = Livello_p + 1


            If DCountQ("*", "Distinte_Articoli", "Codice_Padre=" & CChrQ(Articolo), 0) = 0 Then
                If Livello_p = 0 Then
                    Esplosione_Gruppi_Articoli = 0
                    Exit Function
                Else
                    sSQL = "UPDATE wTmp_DistinteWeb_SQL " & " " & _
                           "SET Foglia = -1 " & " " & _
                           "WHERE Cd_figlio=" & CChrQ(Articolo) & " AND Codice_Cliente=" & CChrQ(Cliente)
                    RunCommandFromSQL(sSQL)

                    Livello = Livello - 1
                    Livello_p = Livello_p - 1
                    Esplosione_Gruppi_Articoli = 1
                    Exit Function
                End If
            End If

            sSQL = "INSERT INTO wTmp_DistinteWeb_SQL (Cd_Radice, Cd_Padre, Cd_Figlio, Livello_figlio, Livello_padre, Prodotto_figlio, Fatto, Codice_Cliente) " & " " & _
                   "SELECT " & CChrQ(Radice) & ", " & CChrQ(Articolo) & ", Distinte_Articoli.Codice_Figlio, " & Num_SqlQ(Livello) & ", " & Num_SqlQ(Livello_p) & ", Anagrafica_Articoli.Descrizione, 0, " & CChrQ(Cliente) & " " & _
                   "FROM Distinte_Articoli INNER JOIN Anagrafica_Articoli ON Distinte_Articoli.Codice_Figlio = Anagrafica_Articoli.Codice_Articolo " & _
                   " WHERE (Distinte_Articoli.Codice_Padre = " & CChrQ(Articolo) & ") " & " " & _
                   " ORDER BY Anagrafica_Articoli.Descrizione"
            RunCommandFromSQL(sSQL)

            sSQL = "SELECT Tabella_Gruppi_Articoli.DesGruppo AS Descrizione,Distinte_Articoli.Codice_Padre,Distinte_Articoli.Codice_Figlio " & " " & _
                   " FROM Distinte_Articoli INNER JOIN Tabella_Gruppi_Articoli ON Distinte_Articoli.Codice_Figlio = Tabella_Gruppi_Articoli.Codice " & _
                   " WHERE (Distinte_Articoli.Codice_Padre = " & CChrQ(Articolo) & ")" & _
                   " ORDER BY Distinte_Articoli.Codice_Figlio"
            rs = GetReaderFromSQL(sSQL)

            If rs.HasRows Then
                Do While rs.Read()
                    Art = rs("Codice_Figlio")
                    prodotto_figlioP = rs("Codice_Padre")
                    prodotto_figlioF = rs("Descrizione")

                    sSQL = "INSERT INTO wTmp_DistinteWeb_SQL (Cd_Radice, Cd_Padre, Cd_Figlio, Livello_figlio, Livello_padre, Prodotto_figlio, Codice_Cliente) " & " " & _
                           "VALUES (" & CChrQ(Radice) & ", " & CChrQ(Articolo) & ", " & CChrQ(Art) & ", " & Livello & ", " & Livello_p & ", " & CChrQ(prodotto_figlioF) & ", " & CChrQ(Cliente) & ")"
                    RunCommandFromSQL(sSQL)

                    ' Recurses into each article group; Ritorno is overwritten and not inspected.
                    Ritorno = Esplosione_Gruppi_Articoli(Radice, Art, Cliente)
                Loop
            Else
                sSQL = "INSERT INTO wTmp_DistinteWeb_SQL (Cd_Radice, Cd_Padre, Cd_Figlio, Livello_figlio, Livello_padre, Prodotto_figlio, Fatto, Codice_Cliente) " & " " & _
                       "VALUES (" & CChrQ(Radice) & ", " & CChrQ(Articolo) & ", Null, " & Livello & ", " & Livello_p & ", Null, 1, " & CChrQ(Cliente) & ")"
                RunCommandFromSQL(sSQL)
            End If
            rs.Close()

            Livello = Livello - 1
            Livello_p = Livello_p - 1
            Esplosione_Gruppi_Articoli = 1

        Catch ex As Exception
            TuttoOK = False
            MsgErrore = ex.Message.ToString
            Dim strMsgErr As String = "Funzione: " & NomeFunzione & " " & "Numero errore: " & Err.Number & " " & "Messaggio errore: " & MsgErrore
            WriteLog(strMsgErr)
            Esplosione_Gruppi_Articoli = 0
        Finally
            rs = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sends one SMS through the gateway and, on success, records it in Clienti_Mailing and adjusts
    ''' the counters in Impostazioni_Funzionamento. The result is TuttoOK as it stands when Finally
    ''' runs.
    ''' </summary>
    Private Function Invia_SMS(ByRef SMS_User As String, ByRef SMS_PWD As String, ByRef SMS_Mittente As String, ByRef TestoSMS As String, ByRef Cellulare As String, ByRef Codice_Cliente As String)
        Dim NomeFunzione As String = "Invia_SMS"
        Dim sSQL As String
        Dim prefisso As String
        Dim Cell As Object
        Dim numerocellulare As String
        Dim SMS_Tipologia As String
        Dim MessStringaCons As String
        Dim rc As Int16
        Dim codiceorder_ID As String
        Dim Error_No As String
        Dim Error_Desc As String

        Try
            TuttoOK = 1
            Dim Numberdic As String
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' A non-empty number is normalised by CheckCellulare, and an empty result aborts. An
            ' empty number skips this check and carries on.
            If Not Nullo_Vuoto(Cellulare) Then
                Cellulare = CheckCellulare(Cellulare)
                If Nullo_Vuoto(Cellulare) Then
                    ' Jumps to the label at the end of the Try block. The Catch does not run, so
                    ' nothing is logged and Finally returns TuttoOK as set at entry.
                    GoTo ErrHandler
                End If
            End If

            ' No SMS is attempted when the reported credit is zero or less.
            If VerificaCreditoSMS(SMS_User, SMS_PWD) <= 0 Then
                GoTo ErrHandler
            End If

            ' Keeps the first three characters and drops the fourth if it is not a digit. "+39
            ' 3331234567" becomes "+393331234567", while "+393331234567" passes unchanged.
            prefisso = Mid(Cellulare, 4, 1)
            Numberdic = Left(Cellulare, 3)
            If IsNumeric(prefisso) Then
                Cell = Mid(Cellulare, 4, Len(Cellulare))
            Else
                Cell = Mid(Cellulare, 5, Len(Cellulare))
            End If

            numerocellulare = CType(Numberdic & Cell, String)
            SMS_Tipologia = "GP"

            Dim xmlHTTP
            Dim METODO As String = URLEncode(TestoSMS)
            xmlHTTP = CreateObject("MSXML2.ServerXMLHTTP")
            ' The gateway base URL comes from appSettings "smsGatewayUrl". Only the message text
            ' goes through URLEncode; login, password, recipient and sender are concatenated as
            ' they are.
            Dim newURL As String = System.Configuration.ConfigurationManager.AppSettings("smsGatewayUrl") & "/SENDSMS?login=" & SMS_User & "&password=" & SMS_PWD & "&message_type=" & SMS_Tipologia & "&recipient=" & numerocellulare & "&message=" & METODO & "&sender=" & SMS_Mittente
            xmlHTTP.Open("GET", newURL)
            xmlHTTP.setRequestHeader("Content-Type", "application/x-www-form-urlencoded")
            xmlHTTP.Send("")

            ' After a one-unit pause, waitForResponse is called until ReadyState reaches 4, which
            ' MSXML uses for a completed request.
            Ritorno = Attendi(1)
            While xmlHTTP.ReadyState <> 4
                xmlHTTP.waitForResponse(60)
            End While

            ' An empty response leaves rc at 0, so nothing is recorded.
            If Nullo_Vuoto(xmlHTTP.ResponseText) Then
                rc = 0
            Else
                If Not Nullo_Vuoto(xmlHTTP.ResponseText) Then
                    MessStringaCons = xmlHTTP.ResponseText
                    ' ElaboraRispostaSMS parses the gateway text; a result of 0 or less is logged
                    ' with the error number and description from the response. The codiceorder_ID
                    ' passed here is what gets stored as Order_ID.
                    rc = ElaboraRispostaSMS(2, MessStringaCons, Error_No, Error_Desc, codiceorder_ID)
                    If rc <= 0 Then
                        Dim strMsgErr As String = "Funzione: " & NomeFunzione & " " & "Numero errore: " & Error_No & " " & "Messaggio errore: " & Error_Desc
                        WriteLog(strMsgErr)
                    End If
                End If
            End If

            xmlHTTP = Nothing

            If rc > 0 Then
                ' Logs the sent SMS for the customer with Tipo_Mailing 4, today's date and
                ' Tipologia 2.
                sSQL = "INSERT INTO Clienti_Mailing ( Codice_Cliente, Tipo_Mailing, Data_Invio, TestoSMS, Order_ID, Cellulare, Tipologia)  VALUES (" & CChrQ(Codice_Cliente) & ", 4, " & Data_SqlQ(Today) & ", " & CChrQ(TestoSMS) & ", " & CChrQ(codiceorder_ID) & ", " & CChrQ(Cellulare) & ", 2)"
                RunCommandFromSQL(sSQL)

                ' Each successful send adds 1 to M3 and subtracts 1 from M2.
                sSQL = "UPDATE Impostazioni_Funzionamento " & " " & _
                       "SET " & _
                       "M3=M3+1, " & _
                       "M2=M2-1"
                RunCommandFromSQL(sSQL)

            End If
            Exit Function

ErrHandler:
        Catch ex As Exception
            TuttoOK = False
            MsgErrore = ex.Message.ToString
            Dim strMsgErr As String = "Funzione: " & NomeFunzione & " " & "Numero errore: " & Err.Number & " " & "Messaggio errore: " & MsgErrore
            WriteLog(strMsgErr)
        Finally
            ' Runs on every path, including the early jumps and exceptions, and returns TuttoOK as
            ' set at that point.
            Invia_SMS = TuttoOK
        End Try
    End Function
End Class
