' Settles a web-side charge against a customer's prepaid money cards. The amount is first drawn
' from valid cards whose type is linked to the given activity, then from a card whose type has no
' activity link, and the call returns 1 only when those draws cover everything. With op = 1 and
' full coverage it also takes a new transaction number under a semaphore and records a zero-amount
' sale for the add-on row. It then writes one ledger movement per card drawn, raises each card's
' used amount and logs the payment. The shared connection, TuttoOK and MsgErrore carry status
' between this function and its callers, and any exception makes the result 0.
Imports System.Data.SqlClient
Imports MailKit.Net.Smtp
Imports MailKit
Imports MimeKit
Imports System.Net.Mime.MediaTypeNames
Imports System.Web
Imports MailKit.Security
Imports System.Web.Script.Serialization

Partial Public Class clsWebClass

    ''' <summary>
    ''' Importo is the net amount to cover, and Sconto is a percentage used only to gross up the
    ''' amount recorded per card. Tipo selects the structure (1), course (2) or service (3) table
    ''' for the sale description. Only op = 1 writes anything; other values just test whether the
    ''' cards cover Importo.
    ''' </summary>
    Private Function Gestione_Credito_MoneyCard(ByRef op As Object, ByRef Cliente As Object, ByRef Importo As Object, ByRef Sconto As Object, ByRef Tipo As Object, ByRef Attivita As Object, ByRef IDAggiunta As Object) As Integer

        Dim cmdSQL As Object, rsSQL As SqlDataReader
        Dim Oggi As Object, Adesso As Object
        Dim NomeFunzione As String = "Gestione_Credito_MoneyCard"
        Dim i As Integer, Lenda As Integer, Kkk As Integer, KkArray As Integer
        ' Each slot holds one card draw. The array is always kept one slot longer than the draws
        ' made, so i counts filled slots until it is turned into the last index before the commit
        ' loops.
        Dim MoneyCardArray() As TipoMCArray
        Dim Descrizi As String, Cd_MoneyCard As Integer, ID_TipoMC As Integer
        Dim ImportoMC As Double, Nominativo As String, ImportoVal As Double
        Dim CodIva As Object, ObblighiDoc As Object, DesVendita As Object
        Dim ivaVendita As Object
        Dim Cd_Intestazione As Object, CodiceContatore_RI As Object, CodiceContatore_FA As Object, CodiceContatore_SC As Object

        Try

            ' Reuses the class-wide connection and opens it only when it is not already open.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' Date and time are taken once, so the sale, ledger rows, card updates and log entries
            ' all share the same stamp.
            Oggi = Format(Today, "dd/MM/yyyy")
            Adesso = Format(Now, "HH:mm")

            ' Status is reset so the caller reads only this call's outcome; TuttoOK stays 1 unless
            ' coverage fails or an exception occurs.
            MsgErrore = Nothing
            TuttoOK = 1

            i = 0
            ReDim Preserve MoneyCardArray(i)

            '----Nome operatore-----------------------------------------
            cmdSQL = "SELECT TOP 1 Cognome, Nome " & _
                     " FROM Anagrafica_Clienti " & _
                     " WHERE Codice_Cliente=" & CChrQ(Cliente)
            ' Only the first matching row is read. If the customer is not found, Nominativo stays
            ' unset and the log rows later receive that value.
            rsSQL = GetReaderFromSQL(cmdSQL, Nothing, 30)
            If rsSQL.HasRows Then
                While rsSQL.Read
                    Nominativo = rsSQL("Cognome") + " " + rsSQL("Nome")
                    Exit While
                End While
            End If
            rsSQL.Close()

            '----Residuo importo---------------------------------------------
            ImportoVal = CDbl(Importo)
            ' A card's residual is Importo - Importo_Usato + Importo_Omaggio, so complimentary
            ' credit counts as spendable.
            ImportoMC = 0
            '****************prendo prima quelle associate alla attività*********************
            cmdSQL = "SELECT Gestione_MoneyCard.Cd_MoneyCard, Gestione_MoneyCard.ID_TipoMC, (Gestione_MoneyCard.Importo-Gestione_MoneyCard.Importo_Usato+Gestione_MoneyCard.Importo_Omaggio) AS Residuo, Tabella_MoneyCard.Descrizi " & _
                     " FROM Gestione_MoneyCard INNER JOIN Gestione_MoneyCard_Associa ON Gestione_MoneyCard.ID_TipoMC=Gestione_MoneyCard_Associa.ID_TipoMC INNER JOIN Tabella_MoneyCard ON Gestione_MoneyCard.ID_TipoMC=Tabella_MoneyCard.ID_TipoMC " & _
                     " WHERE Gestione_MoneyCard.Codice_Cliente=" & CChrQ(Cliente) & _
                     " AND Gestione_MoneyCard.Data_Inizio<=" & Data_SqlQ(Oggi) & _
                     " AND (Gestione_MoneyCard.Data_Fine Is Null Or Gestione_MoneyCard.Data_Fine>=" & Data_SqlQ(Oggi) & ")" & _
                     " AND (Gestione_MoneyCard.Importo+Gestione_MoneyCard.Importo_Omaggio-Gestione_MoneyCard.Importo_Usato>0) " & _
                     " AND Gestione_MoneyCard_Associa.Codice=" & CChrQ(Attivita)
            ' Cards are drawn in whatever order the reader returns them, since the query has no
            ' ORDER BY.
            rsSQL = GetReaderFromSQL(cmdSQL, Nothing, 30)
            If rsSQL.HasRows Then
                While rsSQL.Read
                    Cd_MoneyCard = rsSQL("Cd_MoneyCard")
                    ID_TipoMC = rsSQL("ID_TipoMC")
                    Descrizi = rsSQL("Descrizi")
                    ImportoMC = rsSQL("Residuo")
                    If ImportoMC > 0 Then
                        ' With Importo 50 and cards holding 30 then 40: the first is drained
                        ' (ImportoVal 50 - 30 = 20), the second covers the remaining 20 and the
                        ' loop exits. That leaves slots 0 and 1 filled and i = 2.
                        If ImportoMC >= ImportoVal Then
                            MoneyCardArray(i).Cd_MoneyCard = Cd_MoneyCard
                            MoneyCardArray(i).ID_TipoMC = ID_TipoMC
                            MoneyCardArray(i).Descrizi = Descrizi
                            MoneyCardArray(i).IDRif = 0
                            MoneyCardArray(i).ImportoUti = ImportoVal
                            ImportoVal = 0
                            i = i + 1
                            ReDim Preserve MoneyCardArray(i)
                            Exit While
                        Else
                            MoneyCardArray(i).Cd_MoneyCard = Cd_MoneyCard
                            MoneyCardArray(i).ID_TipoMC = ID_TipoMC
                            MoneyCardArray(i).Descrizi = Descrizi
                            MoneyCardArray(i).IDRif = 0
                            MoneyCardArray(i).ImportoUti = ImportoMC
                            ImportoVal = ImportoVal - ImportoMC
                            i = i + 1
                            ReDim Preserve MoneyCardArray(i)
                        End If
                    End If
                End While
            End If
            rsSQL.Close()

            ImportoMC = 0
            '****************poi prendo quelli in caso ci sia un residuo*********************
            If ImportoVal > 0 Then
                ' LEFT JOIN plus Is Null keeps only cards whose type has no row in
                ' Gestione_MoneyCard_Associa, so cards tied to other activities are never used
                ' here.
                cmdSQL = "SELECT Gestione_MoneyCard.Cd_MoneyCard, Gestione_MoneyCard.ID_TipoMC, (Gestione_MoneyCard.Importo-Gestione_MoneyCard.Importo_Usato+Gestione_MoneyCard.Importo_Omaggio) AS Residuo, Tabella_MoneyCard.Descrizi " & _
                     " FROM Gestione_MoneyCard LEFT JOIN Gestione_MoneyCard_Associa ON Gestione_MoneyCard.ID_TipoMC=Gestione_MoneyCard_Associa.ID_TipoMC LEFT JOIN Tabella_MoneyCard ON Gestione_MoneyCard.ID_TipoMC=Tabella_MoneyCard.ID_TipoMC " & _
                     " WHERE Gestione_MoneyCard.Codice_Cliente=" & CChrQ(Cliente) & _
                     " AND Gestione_MoneyCard.Data_Inizio<=" & Data_SqlQ(Oggi) & _
                     " AND (Gestione_MoneyCard.Data_Fine Is Null Or Gestione_MoneyCard.Data_Fine>=" & Data_SqlQ(Oggi) & ")" & _
                     " AND (Gestione_MoneyCard.Importo+Gestione_MoneyCard.Importo_Omaggio-Gestione_MoneyCard.Importo_Usato>0) " & _
                     " AND Gestione_MoneyCard_Associa.ID_TipoMC Is Null "
                rsSQL = GetReaderFromSQL(cmdSQL, Nothing, 30)
                If rsSQL.HasRows Then
                    ' The unconditional Exit While at the end means at most one unassociated card
                    ' is drawn from, whatever its residual.
                    While rsSQL.Read
                        Cd_MoneyCard = rsSQL("Cd_MoneyCard")
                        ID_TipoMC = rsSQL("ID_TipoMC")
                        Descrizi = rsSQL("Descrizi")
                        ImportoMC = rsSQL("Residuo")
                        If ImportoMC > 0 Then
                            If ImportoMC >= ImportoVal Then
                                MoneyCardArray(i).Cd_MoneyCard = Cd_MoneyCard
                                MoneyCardArray(i).ID_TipoMC = ID_TipoMC
                                MoneyCardArray(i).Descrizi = Descrizi
                                MoneyCardArray(i).IDRif = 0
                                MoneyCardArray(i).ImportoUti = ImportoVal
                                ImportoVal = 0
                                i = i + 1
                                ReDim Preserve MoneyCardArray(i)
                            Else
                                MoneyCardArray(i).Cd_MoneyCard = Cd_MoneyCard
                                MoneyCardArray(i).ID_TipoMC = ID_TipoMC
                                MoneyCardArray(i).Descrizi = Descrizi
                                MoneyCardArray(i).IDRif = 0
                                MoneyCardArray(i).ImportoUti = ImportoMC
                                ImportoVal = ImportoVal - ImportoMC
                                i = i + 1
                                ReDim Preserve MoneyCardArray(i)
                            End If
                        Else
                            Exit While
                        End If
                        Exit While
                    End While
                End If
                rsSQL.Close()
            End If

            ' Any uncovered remainder marks the whole payment as failed, and then nothing is
            ' written even with op = 1.
            If ImportoVal > 0 Then
                TuttoOK = 0
            End If

            If op = 1 Then

                ' Inside this block i is first reduced from a count of draws to the index of the
                ' last draw, so the loops below run 0 To i over filled slots.
                If TuttoOK = 1 Then

                    '----Controllo se c'è da generare un documento e che descrizione ha---------------------
                    'DATI DEFAULT--------------------
                    If i > 0 Then i = i - 1
                    ' The default VAT code and the flag that enables counter fallbacks are read
                    ' from the first settings row.
                    cmdSQL = "SELECT Cd_Iva, Obbligo_Doc_Associati " & _
                             " FROM Impostazioni_Funzionamento"
                    rsSQL = GetReaderFromSQL(cmdSQL, Nothing, 30)
                    If rsSQL.HasRows Then
                        While rsSQL.Read
                            CodIva = rsSQL("Cd_Iva")
                            ObblighiDoc = rsSQL("Obbligo_Doc_Associati")
                            Exit While
                        End While
                    End If
                    rsSQL.Close()
                    ' The activity code is looked up in a different table depending on Tipo,
                    ' giving the sale description and its own VAT code.
                    Select Case Tipo
                        Case 1 'STRUTTURA-----------------------------------------------
                            cmdSQL = "SELECT TOP 1 Descrizione, Cd_Iva " &
                                     " FROM Anagrafica_Strutture " &
                                     " WHERE Codice_Struttura=" & CChrQ(Attivita)
                        Case 2 'CORSO----------------------------------------------------
                            cmdSQL = "SELECT TOP 1 Descrizione, Cd_Iva " &
                                     " FROM Anagrafica_Corsi " &
                                     " WHERE Codice_Corso=" & CChrQ(Attivita)
                        Case 3 'SERVIZIO------------------------------------------------------------------
                            cmdSQL = "SELECT TOP 1 Descrizione, Cd_Iva " &
                                     " FROM Anagrafica_Servizi " &
                                     " WHERE Codice_Servizio=" & CChrQ(Attivita)
                    End Select
                    rsSQL = GetReaderFromSQL(cmdSQL, Nothing, 30)
                    If rsSQL.HasRows Then
                        While rsSQL.Read
                            DesVendita = rsSQL("Descrizione")
                            ivaVendita = rsSQL("Cd_Iva")
                            Exit While
                        End While
                    End If
                    rsSQL.Close()
                    ' When Nullo_Vuoto flags the activity's VAT code, the default from the
                    ' settings row is used instead.
                    If Nullo_Vuoto(ivaVendita) <> 0 Then ivaVendita = CodIva

                    ' The default header is read first (or 0 if none is flagged). Any company-name
                    ' row tied to this activity then overrides it.
                    Cd_Intestazione = DLookUpQ("Cd_Intestazione", "Anagrafica_Intestazioni_FA", "[Default]<>0")
                    If Nullo_Vuoto(Cd_Intestazione) Then Cd_Intestazione = 0
                    'RAGIONI SOCIALI
                    cmdSQL = "SELECT Cd_Intestazione " & _
                             " FROM Gestione_Ragioni_Sociali " & _
                             " WHERE Tipologia In (1,2,3) AND Codice=" & CChrQ(Attivita)
                    rsSQL = GetReaderFromSQL(cmdSQL, Nothing, 30)
                    If rsSQL.HasRows Then
                        While rsSQL.Read
                            Cd_Intestazione = rsSQL("Cd_Intestazione")
                            Exit While
                        End While
                    End If
                    rsSQL.Close()
                    '----------------------------------
                    'CONTATORI
                    CodiceContatore_RI = DLookUpQ("CodiceContatore", "Gestione_Documenti", "Tipologia In (1,2,3) And Codice=" & CChrQ(Attivita) & " And Documento='RI'")
                    CodiceContatore_FA = DLookUpQ("CodiceContatore", "Gestione_Documenti", "Tipologia In (1,2,3) And Codice=" & CChrQ(Attivita) & " And Documento='FA'")
                    CodiceContatore_SC = DLookUpQ("CodiceContatore", "Gestione_Documenti", "Tipologia In (1,2,3) And Codice=" & CChrQ(Attivita) & " And Documento='SC'")
                    ' With the flag nonzero, a missing RI or FA counter for the activity falls
                    ' back to the default counter of that type, then to the bare code. A missing
                    ' SC counter goes straight to "SC". With the flag at 0, the values stay as
                    ' looked up.
                    If ObblighiDoc <> 0 Then
                        If Nullo_Vuoto(CodiceContatore_RI) Then CodiceContatore_RI = DLookUpQ("CodiceContatore", "Contatori_Fatture_Testate", "TipoFattura='RI' And [Default]<>0")
                        If Nullo_Vuoto(CodiceContatore_RI) Then CodiceContatore_RI = "RI"
                        If Nullo_Vuoto(CodiceContatore_FA) Then CodiceContatore_FA = DLookUpQ("CodiceContatore", "Contatori_Fatture_Testate", "TipoFattura='FA' And [Default]<>0")
                        If Nullo_Vuoto(CodiceContatore_FA) Then CodiceContatore_FA = "FA"
                        If Nullo_Vuoto(CodiceContatore_SC) Then CodiceContatore_SC = "SC"
                    End If
                    '--------------------------------
                    Semaphore(106, 1)
                    ' Semaphore(106, 1) and Semaphore(106, 0) bracket the read, increment and
                    ' write of counter type 32. The inner Finally ensures the release call runs
                    ' even if the counter SQL throws.
                    Try
                    Lenda = Num_Contatore(2, 32) + 1
                    ' A result of 1 means Num_Contatore gave 0, which is treated as no counter row
                    ' yet, so one is inserted; otherwise the row is updated. Lenda then serves as
                    ' the transaction number for the sale and every ledger row.
                    If Lenda = 1 Then
                        cmdSQL = "INSERT INTO Contatori (Cd_Tipo,ContatoreN) " & _
                                 " VALUES (32," & Num_SqlQ(Lenda) & ")"
                        RunCommandFromSQL(cmdSQL, Nothing, 30)
                    Else
                        cmdSQL = "UPDATE Contatori" & _
                                 " SET ContatoreN = " & Num_SqlQ(Lenda) & " WHERE Cd_Tipo = 32"
                        RunCommandFromSQL(cmdSQL, Nothing, 30)
                    End If
                    Finally
                    Semaphore(106, 0)
                    End Try

                    'INSERISCO IL DOCUMENTO ASSOCIATO----------------------------------------------
                    cmdSQL = "INSERT INTO Gestione_Vendite (Cd_Transazione,Data_Transazione,Codice_Cliente,Codice,Tipologia,Importo,Sconto,Codice_Operatore,Ora_Transazione,ID_Conv,DesVendita,Cd_Intestazione,CodiceContatore_RI,CodiceContatore_FA,CodiceContatore_SC,Note_Sconto,ID_Pacchetto,Cd_Iva,Web_Pren) " & _
                             " SELECT " & Num_SqlQ(Lenda) & "," & Data_SqlQ(Oggi) & "," & CChrQ(Cliente) & ",Gestione_Aggiunte.ID,3,0,0,'WEB'," & Ora_SqlQ(Adesso) & ",0," & CChrQ(DesVendita) & "," & Num_SqlQ(Cd_Intestazione) & "," & CChrQ(CodiceContatore_RI) & "," & CChrQ(CodiceContatore_FA) & "," & CChrQ(CodiceContatore_SC) & ",Null,0," & CChrQ(ivaVendita) & ",1 " & _
                             " FROM Gestione_Aggiunte " & _
                             " WHERE Gestione_Aggiunte.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Aggiunte.ID=" & Num_SqlQ(IDAggiunta)
                    ' INSERT ... SELECT writes a Tipologia 3 sale with Importo and Sconto 0 only
                    ' if the add-on row exists for this customer. With no match, no sale is
                    ' inserted, but the card steps below still run.
                    RunCommandFromSQL(cmdSQL, Nothing, 30)

                    ' Marks the add-on as automatic, free of cost and done, since its price is
                    ' settled through the card movements.
                    cmdSQL = "UPDATE Gestione_Aggiunte " & _
                             " SET Automatico=1, Costo_Aggiunta=0, Fatto=1 " & _
                             " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND ID=" & Num_SqlQ(IDAggiunta)
                    RunCommandFromSQL(cmdSQL, Nothing, 30)

                    '----Scalo le moneycard eventualmente utilizzate (NEGATIVO)--------------------------
                    For Kkk = 0 To i
                        Cd_MoneyCard = MoneyCardArray(Kkk).Cd_MoneyCard
                        ' Grosses the drawn amount back up to its pre-discount value. For example,
                        ' ImportoUti 18 with Sconto 10 gives 18 * 100 / 90 = 20, stored as
                        ' Importo_MC, while Prezzo_Unitario and Importo keep 18.
                        ImportoVal = (MoneyCardArray(Kkk).ImportoUti * 100) / (100 - Sconto)

                        ' CodiceN carries the card and Codice2N the add-on ID. Cd_Transazione
                        ' links each movement to the sale inserted above.
                        cmdSQL = "INSERT INTO PN_Movimenti (Tipologia, Codice_Cliente, Codice_Struttura, CodiceN, Codice2N, Data_Mov, Ora_Mov, Qta, Prezzo_Unitario, Importo, DareAvere, Automatico, Data_Pagamento, Ora_Pagamento, Codice_Operatore, Importo_MC, Pagato, Tipo_Scadenza, ID_Conv, Cd_Intestazione, Cd_Iva, Cd_Transazione, ID_TipoMC) " & _
                                  " VALUES (13, " & CChrQ(Cliente) & ", " & CChrQ(Attivita) & ", " & Num_SqlQ(Cd_MoneyCard) & ", " & Num_SqlQ(IDAggiunta) & ", " & Data_SqlQ(Oggi) & ", " & Ora_SqlQ(Adesso) & ", 1, " & Num_SqlQ(MoneyCardArray(Kkk).ImportoUti) & ", " & Num_SqlQ(MoneyCardArray(Kkk).ImportoUti) & ",1 ,-1 ," & Data_SqlQ(Oggi) & ", " & Ora_SqlQ(Adesso) & ", 'WEB', " & Num_SqlQ(ImportoVal) & ", -1, 0, 0, " & Num_SqlQ(Cd_Intestazione) & ", " & CChrQ(ivaVendita) & ", " & Num_SqlQ(Lenda) & ", " & Num_SqlQ(MoneyCardArray(Kkk).ID_TipoMC) & ")"
                        RunCommandFromSQL(cmdSQL, Nothing, 30)

                    Next

                    ' A second pass over the same slots adds each draw to the card's
                    ' Importo_Usato, stamps Ultimo_Utilizzo, and writes a log entry per card.
                    For KkArray = 0 To i
                        'AGGIORNA IL MONEYCARD
                        cmdSQL = "UPDATE Gestione_MoneyCard " & _
                                 " SET Ultimo_Utilizzo=" & Data_SqlQ(Oggi) & ", Importo_Usato = Importo_Usato + " & Num_SqlQ(MoneyCardArray(KkArray).ImportoUti) & _
                                 " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND Cd_MoneyCard=" & Num_SqlQ(MoneyCardArray(KkArray).Cd_MoneyCard)
                        RunCommandFromSQL(cmdSQL, Nothing, 30)

                        'AGGIUNGE IL LOG
                        Descrizi = "Pagamento money card " & MoneyCardArray(KkArray).Descrizi & " € " & Format(MoneyCardArray(KkArray).ImportoUti, "#,##0.00")
                        ' The log row uses operation code 47 and a text with the card description
                        ' and the amount formatted with two decimals, for example 1,234.50.
                        cmdSQL = "INSERT INTO Log_Operatore (Codice_Operatore, Dati_Operatore, Codice_Cliente, Dati_Cliente, Op, Descrizi, Data_Log, Ora_Log) " & _
                                 " VALUES ('WEB', 'SERVER WEB', " & CChrQ(Cliente) & ", " & CChrQ(Nominativo) & ", 47, " & CChrQ(Descrizi) & ", " & Data_SqlQ(Oggi) & ", " & Ora_SqlQ(Adesso) & ")"
                        RunCommandFromSQL(cmdSQL, Nothing, 30)

                    Next

                End If

            End If

        Catch ex As Exception
            ' Any failure, including one partway through the writes, sets the result to 0.
            ' Statements already run are not reversed here, because each write is issued as its
            ' own command.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
            Return 0
        Finally
            ' Assigning the function name makes TuttoOK the returned value on every path: 1 only
            ' when the amount was fully covered and no statement threw.
            Gestione_Credito_MoneyCard = TuttoOK
            ' Closes a reader left open when an exception interrupted a read loop.
            If rsSQL IsNot Nothing AndAlso Not rsSQL.IsClosed Then rsSQL.Close()
            rsSQL = Nothing
        End Try

    End Function

End Class
