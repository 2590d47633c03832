Imports System.Data.SqlClient
Imports Microsoft.Reporting.Winforms
Imports System.Data.Odbc
Imports System.Runtime.InteropServices

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Generates the day's receipts and invoices for payments made through an integrated channel.
    ''' It returns 0 when every payment has been handled and -1 after logging the first exception.
    ''' It relies on work tables shared across the run, so two runs must not overlap.
    ''' </summary>
    Public Function Genera_Documenti() As Integer
        ' drLettura walks the day's candidate payments and stays open for the whole outer loop.
        ' drLettura2 and drLettura3 are opened and closed inside that loop, so up to three readers
        ' are open at once while commands run between their reads.
        Dim drLettura As SqlClient.SqlDataReader
        Dim drLettura2 As SqlClient.SqlDataReader
        Dim drLettura3 As SqlClient.SqlDataReader
        ' i is not a loop counter here. It is reused as a 1/0 flag when a package summary row's
        ' selection is copied onto the package's lines.
        Dim i As Integer
        ' Cd_Intestazione starts each payment as the header copied from the payment's sale. Inside
        ' the document loops it is overwritten by each counter and header group being written.
        ' After the first document of a payment it therefore holds that group's header, not the
        ' sale's.
        Dim Cd_Intestazione As Integer
        Dim Invio_Documenti As Integer
        ' Cd_Vendita holds the Gestione_Pagamenti ID of the current payment, copied through
        ' wTmp_Vendite_Cassa.Codice. Both movement inserts pick the PN_Movimenti rows of Tipologia
        ' 8 whose CodiceN equals this value.
        Dim Cd_Vendita As Integer
        Dim Cd_Iva_Scad As Object
        Dim trovato As Boolean
        ' Errore stays 0 until the first document. It is 2 or 3 while a Semaphore(…, -1) call has
        ' not yet been matched by its 0 call, and 1 after the release. Only the Catch reads it, to
        ' decide whether a release is still owed.
        Dim Errore As Integer
        ' Str_Err carries no error text. For an entity payment it holds the user's name and fiscal
        ' code; the document branches prefix it and write it as the header note. For a private
        ' customer it is emptied, and the Nullo_Vuoto test before each header insert then leaves
        ' it alone.
        Dim Str_Err As String
        ' Cod_Scad_Glo is a local here, the customer code of the current payment. It filters the
        ' work-table lines written to each document and is Codice_Cliente of private documents. It
        ' also feeds the log entry, the mailing row and the fictitious-customer test.
        Dim Cod_Scad_Glo As String
        Dim TipoDoc As String
        ' TipoDoc_Des is the value handed to Semaphore: 26 in the receipt branch and 22 in the
        ' invoice branch. The Catch passes whatever value it holds at the moment of the failure,
        ' so it must be set before the first Semaphore call of each branch.
        Dim TipoDoc_Des As Integer
        Dim DataReg As Object
        Dim OraReg As Object
        Dim DataReg_FA As Object
        Dim OraReg_FA As Object
        Dim AnnoDoc As Integer
        ' CodiceContatoreDoc is an Object because it first receives the raw DLookupQ result, the
        ' default counter code for the chosen type. The invoice branch later reuses it for the
        ' invoice number string. Each payment that reaches the counter selection reloads the
        ' default.
        Dim CodiceContatoreDoc As Object
        Dim CodContatore As String
        Dim CodiceDoc As String
        Dim Nuovo_Contatore As Boolean
        Dim DesIntestazDoc As String
        Dim AnaCognomeDoc As String
        Dim AnaNomeDoc As String
        Dim AnaIndirizzoDoc As String
        Dim AnaCapDoc As String
        Dim AnaProvDoc As String
        Dim AnaCittaDoc As String
        Dim AnaCodFiscDoc As String
        Dim AnaIvaDoc As String
        Dim AnaCognomeDoc_G As String
        Dim AnaNomeDoc_G As String
        Dim AnaCodFiscDoc_G As String
        ' Gest_FA and Gest_RI take the header's Gestione_Fatture and Gestione_Ricevute. Only the
        ' value 2 selects a document type. The value 1 is used later, after each line's header is
        ' resolved, to drop lines whose header is set that way for the chosen type.
        Dim Gest_FA As Integer
        Dim Gest_RI As Integer
        Dim TipoDoc_Finale As Integer
        ' Num_Prog_Testata is the progressive number of the document being created. The same value
        ' is written to Contatori_Fatture, stored as Numero on the header and turned into the
        ' document code.
        Dim Num_Prog_Testata As Integer
        Dim Bollo_SuRic As Integer
        Dim Bollo_SuFat As Integer
        ' ImportoBollo starts from the header's Bollo_Importo and is zeroed when the threshold
        ' test fails. Its final value is written to the header and added to the printed totals.
        Dim ImportoBollo As Decimal
        ' ImportoTotRif is the header's Bollo_ImportoRif threshold. A value of 0 or less disables
        ' the stamp outright, before any sum is computed.
        Dim ImportoTotRif As Decimal
        Dim DesBollo As String
        Dim DesVendita As String
        Dim DesLog As String
        ' CodiceN is an Integer, so the DLookupQ result for the movement's CodiceN is converted on
        ' assignment. It is then concatenated unquoted into the Gestione_Vendite filters of the
        ' invoice re-expansion.
        Dim CodiceN As Integer
        Dim DesRiga As String
        Dim DesProv As String
        Dim DesRigaFA As String
        Dim RagSocDoc As String
        Dim Cd_Ente As String
        ' Trovato_Ente is -1 when the customer row carries a billing entity code and 0 otherwise.
        ' It chooses the master table read, the skip rule for missing fiscal data, the document
        ' heading, and the Codice_Cliente, EnteFatt and note written on the header.
        Dim Trovato_Ente As Integer
        Dim CodScadenza As Integer
        Dim Scadenza As String
        Dim DesModello As String
        Dim OggettoMex As String
        Dim Email_Cliente As String
        Dim Conferma_Email As Boolean
        ' Conferma_Email_Run keeps the outcome of the run-level e-mail checks. Conferma_Email
        ' itself can be switched off for one payment by a missing or invalid customer address, and
        ' it is restored from this copy at the top of every payment.
        Dim Conferma_Email_Run As Boolean
        Dim DesMailing As String
        Dim NomeFile As String
        Dim DesTipoDoc As String
        ' DB_Name is assigned only when ConnString contains the marker searched for just before
        ' each launch of the sender. It is never reset between documents.
        Dim DB_Name As String
        Dim intSplitPtr As Integer
        ' Each document type has its own start-info and process pair. Both launch the same
        ' executable from the startup folder with the same two quoted arguments.
        Dim psiInvioRI As ProcessStartInfo
        Dim procInvioRI As Process
        Dim psiInvioFA As ProcessStartInfo
        Dim procInvioFA As Process

        ' All steps share this one Try. An exception anywhere, including inside the nested
        ' readers, jumps straight to the Catch, and the work tables keep whatever they held at
        ' that moment.
        Try
            ' Starts from off; only EMail_Tipo = 1 and the checks that follow can leave it True
            ' for the run.
            Conferma_Email = False
            ' Only EMail_Tipo = 1 turns sending on. Any other value leaves it off for the run, and
            ' documents are still generated.
            If EMail_Tipo = 1 Then Conferma_Email = True

            'Controllo i dati della posta elettronica
            If Conferma_Email = True Then
                ' A missing sender name, sender address or SMTP server turns sending off and
                ' writes a log line.
                If (Nullo_Vuoto(EMail_Nome_Mittente)) Or (Nullo_Vuoto(EMail_Indirizzo_Mittente)) Or _
                    Nullo_Vuoto(SMTP_Server) Then
                    ' Because the next test reads the flag again, a missing setting here also
                    ' skips the message-model lookup below.
                    Conferma_Email = False
                    WriteToFile(Now.ToString & " - Impostazioni posta elettronica mancanti.", LogFile)
                End If
                If Conferma_Email = True Then
                    ' A Cd_Modello of 0 only writes a log line. Conferma_Email stays True and
                    ' DesModello stays unassigned, unlike the missing-row case below, which turns
                    ' sending off.
                    If Cd_Modello = 0 Then
                        WriteToFile(Now.ToString & " - Specificare il modello del messaggio di posta elettronica nelle impostazioni di funzionamento.", LogFile)
                    Else
                        ' The model code is put into the SQL text through Num_SqlQ rather than as
                        ' a parameter.
                        strSQL = "SELECT DesModello_SMS, Oggetto_Messaggio " & _
                            " FROM Tabella_Modelli_SMS " & _
                            " WHERE Cd_Modello_SMS=" & Num_SqlQ(Cd_Modello)
                        drLettura = GetReaderFromSQL(strSQL, 30)
                        ' If no message model is found, sending is turned off. If several rows
                        ' match, the last one read wins.
                        If drLettura.HasRows Then
                            Do While drLettura.Read()
                                ' DesModello becomes the message body template. Before each send,
                                ' %nome% and %cognome% in it are replaced with the recipient's
                                ' name and surname.
                                If Not IsDBNull(drLettura("DesModello_SMS")) Then DesModello = drLettura("DesModello_SMS")
                                ' Oggetto_Messaggio is read here, but OggettoMex is overwritten
                                ' with a generated subject before every send.
                                If Not IsDBNull(drLettura("Oggetto_Messaggio")) Then OggettoMex = drLettura("Oggetto_Messaggio")
                            Loop
                        Else
                            Conferma_Email = False
                            WriteToFile(Now.ToString & " - Modello per l'invio dei messaggi non trovato.", LogFile)
                        End If
                        ' Closed in both branches, before drLettura is reused for the
                        ' fixed-deadline read.
                        drLettura.Close()
                    End If
                End If
            End If
            ' Taken after every run-level check, so this is the value each payment starts from.
            Conferma_Email_Run = Conferma_Email

            ' Loads the fixed-deadline descriptions and VAT codes into six slots. Codes 10–12 fill
            ' slots 1–3 and codes 21–23 fill slots 4–6. The VAT fill for movement types 10–12 and
            ' 21–23 uses these slots for customers without a deadline detail.
            strSQL = "SELECT Cd_Scadenza, Scadenza, Cd_Iva " & _
                " FROM Tabella_ScadenzeFisse "
            ' Every row of Tabella_ScadenzeFisse is read. A row whose code is outside 10–12 and
            ' 21–23 is read and matched by no Case.
            drLettura = GetReaderFromSQL(strSQL, 30)
            Do While drLettura.Read()
                ' The three variables are not cleared between rows, so a NULL column keeps the
                ' value read on the previous row.
                If Not IsDBNull(drLettura("Cd_Scadenza")) Then CodScadenza = drLettura("Cd_Scadenza")
                If Not IsDBNull(drLettura("Scadenza")) Then Scadenza = drLettura("Scadenza")
                If Not IsDBNull(drLettura("Cd_Iva")) Then Cd_Iva_Scad = drLettura("Cd_Iva")

                ' Each slot keeps the last row read with its code, so duplicate codes leave the
                ' later row's values in the slot.
                Select Case CodScadenza
                    Case 10
                        ' The slot globals are filled once per run, before any payment. Only the
                        ' Cd_IVA_ScadenzaFissa values are read later in this function, by the VAT
                        ' fill for types 10–12 and 21–23.
                        Des_ScadenzaFissa1 = Scadenza
                        Cd_IVA_ScadenzaFissa1 = Cd_Iva_Scad
                    Case 11
                        Des_ScadenzaFissa2 = Scadenza
                        Cd_IVA_ScadenzaFissa2 = Cd_Iva_Scad
                    Case 12
                        Des_ScadenzaFissa3 = Scadenza
                        Cd_IVA_ScadenzaFissa3 = Cd_Iva_Scad

                    Case 21
                        Des_ScadenzaFissa4 = Scadenza
                        Cd_IVA_ScadenzaFissa4 = Cd_Iva_Scad
                    Case 22
                        Des_ScadenzaFissa5 = Scadenza
                        Cd_IVA_ScadenzaFissa5 = Cd_Iva_Scad
                    Case 23
                        Des_ScadenzaFissa6 = Scadenza
                        Cd_IVA_ScadenzaFissa6 = Cd_Iva_Scad

                End Select

            Loop
            drLettura.Close()
            ' Released so drLettura can be reopened as the payment reader.
            drLettura = Nothing

            ' In this function every insert goes through the table name with the _SQL suffix,
            ' while deletes, updates and selects use the plain name.
            strSQL = "DELETE FROM wTmp_Vendite_Cassa"
            ' Emptied first so the candidate list holds only the payments picked by this run.
            Call RunCommandFromSQL(strSQL, 30)
            ' Picks payments flagged paid, dated the run day and made with a payment type whose
            ' Tipo_Integrazione is 2 or 4. Date.Now sets the day, so a run after midnight sees the
            ' next day's payments.
            strSQL = "INSERT INTO wTmp_Vendite_Cassa_SQL (Codice_Cliente, Codice, Cd_Transazione) " & _
                " SELECT Codice_Cliente, ID, Cd_Transazione " & _
                " FROM Gestione_Pagamenti INNER JOIN Tabella_Pagamento ON Gestione_Pagamenti.Tipo_Scadenza = Tabella_Pagamento.Cd_Pagamento " & _
                " WHERE Pagato<>0 AND Data_Pagamento=" & Data_SqlQ(Date.Now) & _
                " AND Tipo_Integrazione IN (2,4)"
            ' Only payments whose Tipo_Scadenza joins a Tabella_Pagamento row qualify. Codice
            ' receives the payment ID, which becomes Cd_Vendita in the loop.
            Call RunCommandFromSQL(strSQL, 30)
            strSQL = "UPDATE wTmp_Vendite_Cassa " & _
                " SET Cd_Intestazione=Gestione_Vendite.Cd_Intestazione " & _
                " FROM wTmp_Vendite_Cassa INNER JOIN Gestione_Vendite ON wTmp_Vendite_Cassa.Cd_Transazione=Gestione_Vendite.Cd_Transazione"
            ' Copies the sale's header onto each candidate. A payment whose transaction has no
            ' Gestione_Vendite row is not touched by this update. When several sale rows share the
            ' transaction, the join gives no rule for which row's header is kept.
            Call RunCommandFromSQL(strSQL, 30)

            ' The inner join skips payments whose customer code has no master record.
            strSQL = "SELECT wTmp_Vendite_Cassa.Codice_Cliente, Anagrafica_Clienti.Cognome, Anagrafica_Clienti.Nome, Anagrafica_Clienti.Codice_Fisc, wTmp_Vendite_Cassa.Codice, Cd_Intestazione, Anagrafica_Clienti.Codice_Ente " & _
                " FROM wTmp_Vendite_Cassa INNER JOIN Anagrafica_Clienti ON wTmp_Vendite_Cassa.Codice_Cliente=Anagrafica_Clienti.Codice_Cliente " & _
                " "
            ' Opened once and read to the end. The succ label sits just before the Loop keyword,
            ' so a skipped payment still advances this reader to the next row.
            drLettura = GetReaderFromSQL(strSQL, 30)
            ' One pass per paid payment, not per customer. A customer who paid twice today is
            ' handled twice, each time with a fresh work table.
            Do While drLettura.Read()
                ' Restores the run-level flag, undoing any switch-off caused by the previous
                ' payment's customer address.
                Conferma_Email = Conferma_Email_Run
                ' Each of these three fields is assigned only when not NULL, so a NULL column
                ' leaves the value from the previous payment in place.
                If Not IsDBNull(drLettura("Codice_Cliente")) Then Cod_Scad_Glo = drLettura("Codice_Cliente")
                ' The payment's own ID. Every movement insert further down filters on
                ' PN_Movimenti.CodiceN equal to this value, with Tipologia 8.
                If Not IsDBNull(drLettura("Codice")) Then Cd_Vendita = drLettura("Codice")
                If Not IsDBNull(drLettura("Cd_Intestazione")) Then Cd_Intestazione = drLettura("Cd_Intestazione")
                ' A non-empty Codice_Ente means the document goes to the billing entity. Str_Err
                ' then holds the user's name and fiscal code, which is written as the document
                ' note.
                If Not IsDBNull(drLettura("Codice_Ente")) Then
                    If Not Nullo_Vuoto(drLettura("Codice_Ente")) Then
                        ' -1 follows the VB convention for True. The same value is later written
                        ' as EnteFatt on entity headers.
                        Trovato_Ente = -1
                        ' Cd_Ente selects the Anagrafica_Enti_Fattura row and becomes
                        ' Codice_Cliente of the entity's documents.
                        Cd_Ente = drLettura("Codice_Ente")
                        Str_Err = drLettura("Cognome") & " " & drLettura("Nome")
                        If Not IsDBNull(drLettura("Codice_Fisc")) Then
                            ' The fiscal code part is optional; the surname and name are
                            ' concatenated as read.
                            Str_Err = Str_Err & " - CF: " & drLettura("Codice_Fisc")
                        End If
                    Else
                        Trovato_Ente = 0
                        Cd_Ente = ""
                        Str_Err = ""
                        ' Clearing the entity note global keeps a previous entity payment's note
                        ' from carrying into a private customer's documents.
                        Note_Ente_Glo = ""
                    End If
                Else
                    Trovato_Ente = 0
                    Cd_Ente = ""
                    Str_Err = ""
                    Note_Ente_Glo = ""
                End If
                ' Both branches alias their columns to the same names, so the single read loop
                ' below serves either master table.
                If Trovato_Ente = 0 Then
                    ' Private customer. The guardian fields come from set 1 or set 2 according to
                    ' RifDoc_G and are NULL otherwise. The city is left-joined, so a missing city
                    ' does not hide the customer.
                    strSQL = "SELECT Anagrafica_Clienti.Cognome, Anagrafica_Clienti.Nome, Null AS Rag_Soc, Anagrafica_Clienti.Indirizzo, Anagrafica_Clienti.CAP, Anagrafica_Clienti.Provincia, " & _
                        "Anagrafica_Clienti.Codice_Fisc, Anagrafica_Clienti.Partita_IVA, Anagrafica_Clienti.Invio_Doc, " & _
                        "Anagrafica_Clienti.EMail, Anagrafica_Citta.Descrizione AS Citta, " & _
                        " CASE WHEN Anagrafica_Clienti.RifDoc_G=1 THEN Anagrafica_Clienti.Cognome_G WHEN Anagrafica_Clienti.RifDoc_G=2 THEN Anagrafica_Clienti.Cognome_G2 ELSE Null END AS Cognome_G, " & _
                        "CASE WHEN Anagrafica_Clienti.RifDoc_G=1 THEN Anagrafica_Clienti.Nome_G WHEN Anagrafica_Clienti.RifDoc_G=2 THEN Anagrafica_Clienti.Nome_G2 ELSE Null END AS Nome_G, " & _
                        "CASE WHEN Anagrafica_Clienti.RifDoc_G=1 THEN Anagrafica_Clienti.Codice_Fisc_G WHEN Anagrafica_Clienti.RifDoc_G=2 THEN Anagrafica_Clienti.Codice_Fisc_G2 ELSE Null END AS Codice_Fisc_G " & _
                        " FROM Anagrafica_Clienti LEFT JOIN Anagrafica_Citta ON Anagrafica_Clienti.Codice_Citta=Anagrafica_Citta.Codice_Citta " & _
                        " WHERE Anagrafica_Clienti.Codice_Cliente=" & CChrQ(Cod_Scad_Glo)
                Else
                    ' Billing entity. Cognome and the guardian fields come back NULL and are read
                    ' as empty strings.
                    strSQL = "SELECT Anagrafica_Enti_Fattura.Rag_Soc, Null AS Cognome, Anagrafica_Enti_Fattura.Nome, Anagrafica_Enti_Fattura.Indirizzo, " & _
                        "Anagrafica_Enti_Fattura.CAP, Anagrafica_Enti_Fattura.Provincia, Anagrafica_Enti_Fattura.Codice_Fisc, " & _
                        "Anagrafica_Enti_Fattura.Partita_IVA, Null AS Cognome_G, Null AS Nome_G, Null AS Codice_Fisc_G, Anagrafica_Enti_Fattura.Invio_Doc, " & _
                        "Anagrafica_Enti_Fattura.EMail, Anagrafica_Citta.Descrizione AS Citta " & _
                        " FROM Anagrafica_Enti_Fattura LEFT JOIN Anagrafica_Citta ON Anagrafica_Enti_Fattura.Codice_Citta=Anagrafica_Citta.Codice_Citta " & _
                        " WHERE Anagrafica_Enti_Fattura.Codice_Ente=" & CChrQ(Cd_Ente)
                End If
                ' The loop assigns every column on each row, so when the query returns more than
                ' one row the last one read wins.
                drLettura2 = GetReaderFromSQL(strSQL, 30)
                Do While drLettura2.Read()
                    ' Each field falls back to an empty string, or 0 for Invio_Doc. The
                    ' fiscal-code, VAT-number and guardian tests below then see an empty value
                    ' rather than DBNull.
                    If Not IsDBNull(drLettura2("Cognome")) Then AnaCognomeDoc = drLettura2("Cognome") Else AnaCognomeDoc = ""
                    If Not IsDBNull(drLettura2("Nome")) Then AnaNomeDoc = drLettura2("Nome") Else AnaNomeDoc = ""
                    If Not IsDBNull(drLettura2("Indirizzo")) Then AnaIndirizzoDoc = drLettura2("Indirizzo") Else AnaIndirizzoDoc = ""
                    If Not IsDBNull(drLettura2("CAP")) Then AnaCapDoc = drLettura2("CAP") Else AnaCapDoc = ""
                    If Not IsDBNull(drLettura2("Provincia")) Then AnaProvDoc = drLettura2("Provincia") Else AnaProvDoc = ""
                    If Not IsDBNull(drLettura2("Citta")) Then AnaCittaDoc = drLettura2("Citta") Else AnaCittaDoc = ""
                    If Not IsDBNull(drLettura2("Codice_Fisc")) Then AnaCodFiscDoc = drLettura2("Codice_Fisc") Else AnaCodFiscDoc = ""
                    If Not IsDBNull(drLettura2("Partita_IVA")) Then AnaIvaDoc = drLettura2("Partita_IVA") Else AnaIvaDoc = ""
                    If Not IsDBNull(drLettura2("Cognome_G")) Then AnaCognomeDoc_G = drLettura2("Cognome_G") Else AnaCognomeDoc_G = ""
                    If Not IsDBNull(drLettura2("Nome_G")) Then AnaNomeDoc_G = drLettura2("Nome_G") Else AnaNomeDoc_G = ""
                    If Not IsDBNull(drLettura2("Codice_Fisc_G")) Then AnaCodFiscDoc_G = drLettura2("Codice_Fisc_G") Else AnaCodFiscDoc_G = ""
                    If Not IsDBNull(drLettura2("Rag_Soc")) Then RagSocDoc = drLettura2("Rag_Soc") Else RagSocDoc = ""
                    ' Invio_Doc of the customer or entity. A nonzero value together with sending
                    ' on is what later triggers printing, the PDF and the e-mail.
                    If Not IsDBNull(drLettura2("Invio_Doc")) Then Invio_Documenti = drLettura2("Invio_Doc") Else Invio_Documenti = 0
                    ' The address is checked only while sending is on. A missing or invalid
                    ' address turns sending off for this payment.
                    If Conferma_Email = True Then
                        If Not IsDBNull(drLettura2("EMail")) Then
                            Email_Cliente = drLettura2("EMail")
                            ' ValidateEmail decides whether the address is usable. Its result is
                            ' kept in trovato only to switch sending off for this payment.
                            trovato = ValidateEmail(Email_Cliente)
                            If trovato = False Then Conferma_Email = False
                        Else
                            Email_Cliente = ""
                            Conferma_Email = False
                        End If
                    End If
                Loop
                ' Closed before drLettura2 is reused to read the header flags.
                drLettura2.Close()
                drLettura2 = Nothing

                If Trovato_Ente = 0 Then
                    ' A private customer without a fiscal code gets no document; GoTo succ moves
                    ' on to the next payment. An entity is skipped only when both fiscal code and
                    ' VAT number are empty.
                    If (Nullo_Vuoto(AnaCodFiscDoc)) Then GoTo succ
                    ' DesIntestazDoc is used only as Dati_Cliente in the operator log entries, not
                    ' on the printed heading.
                    DesIntestazDoc = AnaCognomeDoc & " " & AnaNomeDoc
                Else
                    If (Nullo_Vuoto(AnaCodFiscDoc)) And (Nullo_Vuoto(AnaIvaDoc)) Then GoTo succ
                    ' For an entity the heading is the company name followed by the entity's Nome
                    ' column.
                    DesIntestazDoc = RagSocDoc & " " & AnaNomeDoc
                    ' Putting the company name in AnaCognomeDoc makes the print block and the
                    ' %cognome% placeholder show it.
                    AnaCognomeDoc = RagSocDoc
                End If

                ' Each payment starts with no document type (0): only its own header's flags set one.
                Gest_FA = 0
                ' Reset for each payment, so a header without rows leaves both flags at 0 and no
                ' document type.
                Gest_RI = 0
                TipoDoc_Finale = 0
                ' The header read here is the one copied from the payment's sale. Its number is
                ' concatenated into the SQL text as is.
                strSQL = "SELECT Descrizione, Gestione_Fatture, Gestione_Ricevute " & _
                    " FROM Anagrafica_Intestazioni_FA " & _
                    " WHERE Cd_Intestazione=" & Cd_Intestazione
                drLettura2 = GetReaderFromSQL(strSQL, 30)
                Do While drLettura2.Read()
                    If Not IsDBNull(drLettura2("Gestione_Fatture")) Then Gest_FA = drLettura2("Gestione_Fatture")
                    If Not IsDBNull(drLettura2("Gestione_Ricevute")) Then Gest_RI = drLettura2("Gestione_Ricevute")
                    ' DesRagSoc_Glo takes the header's description. If several rows match, the
                    ' last non-NULL one is kept.
                    If Not IsDBNull(drLettura2("Descrizione")) Then DesRagSoc_Glo = drLettura2("Descrizione")
                Loop
                drLettura2.Close()
                ' Released before drLettura2 is reused for the VAT fill and package copies.
                drLettura2 = Nothing

                ' A value of 2 in Gestione_Fatture or Gestione_Ricevute picks the document type.
                ' The invoice wins when both are 2. TipoDoc_Finale: 1 = receipt, 2 = invoice.
                If Gest_FA = 2 And Gest_RI = 2 Then
                    ' The invoice result is the same whether only Gestione_Fatture is 2 or both
                    ' are, so the receipt is chosen only when Gestione_Fatture is not 2.
                    TipoDoc_Finale = 2
                Else
                    If Gest_FA = 2 Then
                        TipoDoc_Finale = 2
                    Else
                        If Gest_RI = 2 Then
                            TipoDoc_Finale = 1
                        End If
                    End If
                End If

                ' The movement work table is rebuilt for every payment, so lines left over from
                ' the previous payment are cleared here.
                strSQL = "DELETE FROM wTmp_MovimentiPN "
                ' Cleared even when no document type was chosen, so stale lines from the previous
                ' payment can never reach a document.
                Call RunCommandFromSQL(strSQL, 30)
                ' With TipoDoc_Finale 0 neither case runs. Nothing is inserted, every later step
                ' works on an empty table, and no document is written for this payment.
                Select Case TipoDoc_Finale
                    Case 1
                        ' The default RI counter is kept for lines that end up without a counter.
                        CodiceContatoreDoc = DLookupQ("CodiceContatore", "Contatori_Fatture_Testate", "TipoFattura='RI' And [Default]<>0")
                        ' Loads the payment movements (Tipologia 8) whose CodiceN is this
                        ' payment's ID, all flagged selected (-1). For receipts Data_Mov is taken
                        ' from Data_Pagamento.
                        strSQL = "INSERT INTO wTmp_MovimentiPN_SQL (ID,Data_Mov,Codice_Cliente,Tipologia,DesTipologia,Codice_Struttura,Qta,Importo,Selezionato,Codice_Abbonamento,Scorporo,Cd_Transazione,CodiceN,Prezzo_Unitario,Cd_IVA,Importo_Sconto,Causale,Cognome,Nome,Codice_Ente,ID_Pacchetto,Tipo_Scadenza) " & _
                            " SELECT PN_Movimenti.ID, PN_Movimenti.Data_Pagamento, PN_Movimenti.Codice_Cliente, PN_Movimenti.Tipologia, wCab_TipiMovimenti.Descrizione, PN_Movimenti.Codice_Struttura, PN_Movimenti.Qta, " & _
                            "PN_Movimenti.Importo, -1, PN_Movimenti.Codice_Abbonamento, -1, PN_Movimenti.Cd_Transazione, PN_Movimenti.CodiceN, PN_Movimenti.Prezzo_Unitario, PN_Movimenti.Cd_IVA, PN_Movimenti.Importo_Sconto, PN_Movimenti.Causale, Anagrafica_Clienti.Cognome, Anagrafica_Clienti.Nome, PN_Movimenti.Codice_Cliente, PN_Movimenti.ID_Pacchetto, PN_Movimenti.Tipo_Scadenza " & _
                            " FROM (PN_Movimenti LEFT JOIN Anagrafica_Clienti ON PN_Movimenti.Codice_Cliente=Anagrafica_Clienti.Codice_Cliente) LEFT JOIN wCab_TipiMovimenti ON PN_Movimenti.Tipologia=wCab_TipiMovimenti.Codice_Tipo " & _
                            " WHERE PN_Movimenti.Tipologia=8 AND PN_Movimenti.CodiceN=" & Cd_Vendita
                        ' Selezionato and Scorporo are both written as -1. Codice_Ente takes the
                        ' movement's customer code, and Codice and Cd_Intestazione are left for
                        ' the counter and header steps below.
                        Call RunCommandFromSQL(strSQL, 30)
                        ' Every movement starts selected. The updates below clear the ones already
                        ' on a receipt that has Storno = 0. A document line whose ID appears as
                        ' ID_Prov of another line does not count.
                        strSQL = "UPDATE wTmp_MovimentiPN " & _
                            " SET wTmp_MovimentiPN.Selezionato = 0 " & _
                            " FROM wTmp_MovimentiPN, Righe_Ricevute, Ricevute " & _
                            " WHERE wTmp_MovimentiPN.ID = Righe_Ricevute.ID_Movimento AND Righe_Ricevute.Codice=Ricevute.Codice AND Righe_Ricevute.CodiceContatore=Ricevute.CodiceContatore AND Ricevute.Storno=0 " & _
                            " AND Righe_Ricevute.ID Not In (SELECT Righe_Ricevute.ID_Prov FROM Righe_Ricevute WHERE Righe_Ricevute.ID_Prov>0)"
                        ' Receipts whose Storno is not 0 do not clear anything, so their movements
                        ' can go on a new receipt.
                        Call RunCommandFromSQL(strSQL, 30)
                        ' Checks against invoice lines whose header has Chiusa = 0. Without a
                        ' transaction the match is on the movement ID. With a transaction it is on
                        ' the paying movement (ID_Pagamento), or, when ID_Pagamento is 0, on the
                        ' transaction alone. In that last case one such line clears every movement
                        ' of the transaction.
                        strSQL = "UPDATE wTmp_MovimentiPN " & _
                            " SET wTmp_MovimentiPN.Selezionato = 0 " & _
                            " FROM wTmp_MovimentiPN, Righe_FA, Testate_FA " & _
                            " WHERE (wTmp_MovimentiPN.Cd_Transazione=0 AND wTmp_MovimentiPN.ID = Righe_FA.ID_Movimento) AND Righe_FA.Codice=Testate_FA.Codice AND Righe_FA.CodiceContatore=Testate_FA.CodiceContatore AND Testate_FA.Chiusa=0 " & _
                            " AND Righe_FA.ID Not In (SELECT Righe_FA.ID_Prov FROM Righe_FA WHERE Righe_FA.ID_Prov>0)"
                        Call RunCommandFromSQL(strSQL, 30)
                        strSQL = "UPDATE wTmp_MovimentiPN " & _
                            " SET wTmp_MovimentiPN.Selezionato = 0 " & _
                            " FROM wTmp_MovimentiPN, Righe_FA, Testate_FA " & _
                            " WHERE wTmp_MovimentiPN.Cd_Transazione>0 AND wTmp_MovimentiPN.Cd_Transazione=Righe_FA.Cd_Transazione AND Righe_FA.ID_Pagamento>0 AND wTmp_MovimentiPN.ID = Righe_FA.ID_Pagamento AND Righe_FA.Codice=Testate_FA.Codice AND Righe_FA.CodiceContatore=Testate_FA.CodiceContatore AND Testate_FA.Chiusa=0 " & _
                            " AND Righe_FA.ID Not In (SELECT Righe_FA.ID_Prov FROM Righe_FA WHERE Righe_FA.ID_Prov>0)"
                        Call RunCommandFromSQL(strSQL, 30)
                        strSQL = "UPDATE wTmp_MovimentiPN " & _
                            " SET wTmp_MovimentiPN.Selezionato = 0 " & _
                            " FROM wTmp_MovimentiPN, Righe_FA, Testate_FA " & _
                            " WHERE wTmp_MovimentiPN.Cd_Transazione>0 AND wTmp_MovimentiPN.Cd_Transazione=Righe_FA.Cd_Transazione AND Righe_FA.ID_Pagamento=0" & _
                            " AND Righe_FA.Codice=Testate_FA.Codice AND Righe_FA.CodiceContatore=Testate_FA.CodiceContatore AND Testate_FA.Chiusa=0 " & _
                            " AND Righe_FA.ID Not In (SELECT Righe_FA.ID_Prov FROM Righe_FA WHERE Righe_FA.ID_Prov>0)"
                        ' Only invoice headers with Chiusa = 0 clear movements. A movement
                        ' invoiced under a header whose Chiusa is nonzero stays selected.
                        Call RunCommandFromSQL(strSQL, 30)

                    Case 2
                        ' The default FA counter for lines without a counter. The invoice loads
                        ' Data_Mov from the movement itself.
                        CodiceContatoreDoc = DLookupQ("CodiceContatore", "Contatori_Fatture_Testate", "TipoFattura='FA' And [Default]<>0")
                        ' Same column list and filter as the receipt insert; only the source of
                        ' Data_Mov differs.
                        strSQL = "INSERT INTO wTmp_MovimentiPN_SQL (ID,Data_Mov,Codice_Cliente,Tipologia,DesTipologia,Codice_Struttura,Qta,Importo,Selezionato,Codice_Abbonamento,Scorporo,Cd_Transazione,CodiceN,Prezzo_Unitario,Cd_IVA,Importo_Sconto,Causale,Cognome,Nome,Codice_Ente,ID_Pacchetto,Tipo_Scadenza) " & _
                            " SELECT PN_Movimenti.ID, PN_Movimenti.Data_Mov, PN_Movimenti.Codice_Cliente, PN_Movimenti.Tipologia, wCab_TipiMovimenti.Descrizione, PN_Movimenti.Codice_Struttura, PN_Movimenti.Qta, " & _
                            "PN_Movimenti.Importo, -1, PN_Movimenti.Codice_Abbonamento, -1, PN_Movimenti.Cd_Transazione, PN_Movimenti.CodiceN, PN_Movimenti.Prezzo_Unitario, PN_Movimenti.Cd_IVA, PN_Movimenti.Importo_Sconto, PN_Movimenti.Causale, Anagrafica_Clienti.Cognome, Anagrafica_Clienti.Nome, PN_Movimenti.Codice_Cliente, PN_Movimenti.ID_Pacchetto, PN_Movimenti.Tipo_Scadenza " & _
                            " FROM (PN_Movimenti LEFT JOIN Anagrafica_Clienti ON PN_Movimenti.Codice_Cliente=Anagrafica_Clienti.Codice_Cliente) LEFT JOIN wCab_TipiMovimenti ON PN_Movimenti.Tipologia=wCab_TipiMovimenti.Codice_Tipo " & _
                            " WHERE PN_Movimenti.Tipologia=8 AND PN_Movimenti.CodiceN=" & Cd_Vendita
                        Call RunCommandFromSQL(strSQL, 30)

                        ' For invoices only the transaction-based checks are made, plus receipts
                        ' matched on both transaction and movement.
                        strSQL = "UPDATE wTmp_MovimentiPN " & _
                            " SET wTmp_MovimentiPN.Selezionato = 0 " & _
                            " FROM wTmp_MovimentiPN, Righe_FA, Testate_FA " & _
                            " WHERE wTmp_MovimentiPN.Cd_Transazione>0 AND wTmp_MovimentiPN.Cd_Transazione=Righe_FA.Cd_Transazione AND Righe_FA.ID_Pagamento>0 AND wTmp_MovimentiPN.ID = Righe_FA.ID_Pagamento AND Righe_FA.Codice=Testate_FA.Codice AND Righe_FA.CodiceContatore=Testate_FA.CodiceContatore AND Testate_FA.Chiusa=0 " & _
                            " AND Righe_FA.ID Not In (SELECT Righe_FA.ID_Prov FROM Righe_FA WHERE Righe_FA.ID_Prov>0)"
                        Call RunCommandFromSQL(strSQL, 30)
                        strSQL = "UPDATE wTmp_MovimentiPN " & _
                            " SET wTmp_MovimentiPN.Selezionato = 0 " & _
                            " FROM wTmp_MovimentiPN, Righe_FA, Testate_FA " & _
                            " WHERE wTmp_MovimentiPN.Cd_Transazione>0 AND wTmp_MovimentiPN.Cd_Transazione=Righe_FA.Cd_Transazione AND Righe_FA.ID_Pagamento=0" & _
                            " AND Righe_FA.Codice=Testate_FA.Codice AND Righe_FA.CodiceContatore=Testate_FA.CodiceContatore AND Testate_FA.Chiusa=0 " & _
                            " AND Righe_FA.ID Not In (SELECT Righe_FA.ID_Prov FROM Righe_FA WHERE Righe_FA.ID_Prov>0)"
                        Call RunCommandFromSQL(strSQL, 30)
                        strSQL = "UPDATE wTmp_MovimentiPN " & _
                            " SET wTmp_MovimentiPN.Selezionato = 0 " & _
                            " FROM wTmp_MovimentiPN, Righe_Ricevute, Ricevute " & _
                            " WHERE wTmp_MovimentiPN.Cd_Transazione>0 AND wTmp_MovimentiPN.Cd_Transazione=Righe_Ricevute.Cd_Transazione AND wTmp_MovimentiPN.ID=Righe_Ricevute.ID_Movimento AND Righe_Ricevute.Codice=Ricevute.Codice AND Righe_Ricevute.CodiceContatore=Ricevute.CodiceContatore AND Ricevute.Storno=0 " & _
                            " AND Righe_Ricevute.ID Not In (SELECT Righe_Ricevute.ID_Prov FROM Righe_Ricevute WHERE Righe_Ricevute.ID_Prov>0)"
                        ' Unlike the receipt path's own receipt check, this one also requires the
                        ' receipt line to carry the movement's transaction.
                        Call RunCommandFromSQL(strSQL, 30)
                End Select

                ' From here on the work table holds only movements not yet on a document.
                strSQL = "DELETE FROM wTmp_MovimentiPN " & _
                    " WHERE Selezionato=0"
                ' After this delete every remaining row has Selezionato -1. The later Selezionato
                ' <> 0 filters still matter, because the package copy below can set rows to 0.
                Call RunCommandFromSQL(strSQL, 30)

                ' Counter and header are resolved separately for each document type.
                Select Case TipoDoc_Finale
                    Case 1
                        ' For receipts the counter comes from Vendite_Doc.CodiceContatore_RI.
                        ' Lines left without a header take the one of the payment's sale.
                        strSQL = "UPDATE wTmp_MovimentiPN " & _
                            " SET wTmp_MovimentiPN.Cd_Intestazione = Vendite_Doc.Cd_Intestazione, wTmp_MovimentiPN.Codice = Vendite_Doc.CodiceContatore_RI " & _
                            " FROM wTmp_MovimentiPN INNER JOIN Vendite_Doc ON wTmp_MovimentiPN.Cd_Transazione=Vendite_Doc.Cd_Transazione " & _
                            " WHERE wTmp_MovimentiPN.Selezionato <> 0"
                        ' Both columns are overwritten where the transaction has a Vendite_Doc
                        ' row. Other lines keep Codice and Cd_Intestazione as the insert left
                        ' them.
                        Call RunCommandFromSQL(strSQL, 30)
                        strSQL = "UPDATE wTmp_MovimentiPN " & _
                            " SET wTmp_MovimentiPN.Codice = Gestione_Documenti.CodiceContatore " & _
                            " FROM wTmp_MovimentiPN, Gestione_Documenti " & _
                            " WHERE (wTmp_MovimentiPN.Tipologia = Gestione_Documenti.Tipologia) AND (wTmp_MovimentiPN.Codice_Struttura = Gestione_Documenti.Codice) AND wTmp_MovimentiPN.Tipologia In (5,15) AND Gestione_Documenti.Documento='RI' AND wTmp_MovimentiPN.Selezionato <> 0"
                        ' The Gestione_Documenti mapping runs after Vendite_Doc, so where both
                        ' match the mapping's counter wins.
                        Call RunCommandFromSQL(strSQL, 30)
                        strSQL = "UPDATE wTmp_MovimentiPN " & _
                            " SET wTmp_MovimentiPN.Cd_Intestazione = " & Num_SqlQ(Cd_Intestazione) & " WHERE wTmp_MovimentiPN.Cd_Intestazione=0 AND wTmp_MovimentiPN.Selezionato <> 0 "
                        Call RunCommandFromSQL(strSQL, 30)
                        ' With Obbligo_Doc_Associati = 0, lines still without a counter go on the
                        ' default counter. Otherwise they are deleted further down and produce no
                        ' document.
                        If Obbligo_Doc_Associati = 0 Then
                            strSQL = "UPDATE wTmp_MovimentiPN " & _
                                " SET wTmp_MovimentiPN.Codice = " & CChrQ(CodiceContatoreDoc) & " WHERE (wTmp_MovimentiPN.Codice Is Null OR wTmp_MovimentiPN.Codice='') AND wTmp_MovimentiPN.Selezionato <> 0 "
                            ' The default RI counter read earlier is quoted with CChrQ. Only lines
                            ' whose Codice is NULL or empty are touched.
                            Call RunCommandFromSQL(strSQL, 30)
                        Else

                        End If


                    ' Invoice path. Payment movements are not documented as they are; they are
                    ' rebuilt into one line per sale row they pay for.
                    Case 2
                        strSQL = "DELETE FROM wTmp_CalcoloIva"
                        ' wTmp_CalcoloIva serves here as the breakdown of payments over sale rows.
                        ' It is emptied again later before each receipt breakdown and each invoice
                        ' re-expansion.
                        Call RunCommandFromSQL(strSQL, 30)
                        strSQL = "SELECT ID, Cd_Transazione, Importo AS TotRic " & _
                            " FROM wTmp_MovimentiPN " & _
                            " WHERE Tipologia In (8, 14)"
                        ' Reads the payment movements still selected in the work table. Each row
                        ' drives two inserts, one for full sales and one for partial ones.
                        drLettura2 = GetReaderFromSQL(strSQL, 30)
                        Do While drLettura2.Read()
                            ' Each payment movement (types 8 and 14) is broken down over the sale
                            ' rows of its transaction in Gestione_Vendite. A row at Perc_Vendita =
                            ' 100 takes the whole paid amount. ID keeps the payment movement, and
                            ' ID_Pacchetto goes to Codice2.
                            strSQL = "INSERT INTO wTmp_CalcoloIva_SQL (ID, Tipologia, Codice, Cd_Transazione, DesVendita, Importo, Imponibile, Iva, Codice2) " & _
                                " SELECT " & drLettura2("ID") & ", Tipologia, Codice, Cd_Transazione, DesVendita, " & _
                                Num_SqlQ(drLettura2("TotRic")) & ", 0, 0, ID_Pacchetto " & _
                                " FROM Gestione_Vendite " & _
                                " WHERE Cd_Transazione=" & drLettura2("Cd_Transazione") & _
                                " AND Perc_Vendita=100 " & _
                                " GROUP BY Cd_Transazione, ID, Tipologia, Codice, DesVendita, ID_Pacchetto"
                            ' ID in the GROUP BY keeps one breakdown row per qualifying sale row,
                            ' even when two rows share type, code and description.
                            Call RunCommandFromSQL(strSQL, 30)
                            ' Sales with Perc_Vendita below 100 get that share of the paid amount.
                            ' Example: a payment of 200.00 split over sale rows at 60 and 40 gives
                            ' 120.00 and 80.00.
                            strSQL = "INSERT INTO wTmp_CalcoloIva_SQL (ID, Tipologia, Codice, Cd_Transazione, DesVendita, Importo, Imponibile, Iva, Codice2) " & _
                                " SELECT " & drLettura2("ID") & ", Tipologia, Codice, Cd_Transazione, DesVendita, " & _
                                "((" & Num_SqlQ(drLettura2("TotRic")) & "/100.00)*Perc_Vendita), 0, 0, ID_Pacchetto " & _
                                " FROM Gestione_Vendite " & _
                                " WHERE Cd_Transazione=" & drLettura2("Cd_Transazione") & _
                                " AND Perc_Vendita<100 " & _
                                " GROUP BY Cd_Transazione, ID, Tipologia, Codice, DesVendita, Perc_Vendita, ID_Pacchetto"
                            ' Together with the insert above, each sale row of the transaction
                            ' appears once: Perc_Vendita = 100 there and below 100 here.
                            Call RunCommandFromSQL(strSQL, 30)
                        Loop
                        drLettura2.Close()
                        ' Released before the Codice rewrite, which works on the finished
                        ' breakdown.
                        drLettura2 = Nothing

                        ' Rewrites Codice from the sale code to the ID of the PN_Movimenti row
                        ' with that CodiceN in the same transaction, and takes its Tipologia. The
                        ' two inserts that follow join on Codice = PN_Movimenti.ID, so this update
                        ' has to come between the breakdown loop and those inserts.
                        strSQL = "UPDATE wTmp_CalcoloIva " & _
                            " SET wTmp_CalcoloIva.Tipologia=PN_Movimenti.Tipologia, wTmp_CalcoloIva.Codice=PN_Movimenti.ID " & _
                            " FROM wTmp_CalcoloIva INNER JOIN PN_Movimenti ON wTmp_CalcoloIva.Cd_Transazione=PN_Movimenti.Cd_Transazione AND wTmp_CalcoloIva.Codice=PN_Movimenti.CodiceN"
                        Call RunCommandFromSQL(strSQL, 30)
                        ' Builds the per-sale invoice lines from the breakdown. This statement
                        ' takes package sales (Codice2 = ID_Pacchetto > 0, matched on the
                        ' movement's ID_Pacchetto); the next one takes sales with Codice2 = 0.
                        ' Prezzo_Unitario is the share over Qta, e.g. 120.00 over Qta 3 gives
                        ' 40.00. IDRif keeps the paying movement's ID and is later written to
                        ' Righe_FA.ID_Pagamento. That is the value the already-invoiced checks
                        ' match on, so the same payment is not invoiced twice.
                        strSQL = "INSERT INTO wTmp_MovimentiPN_SQL (ID, Data_Mov, Codice_Cliente, Tipologia, DesTipologia, Codice_Struttura, Qta, Importo, Selezionato, " & _
                            "Codice_Abbonamento, Scorporo, Cd_Transazione, CodiceN, Codice2N, Prezzo_Unitario, Cd_IVA, Importo_Sconto, Causale, Codice_Ente, ID_Pacchetto, IDRif) " & _
                            " SELECT PN_Movimenti.ID, PN_Movimenti.Data_Mov, PN_Movimenti.Codice_Cliente, PN_Movimenti.Tipologia, wCab_TipiMovimenti.Descrizione, PN_Movimenti.Codice_Struttura, PN_Movimenti.Qta, " & _
                            "wTmp_CalcoloIva.Importo, -1, PN_Movimenti.Codice_Abbonamento, -1, PN_Movimenti.Cd_Transazione, PN_Movimenti.CodiceN, PN_Movimenti.Codice2N, " & _
                            "(wTmp_CalcoloIva.Importo/PN_Movimenti.Qta), PN_Movimenti.Cd_IVA, PN_Movimenti.Importo_Sconto, " & _
                            "PN_Movimenti.Causale, PN_Movimenti.Codice_Cliente, PN_Movimenti.ID_Pacchetto, wTmp_CalcoloIva.ID " & _
                            " FROM wTmp_CalcoloIva INNER JOIN PN_Movimenti ON wTmp_CalcoloIva.Codice2=PN_Movimenti.ID_Pacchetto AND wTmp_CalcoloIva.Codice=PN_Movimenti.ID " & _
                            "INNER JOIN wCab_TipiMovimenti ON PN_Movimenti.Tipologia=wCab_TipiMovimenti.Codice_Tipo " & _
                            " WHERE wTmp_CalcoloIva.Cd_Transazione=PN_Movimenti.Cd_Transazione AND wTmp_CalcoloIva.Codice2>0"
                        ' Both inserts inner-join wCab_TipiMovimenti, so a movement whose
                        ' Tipologia is missing there produces no invoice line. Prezzo_Unitario
                        ' divides by the movement's Qta.
                        Call RunCommandFromSQL(strSQL, 30)
                        strSQL = "INSERT INTO wTmp_MovimentiPN_SQL (ID, Data_Mov, Codice_Cliente, Tipologia, DesTipologia, Codice_Struttura, Qta, Importo, Selezionato, " & _
                            "Codice_Abbonamento, Scorporo, Cd_Transazione, CodiceN, Codice2N, Prezzo_Unitario, Cd_IVA, Importo_Sconto, Causale, Codice_Ente, ID_Pacchetto, IDRif) " & _
                            " SELECT PN_Movimenti.ID, PN_Movimenti.Data_Mov, PN_Movimenti.Codice_Cliente, PN_Movimenti.Tipologia, wCab_TipiMovimenti.Descrizione, PN_Movimenti.Codice_Struttura, PN_Movimenti.Qta, " & _
                            "wTmp_CalcoloIva.Importo, -1, PN_Movimenti.Codice_Abbonamento, -1, PN_Movimenti.Cd_Transazione, PN_Movimenti.CodiceN, PN_Movimenti.Codice2N, " & _
                            "(wTmp_CalcoloIva.Importo/PN_Movimenti.Qta), PN_Movimenti.Cd_IVA, PN_Movimenti.Importo_Sconto, " & _
                            "PN_Movimenti.Causale, PN_Movimenti.Codice_Cliente, PN_Movimenti.ID_Pacchetto, wTmp_CalcoloIva.ID " & _
                            " FROM wTmp_CalcoloIva INNER JOIN PN_Movimenti ON wTmp_CalcoloIva.Codice=PN_Movimenti.ID " & _
                            "INNER JOIN wCab_TipiMovimenti ON PN_Movimenti.Tipologia=wCab_TipiMovimenti.Codice_Tipo " & _
                            " WHERE wTmp_CalcoloIva.Cd_Transazione=PN_Movimenti.Cd_Transazione AND wTmp_CalcoloIva.Codice2=0"
                        ' Sales with Codice2 = 0 need no package match. Package shares are
                        ' excluded here, so no breakdown row is inserted twice.
                        Call RunCommandFromSQL(strSQL, 30)

                        ' The payment movements have now been replaced by the per-sale lines built
                        ' above and must not be documented a second time.
                        strSQL = "DELETE FROM wTmp_MovimentiPN " & _
                            " WHERE Tipologia In (8, 14) AND Selezionato<>0"
                        ' Only the selected payment rows are removed. The per-sale lines inserted
                        ' above carry the sale movement's own Tipologia.
                        Call RunCommandFromSQL(strSQL, 30)

                        ' Adds one summary row per package and per paying movement (IDRif is in
                        ' the GROUP BY). The row has Tipologia 0, ID = ID_Pacchetto, and Importo
                        ' and Prezzo_Unitario summed over the package's lines. These rows only
                        ' carry VAT, counter and header to the package lines further down, and are
                        ' deleted before any document is written.
                        strSQL = "INSERT INTO wTmp_MovimentiPN_SQL (ID,Data_Mov,Codice_Cliente,Tipologia,DesTipologia,Codice_Struttura,Qta,Importo,Perc_Provv,Selezionato,Codice_Abbonamento,Scorporo,Cd_Transazione,CodiceN,Codice2N,Prezzo_Unitario,Cd_IVA,Importo_Sconto,Causale,Codice_Ente,ID_Pacchetto,DesVendita,Codice,Cd_Intestazione) " & _
                            " SELECT ID_Pacchetto, Data_Mov, Codice_Cliente, 0, 'PACCHETTO INTEGRATIVO', Codice_Abbonamento, Qta, SUM(Importo), Perc_Provv, -1, Codice_Abbonamento, -1, Cd_Transazione, 0, 0, SUM(Prezzo_Unitario), Cd_IVA, Importo_Sconto, Causale, Codice_Cliente, ID_Pacchetto, DesVendita, Codice, Cd_Intestazione " & _
                            " FROM wTmp_MovimentiPN " & _
                            " WHERE ID_Pacchetto>0 AND Selezionato<>0 " & _
                            " GROUP BY ID_Pacchetto, Data_Mov, Codice_Cliente, Codice_Abbonamento, Qta, Perc_Provv, Codice_Abbonamento, Cd_Transazione, Cd_IVA, Importo_Sconto, Causale, Codice_Cliente, ID_Pacchetto, DesVendita, Codice, Cd_Intestazione, IDRif"
                        ' Qta and Codice_Abbonamento are grouping columns, so package lines with
                        ' different quantities give separate summary rows. Codice_Abbonamento is
                        ' copied into Codice_Struttura as the package code.
                        Call RunCommandFromSQL(strSQL, 30)
                        ' Counter precedence for invoice lines: Vendite_Doc.CodiceContatore_FA
                        ' first, then the Gestione_Documenti mappings below, which overwrite it
                        ' where they match. Type and structure are used for 0–3, 5 and 15, the
                        ' subscription code for 4, 8 and 14, and Cd_Centro against ID_Scadenza for
                        ' the fixed deadlines. The default counter comes last and fills only empty
                        ' ones.
                        strSQL = "UPDATE wTmp_MovimentiPN " & _
                            " SET wTmp_MovimentiPN.Cd_Intestazione = Vendite_Doc.Cd_Intestazione, wTmp_MovimentiPN.Codice = Vendite_Doc.CodiceContatore_FA " & _
                            " FROM wTmp_MovimentiPN INNER JOIN Vendite_Doc ON wTmp_MovimentiPN.Cd_Transazione=Vendite_Doc.Cd_Transazione " & _
                            " WHERE wTmp_MovimentiPN.Selezionato <> 0"
                        Call RunCommandFromSQL(strSQL, 30)
                        strSQL = "UPDATE wTmp_MovimentiPN " & _
                            " SET wTmp_MovimentiPN.Codice = Gestione_Documenti.CodiceContatore " & _
                            " FROM wTmp_MovimentiPN, Gestione_Documenti " & _
                            " WHERE (wTmp_MovimentiPN.Tipologia = Gestione_Documenti.Tipologia) AND (wTmp_MovimentiPN.Codice_Struttura = Gestione_Documenti.Codice) AND wTmp_MovimentiPN.Tipologia In (0,1,2,3,5,15) AND Gestione_Documenti.Documento='FA' AND wTmp_MovimentiPN.Selezionato <> 0"
                        ' For summary rows (type 0) the structure code is the package code copied
                        ' from Codice_Abbonamento, so packages map through Gestione_Documenti like
                        ' structures, courses and services.
                        Call RunCommandFromSQL(strSQL, 30)
                        strSQL = "UPDATE wTmp_MovimentiPN " & _
                            " SET wTmp_MovimentiPN.Codice = Gestione_Documenti.CodiceContatore " & _
                            " FROM wTmp_MovimentiPN, Gestione_Documenti " & _
                            " WHERE (wTmp_MovimentiPN.Codice_Abbonamento = Gestione_Documenti.Codice) AND wTmp_MovimentiPN.Tipologia In (4,8,14) AND Gestione_Documenti.Documento='FA' AND wTmp_MovimentiPN.Selezionato <> 0 "
                        ' Matches the subscription code against Gestione_Documenti.Codice without
                        ' a Tipologia condition on the mapping row.
                        Call RunCommandFromSQL(strSQL, 30)
                        strSQL = "UPDATE wTmp_MovimentiPN " & _
                            " SET wTmp_MovimentiPN.Codice = Gestione_Documenti.CodiceContatore " & _
                            " FROM wTmp_MovimentiPN, Gestione_Documenti " & _
                            " WHERE (wTmp_MovimentiPN.Tipologia = Gestione_Documenti.Tipologia) AND (wTmp_MovimentiPN.Cd_Centro = Gestione_Documenti.ID_Scadenza) AND wTmp_MovimentiPN.Tipologia In (9,10,11,12,21,22,23) AND Gestione_Documenti.Documento='FA' AND wTmp_MovimentiPN.Selezionato <> 0 "
                        ' The fixed-deadline mapping needs both Tipologia and Cd_Centro to match a
                        ' Gestione_Documenti row of type FA.
                        Call RunCommandFromSQL(strSQL, 30)
                        If Obbligo_Doc_Associati = 0 Then
                            strSQL = "UPDATE wTmp_MovimentiPN " & _
                                " SET wTmp_MovimentiPN.Codice = " & CChrQ(CodiceContatoreDoc) & " WHERE (wTmp_MovimentiPN.Codice Is Null OR wTmp_MovimentiPN.Codice='') AND wTmp_MovimentiPN.Selezionato <> 0 "
                            ' Same default fill as the receipt path, using the FA default counter
                            ' loaded at the start of this payment's invoice case.
                            Call RunCommandFromSQL(strSQL, 30)
                        End If

                        ' Header precedence: Vendite_Doc (set just above, unconditionally), then
                        ' Gestione_Ragioni_Sociali, and finally the payment's own header. The
                        ' later steps only fill lines still at 0.
                        strSQL = "UPDATE wTmp_MovimentiPN " & _
                            " SET wTmp_MovimentiPN.Cd_Intestazione = Gestione_Ragioni_Sociali.Cd_Intestazione " & _
                            " FROM wTmp_MovimentiPN, Gestione_Ragioni_Sociali " & _
                            " WHERE (wTmp_MovimentiPN.Cd_Intestazione=0) AND (wTmp_MovimentiPN.Tipologia = Gestione_Ragioni_Sociali.Tipologia) AND (wTmp_MovimentiPN.Codice_Struttura = Gestione_Ragioni_Sociali.Codice) AND wTmp_MovimentiPN.Tipologia In (0,1,2,3,5,7) AND wTmp_MovimentiPN.Selezionato <> 0"
                        ' Types 0–3, 5 and 7 match the company-name mapping on type and structure
                        ' code, and only while the header is still 0.
                        Call RunCommandFromSQL(strSQL, 30)
                        strSQL = "UPDATE wTmp_MovimentiPN " & _
                            " SET wTmp_MovimentiPN.Cd_Intestazione = Gestione_Ragioni_Sociali.Cd_Intestazione " & _
                            " FROM wTmp_MovimentiPN, Gestione_Ragioni_Sociali " & _
                            " WHERE (wTmp_MovimentiPN.Cd_Intestazione=0) AND (wTmp_MovimentiPN.Codice_Abbonamento = Gestione_Ragioni_Sociali.Codice) AND wTmp_MovimentiPN.Tipologia=4 AND wTmp_MovimentiPN.Selezionato <> 0 "
                        ' Subscriptions match on Codice_Abbonamento alone.
                        Call RunCommandFromSQL(strSQL, 30)
                        strSQL = "UPDATE wTmp_MovimentiPN " & _
                            " SET wTmp_MovimentiPN.Cd_Intestazione = Gestione_Ragioni_Sociali.Cd_Intestazione " & _
                            " FROM wTmp_MovimentiPN, Gestione_Ragioni_Sociali " & _
                            " WHERE (wTmp_MovimentiPN.Cd_Intestazione=0) AND (wTmp_MovimentiPN.Tipologia = Gestione_Ragioni_Sociali.Tipologia) AND (wTmp_MovimentiPN.Cd_Centro = Gestione_Ragioni_Sociali.ID_Scadenza) AND wTmp_MovimentiPN.Tipologia In (9,10,11,12,21,22,23) AND wTmp_MovimentiPN.Selezionato <> 0 "
                        ' Fixed deadlines match on type and Cd_Centro against ID_Scadenza, again
                        ' only for lines still at header 0.
                        Call RunCommandFromSQL(strSQL, 30)

                        strSQL = "UPDATE wTmp_MovimentiPN " & _
                            " SET wTmp_MovimentiPN.Cd_Intestazione = " & Num_SqlQ(Cd_Intestazione) & " WHERE wTmp_MovimentiPN.Cd_Intestazione=0 AND wTmp_MovimentiPN.Selezionato <> 0 "
                        ' Last resort for lines still at 0: the header of the payment's sale, read
                        ' from wTmp_Vendite_Cassa.
                        Call RunCommandFromSQL(strSQL, 30)

                End Select

                ' Net of Perc_Provv, e.g. Importo 100.00 at Perc_Provv 10 gives 90.00. Only
                ' positive amounts are recomputed; a NULL Perc_Provv yields NULL in SQL
                ' arithmetic.
                strSQL = "UPDATE wTmp_MovimentiPN " & _
                    " SET wTmp_MovimentiPN.Importo_Sconto = (wTmp_MovimentiPN.Importo-(wTmp_MovimentiPN.Importo*(wTmp_MovimentiPN.Perc_Provv/100.00))) " & _
                    " WHERE wTmp_MovimentiPN.Importo>0"
                Call RunCommandFromSQL(strSQL, 30)

                Select Case TipoDoc_Finale
                    Case 1
                        ' Runs after the header is resolved, so the filter sees each line's final
                        ' Cd_Intestazione. For the chosen document type, a header configured with
                        ' 1 drops its lines.
                        strSQL = "DELETE wTmp_MovimentiPN " & _
                            " FROM wTmp_MovimentiPN INNER JOIN Anagrafica_Intestazioni_FA ON wTmp_MovimentiPN.Cd_Intestazione=Anagrafica_Intestazioni_FA.Cd_Intestazione " & _
                            " WHERE Anagrafica_Intestazioni_FA.Gestione_Ricevute=1"
                        ' Uses each line's resolved header, not the header that chose the document
                        ' type, so a payment can still lose some of its lines here.
                        Call RunCommandFromSQL(strSQL, 30)
                    Case 2
                        strSQL = "DELETE wTmp_MovimentiPN " & _
                            " FROM wTmp_MovimentiPN INNER JOIN Anagrafica_Intestazioni_FA ON wTmp_MovimentiPN.Cd_Intestazione=Anagrafica_Intestazioni_FA.Cd_Intestazione " & _
                            " WHERE Anagrafica_Intestazioni_FA.Gestione_Fatture=1"
                        ' Same filter for invoices, on Gestione_Fatture.
                        Call RunCommandFromSQL(strSQL, 30)
                End Select

                ' VAT is filled per movement type present. ORDER BY makes case 0 run first: the
                ' package VAT then takes precedence for types 0–3, and cases 1–3 only fill codes
                ' that are still empty.
                strSQL = "SELECT DISTINCT Tipologia " & _
                    " FROM wTmp_MovimentiPN " & _
                    " ORDER BY Tipologia"

                ' Read while the updates below change the same table. Only the Tipologia values
                ' themselves are taken from the reader.
                drLettura2 = GetReaderFromSQL(strSQL, 30)
                Do While drLettura2.Read()

                    ' Types without a Case here get a code only from the fallback after this loop,
                    ' and that fallback skips types 8 and 14.
                    Select Case drLettura2("Tipologia")
                        Case 0
                            ' Perc_Iva and Cd_Iva2 are always overwritten from the package; Cd_Iva
                            ' only when empty. The multi-package update runs second, so a code
                            ' found in both tables ends up with the multi-package values.
                            strSQL = "UPDATE wTmp_MovimentiPN " & _
                                " SET wTmp_MovimentiPN.Cd_Iva=CASE WHEN (wTmp_MovimentiPN.Cd_Iva Is Null OR wTmp_MovimentiPN.Cd_Iva='') THEN Anagrafica_Pacchetti.Cd_Iva ELSE wTmp_MovimentiPN.Cd_Iva END, wTmp_MovimentiPN.Perc_Iva=Anagrafica_Pacchetti.Perc_Iva, wTmp_MovimentiPN.Cd_Iva2=Anagrafica_Pacchetti.Cd_Iva2 " & _
                                " FROM wTmp_MovimentiPN, Anagrafica_Pacchetti " & _
                                " WHERE wTmp_MovimentiPN.Codice_Abbonamento=Anagrafica_Pacchetti.Codice_Pacchetto AND wTmp_MovimentiPN.Tipologia In (0,1,2,3)"
                            ' Packages match on Codice_Abbonamento, which the summary row carries
                            ' and each package line takes from PN_Movimenti.
                            Call RunCommandFromSQL(strSQL, 30)
                            strSQL = "UPDATE wTmp_MovimentiPN " & _
                                " SET wTmp_MovimentiPN.Cd_Iva=CASE WHEN (wTmp_MovimentiPN.Cd_Iva Is Null OR wTmp_MovimentiPN.Cd_Iva='') THEN Anagrafica_Pacchetti_Multipli.Cd_Iva ELSE wTmp_MovimentiPN.Cd_Iva END, wTmp_MovimentiPN.Perc_Iva=Anagrafica_Pacchetti_Multipli.Perc_Iva, wTmp_MovimentiPN.Cd_Iva2=Anagrafica_Pacchetti_Multipli.Cd_Iva2 " & _
                                " FROM wTmp_MovimentiPN, Anagrafica_Pacchetti_Multipli " & _
                                " WHERE wTmp_MovimentiPN.Codice_Abbonamento=Anagrafica_Pacchetti_Multipli.Codice_PacchettoM AND wTmp_MovimentiPN.Tipologia In (0,1,2,3)"
                            ' Multi-package codes are looked up in the same way, in their own
                            ' table.
                            Call RunCommandFromSQL(strSQL, 30)

                        Case 1
                            strSQL = "UPDATE wTmp_MovimentiPN " & _
                                " SET wTmp_MovimentiPN.Cd_Iva=Anagrafica_Strutture.Cd_Iva " & _
                                " FROM wTmp_MovimentiPN, Anagrafica_Strutture " & _
                                " WHERE wTmp_MovimentiPN.Codice_Struttura=Anagrafica_Strutture.Codice_Struttura AND wTmp_MovimentiPN.Tipologia=1 AND (wTmp_MovimentiPN.Cd_Iva Is Null OR wTmp_MovimentiPN.Cd_Iva='')"
                            ' Only lines still without a code are filled, which keeps any code set
                            ' by the package step in case 0.
                            Call RunCommandFromSQL(strSQL, 30)
                        Case 2
                            strSQL = "UPDATE wTmp_MovimentiPN " & _
                                " SET wTmp_MovimentiPN.Cd_Iva=Anagrafica_Corsi.Cd_Iva " & _
                                " FROM wTmp_MovimentiPN, Anagrafica_Corsi " & _
                                " WHERE wTmp_MovimentiPN.Codice_Struttura=Anagrafica_Corsi.Codice_Corso AND wTmp_MovimentiPN.Tipologia=2 AND (wTmp_MovimentiPN.Cd_Iva Is Null OR wTmp_MovimentiPN.Cd_Iva='')"
                            ' Courses, with the same fill-only-when-empty rule.
                            Call RunCommandFromSQL(strSQL, 30)
                        Case 3
                            strSQL = "UPDATE wTmp_MovimentiPN " & _
                                " SET wTmp_MovimentiPN.Cd_Iva=Anagrafica_Servizi.Cd_Iva " & _
                                " FROM wTmp_MovimentiPN, Anagrafica_Servizi " & _
                                " WHERE wTmp_MovimentiPN.Codice_Struttura=Anagrafica_Servizi.Codice_Servizio AND wTmp_MovimentiPN.Tipologia=3 AND (wTmp_MovimentiPN.Cd_Iva Is Null OR wTmp_MovimentiPN.Cd_Iva='')"
                            ' Services, with the same rule.
                            Call RunCommandFromSQL(strSQL, 30)
                        Case 4
                            strSQL = "UPDATE wTmp_MovimentiPN " & _
                                " SET wTmp_MovimentiPN.Cd_Iva=CASE WHEN (wTmp_MovimentiPN.Cd_Iva Is Null OR wTmp_MovimentiPN.Cd_Iva='') THEN Anagrafica_Abbonamenti.Cd_Iva ELSE wTmp_MovimentiPN.Cd_Iva END, wTmp_MovimentiPN.Perc_Iva=Anagrafica_Abbonamenti.Perc_Iva, wTmp_MovimentiPN.Cd_Iva2=Anagrafica_Abbonamenti.Cd_Iva2 " & _
                                " FROM wTmp_MovimentiPN, Anagrafica_Abbonamenti " & _
                                " WHERE wTmp_MovimentiPN.Codice_Abbonamento=Anagrafica_Abbonamenti.Codice_Abbonamento AND wTmp_MovimentiPN.Tipologia=4"
                            ' Subscriptions follow the package rule: Perc_Iva and Cd_Iva2 are
                            ' always overwritten, and Cd_Iva is set only when empty.
                            Call RunCommandFromSQL(strSQL, 30)
                        Case 5
                            strSQL = "UPDATE wTmp_MovimentiPN " & _
                                " SET wTmp_MovimentiPN.Cd_Iva=CASE WHEN (wTmp_MovimentiPN.Cd_Iva Is Null OR wTmp_MovimentiPN.Cd_Iva='') THEN Anagrafica_Articoli.Cd_Iva ELSE wTmp_MovimentiPN.Cd_Iva END " & _
                                " FROM wTmp_MovimentiPN, Anagrafica_Articoli " & _
                                " WHERE wTmp_MovimentiPN.Codice_Struttura=Anagrafica_Articoli.Codice_Articolo AND wTmp_MovimentiPN.Tipologia=5"
                            ' Articles set only Cd_Iva, and only when empty; no second code or
                            ' percentage is taken from them.
                            Call RunCommandFromSQL(strSQL, 30)
                        Case 9
                            ' A recharge of a typed card takes the card type's VAT. Cards with
                            ' ID_TipoMC = 0 take the global Cd_Iva_MoneyC.
                            strSQL = "UPDATE wTmp_MovimentiPN " & _
                                " SET wTmp_MovimentiPN.Cd_Iva=Tabella_MoneyCard.Cd_Iva " & _
                                " FROM wTmp_MovimentiPN INNER JOIN Gestione_MoneyCard_Ricarica ON wTmp_MovimentiPN.CodiceN=Gestione_MoneyCard_Ricarica.ID " & _
                                "INNER JOIN Gestione_MoneyCard ON Gestione_MoneyCard_Ricarica.Cd_MoneyCard=Gestione_MoneyCard.Cd_MoneyCard " & _
                                "INNER JOIN Tabella_MoneyCard ON Gestione_MoneyCard.ID_TipoMC=Tabella_MoneyCard.ID_TipoMC " & _
                                " WHERE wTmp_MovimentiPN.Tipologia=9 AND Gestione_MoneyCard.ID_TipoMC>0"
                            Call RunCommandFromSQL(strSQL, 30)
                            strSQL = "UPDATE wTmp_MovimentiPN " & _
                                " SET wTmp_MovimentiPN.Cd_Iva=" & CChrQ(Cd_Iva_MoneyC) & _
                                " FROM wTmp_MovimentiPN INNER JOIN Gestione_MoneyCard_Ricarica ON wTmp_MovimentiPN.CodiceN=Gestione_MoneyCard_Ricarica.ID " & _
                                "INNER JOIN Gestione_MoneyCard ON Gestione_MoneyCard_Ricarica.Cd_MoneyCard=Gestione_MoneyCard.Cd_MoneyCard " & _
                                " WHERE wTmp_MovimentiPN.Tipologia=9 AND Gestione_MoneyCard.ID_TipoMC=0"
                            ' Recharges whose card or recharge row is missing match neither update
                            ' and are left for the fallback.
                            Call RunCommandFromSQL(strSQL, 30)

                        Case 10
                            ' When the customer entry points to a deadline detail (ID_Scadenza >
                            ' 0) that detail's VAT is used. Otherwise the slot read at start-up is
                            ' used: type 10 takes slot 1, 11 slot 2, 12 slot 3.
                            strSQL = "UPDATE wTmp_MovimentiPN " & _
                                " SET wTmp_MovimentiPN.Cd_Iva=ScadenzeFisse_Dettaglio.Cd_Iva " & _
                                " FROM wTmp_MovimentiPN INNER JOIN AnagraficaC_Clienti ON wTmp_MovimentiPN.CodiceN=AnagraficaC_Clienti.ID " & _
                                "INNER JOIN ScadenzeFisse_Dettaglio ON AnagraficaC_Clienti.ID_Scadenza=ScadenzeFisse_Dettaglio.ID_Scadenza " & _
                                " WHERE wTmp_MovimentiPN.Tipologia=10 AND AnagraficaC_Clienti.ID_Scadenza>0"
                            Call RunCommandFromSQL(strSQL, 30)
                            strSQL = "UPDATE wTmp_MovimentiPN " & _
                                " SET wTmp_MovimentiPN.Cd_Iva=" & CChrQ(Cd_IVA_ScadenzaFissa1) & _
                                " FROM wTmp_MovimentiPN INNER JOIN AnagraficaC_Clienti ON wTmp_MovimentiPN.CodiceN=AnagraficaC_Clienti.ID " & _
                                " WHERE wTmp_MovimentiPN.Tipologia=10 AND AnagraficaC_Clienti.ID_Scadenza=0"
                            ' The slot update overwrites Cd_Iva for every type-10 line whose
                            ' customer entry has ID_Scadenza 0, whatever code the line already
                            ' had.
                            Call RunCommandFromSQL(strSQL, 30)
                        Case 11
                            strSQL = "UPDATE wTmp_MovimentiPN " & _
                                " SET wTmp_MovimentiPN.Cd_Iva=ScadenzeFisse_Dettaglio.Cd_Iva " & _
                                " FROM wTmp_MovimentiPN INNER JOIN AnagraficaC_Clienti ON wTmp_MovimentiPN.CodiceN=AnagraficaC_Clienti.ID " & _
                                "INNER JOIN ScadenzeFisse_Dettaglio ON AnagraficaC_Clienti.ID_Scadenza=ScadenzeFisse_Dettaglio.ID_Scadenza " & _
                                " WHERE wTmp_MovimentiPN.Tipologia=11 AND AnagraficaC_Clienti.ID_Scadenza>0"
                            ' Type 11, detail VAT first.
                            Call RunCommandFromSQL(strSQL, 30)
                            strSQL = "UPDATE wTmp_MovimentiPN " & _
                                " SET wTmp_MovimentiPN.Cd_Iva=" & CChrQ(Cd_IVA_ScadenzaFissa2) & _
                                " FROM wTmp_MovimentiPN INNER JOIN AnagraficaC_Clienti ON wTmp_MovimentiPN.CodiceN=AnagraficaC_Clienti.ID " & _
                                " WHERE wTmp_MovimentiPN.Tipologia=11 AND AnagraficaC_Clienti.ID_Scadenza=0"
                            ' Type 11 without detail takes slot 2.
                            Call RunCommandFromSQL(strSQL, 30)
                        Case 12
                            strSQL = "UPDATE wTmp_MovimentiPN " & _
                                " SET wTmp_MovimentiPN.Cd_Iva=ScadenzeFisse_Dettaglio.Cd_Iva " & _
                                " FROM wTmp_MovimentiPN INNER JOIN AnagraficaC_Clienti ON wTmp_MovimentiPN.CodiceN=AnagraficaC_Clienti.ID " & _
                                "INNER JOIN ScadenzeFisse_Dettaglio ON AnagraficaC_Clienti.ID_Scadenza=ScadenzeFisse_Dettaglio.ID_Scadenza " & _
                                " WHERE wTmp_MovimentiPN.Tipologia=12 AND AnagraficaC_Clienti.ID_Scadenza>0"
                            ' Type 12, detail VAT first.
                            Call RunCommandFromSQL(strSQL, 30)
                            strSQL = "UPDATE wTmp_MovimentiPN " & _
                                " SET wTmp_MovimentiPN.Cd_Iva=" & CChrQ(Cd_IVA_ScadenzaFissa3) & _
                                " FROM wTmp_MovimentiPN INNER JOIN AnagraficaC_Clienti ON wTmp_MovimentiPN.CodiceN=AnagraficaC_Clienti.ID " & _
                                " WHERE wTmp_MovimentiPN.Tipologia=12 AND AnagraficaC_Clienti.ID_Scadenza=0"
                            ' Type 12 without detail takes slot 3.
                            Call RunCommandFromSQL(strSQL, 30)

                        Case 15
                            ' Ticket VAT is always taken from the ticket, even over a code already
                            ' on the line.
                            strSQL = "UPDATE wTmp_MovimentiPN " & _
                                " SET wTmp_MovimentiPN.Cd_Iva=Anagrafica_Biglietti.Cd_Iva " & _
                                " FROM wTmp_MovimentiPN, Anagrafica_Biglietti " & _
                                " WHERE wTmp_MovimentiPN.Codice_Struttura=Anagrafica_Biglietti.Codice_Biglietto AND wTmp_MovimentiPN.Tipologia=15"
                            Call RunCommandFromSQL(strSQL, 30)

                        Case 20
                            ' The join on Tabella_Iva means only DCard codes that exist there are
                            ' copied.
                            strSQL = "UPDATE wTmp_MovimentiPN " & _
                                " SET wTmp_MovimentiPN.Cd_Iva=Anagrafica_DCard.Cd_Iva " & _
                                " FROM wTmp_MovimentiPN, Anagrafica_DCard, Tabella_Iva " & _
                                " WHERE wTmp_MovimentiPN.Codice_Struttura=Anagrafica_DCard.Codice_DCard AND Anagrafica_DCard.Cd_Iva=Tabella_Iva.Cd_Iva AND wTmp_MovimentiPN.Tipologia=20"
                            ' Lines whose DCard code is missing from Tabella_Iva keep their
                            ' current Cd_Iva.
                            Call RunCommandFromSQL(strSQL, 30)


                        Case 21
                            ' Types 21–23 follow the same rule with slots 4–6.
                            strSQL = "UPDATE wTmp_MovimentiPN " & _
                                " SET wTmp_MovimentiPN.Cd_Iva=ScadenzeFisse_Dettaglio.Cd_Iva " & _
                                " FROM wTmp_MovimentiPN INNER JOIN AnagraficaC_Clienti ON wTmp_MovimentiPN.CodiceN=AnagraficaC_Clienti.ID " & _
                                "INNER JOIN ScadenzeFisse_Dettaglio ON AnagraficaC_Clienti.ID_Scadenza=ScadenzeFisse_Dettaglio.ID_Scadenza " & _
                                " WHERE wTmp_MovimentiPN.Tipologia=21 AND AnagraficaC_Clienti.ID_Scadenza>0"
                            Call RunCommandFromSQL(strSQL, 30)
                            strSQL = "UPDATE wTmp_MovimentiPN " & _
                                " SET wTmp_MovimentiPN.Cd_Iva=" & CChrQ(Cd_IVA_ScadenzaFissa4) & _
                                " FROM wTmp_MovimentiPN INNER JOIN AnagraficaC_Clienti ON wTmp_MovimentiPN.CodiceN=AnagraficaC_Clienti.ID " & _
                                " WHERE wTmp_MovimentiPN.Tipologia=21 AND AnagraficaC_Clienti.ID_Scadenza=0"
                            ' Type 21 without detail takes slot 4.
                            Call RunCommandFromSQL(strSQL, 30)
                        Case 22
                            strSQL = "UPDATE wTmp_MovimentiPN " & _
                                " SET wTmp_MovimentiPN.Cd_Iva=ScadenzeFisse_Dettaglio.Cd_Iva " & _
                                " FROM wTmp_MovimentiPN INNER JOIN AnagraficaC_Clienti ON wTmp_MovimentiPN.CodiceN=AnagraficaC_Clienti.ID " & _
                                "INNER JOIN ScadenzeFisse_Dettaglio ON AnagraficaC_Clienti.ID_Scadenza=ScadenzeFisse_Dettaglio.ID_Scadenza " & _
                                " WHERE wTmp_MovimentiPN.Tipologia=22 AND AnagraficaC_Clienti.ID_Scadenza>0"
                            Call RunCommandFromSQL(strSQL, 30)
                            strSQL = "UPDATE wTmp_MovimentiPN " & _
                                " SET wTmp_MovimentiPN.Cd_Iva=" & CChrQ(Cd_IVA_ScadenzaFissa5) & _
                                " FROM wTmp_MovimentiPN INNER JOIN AnagraficaC_Clienti ON wTmp_MovimentiPN.CodiceN=AnagraficaC_Clienti.ID " & _
                                " WHERE wTmp_MovimentiPN.Tipologia=22 AND AnagraficaC_Clienti.ID_Scadenza=0"
                            ' Type 22 without detail takes slot 5.
                            Call RunCommandFromSQL(strSQL, 30)
                        Case 23
                            strSQL = "UPDATE wTmp_MovimentiPN " & _
                                " SET wTmp_MovimentiPN.Cd_Iva=ScadenzeFisse_Dettaglio.Cd_Iva " & _
                                " FROM wTmp_MovimentiPN INNER JOIN AnagraficaC_Clienti ON wTmp_MovimentiPN.CodiceN=AnagraficaC_Clienti.ID " & _
                                "INNER JOIN ScadenzeFisse_Dettaglio ON AnagraficaC_Clienti.ID_Scadenza=ScadenzeFisse_Dettaglio.ID_Scadenza " & _
                                " WHERE wTmp_MovimentiPN.Tipologia=23 AND AnagraficaC_Clienti.ID_Scadenza>0"
                            Call RunCommandFromSQL(strSQL, 30)
                            strSQL = "UPDATE wTmp_MovimentiPN " & _
                                " SET wTmp_MovimentiPN.Cd_Iva=" & CChrQ(Cd_IVA_ScadenzaFissa6) & _
                                " FROM wTmp_MovimentiPN INNER JOIN AnagraficaC_Clienti ON wTmp_MovimentiPN.CodiceN=AnagraficaC_Clienti.ID " & _
                                " WHERE wTmp_MovimentiPN.Tipologia=23 AND AnagraficaC_Clienti.ID_Scadenza=0"
                            ' Type 23 without detail takes slot 6.
                            Call RunCommandFromSQL(strSQL, 30)
                    End Select
                Loop
                drLettura2.Close()
                ' Released before the fallback and the package copies, which reopen drLettura2.
                drLettura2 = Nothing
                ' Fallback: lines other than 8 and 14 that have neither Cd_Iva nor Cd_Iva2 take
                ' the global Cd_Iva.
                strSQL = "UPDATE wTmp_MovimentiPN " & _
                    " SET wTmp_MovimentiPN.Cd_Iva=" & CChrQ(Cd_Iva) & _
                    " WHERE (wTmp_MovimentiPN.Tipologia Not In (8,14)) AND (wTmp_MovimentiPN.Cd_Iva Is Null OR wTmp_MovimentiPN.Cd_Iva='') AND (wTmp_MovimentiPN.Cd_Iva2 Is Null OR wTmp_MovimentiPN.Cd_Iva2='')"
                ' Cd_Iva here is the global default code, quoted with CChrQ. Because it runs after
                ' the per-type fill, it reaches only lines that no master table gave a code.
                Call RunCommandFromSQL(strSQL, 30)

                ' A line that carries a second VAT code (Cd_Iva2) loses its main Cd_Iva here on
                ' purpose. An empty Cd_Iva is what later sends the line to the split-VAT handling:
                ' the Else branch of the receipt breakdown and the re-expansion of invoice lines
                ' with no Cd_Iva. Run this after the default fill above, which already skips lines
                ' with Cd_Iva2.
                strSQL = "UPDATE wTmp_MovimentiPN " & _
                    " SET wTmp_MovimentiPN.Cd_Iva=Null " & _
                    " WHERE (wTmp_MovimentiPN.Tipologia Not In (8,14)) AND (wTmp_MovimentiPN.Cd_Iva2 Is Not Null AND wTmp_MovimentiPN.Cd_Iva2<>'')"
                Call RunCommandFromSQL(strSQL, 30)

                ' Copies the package summary row's selection flag, VAT code, counter and header
                ' onto every line of that package (Tipologia > 0, same ID_Pacchetto). This way a
                ' package is never split across documents or VAT codes. It relies on case 0 of the
                ' VAT fill having run first.
                strSQL = "SELECT ID_Pacchetto, Selezionato, Cd_Iva, Codice, Cd_Intestazione " & _
                    " FROM wTmp_MovimentiPN " & _
                    " WHERE ID_Pacchetto>0 AND Tipologia=0"
                drLettura2 = GetReaderFromSQL(strSQL, 30)
                Do While drLettura2.Read()
                    ' Selezionato is normalised to 1 or 0. The original -1 becomes 1, which still
                    ' passes every Selezionato <> 0 filter.
                    If drLettura2("Selezionato") <> 0 Then
                        i = 1
                    Else
                        i = 0
                    End If
                    strSQL = "UPDATE wTmp_MovimentiPN " & _
                        " SET wTmp_MovimentiPN.Selezionato=" & i & _
                        ", Cd_Iva=" & CChrQ(drLettura2("Cd_Iva")) & _
                        ", Codice=" & CChrQ(drLettura2("Codice")) & _
                        ", Cd_Intestazione=" & Num_SqlQ(drLettura2("Cd_Intestazione")) & _
                        " WHERE Tipologia>0 AND ID_Pacchetto=" & Num_SqlQ(drLettura2("ID_Pacchetto"))
                    ' The WHERE keeps Tipologia > 0, so the summary row itself is not rewritten.
                    ' Its VAT and counter are quoted through CChrQ and its header through
                    ' Num_SqlQ.
                    Call RunCommandFromSQL(strSQL, 30)
                Loop
                drLettura2.Close()
                drLettura2 = Nothing

                ' When an associated document is required, lines that found no counter are dropped
                ' and stay undocumented.
                If Obbligo_Doc_Associati <> 0 Then
                    strSQL = "DELETE FROM wTmp_MovimentiPN " & _
                        " WHERE (wTmp_MovimentiPN.Codice Is Null OR wTmp_MovimentiPN.Codice='') AND wTmp_MovimentiPN.Selezionato <> 0 "
                    ' Rows already at Selezionato 0 are not deleted here, even when their counter
                    ' is empty.
                    Call RunCommandFromSQL(strSQL, 30)
                End If
                ' Repeats the copy after the optional delete of lines without a counter, this time
                ' also touching the summary row. The summary rows are then dropped right below.
                strSQL = "SELECT ID_Pacchetto, Cd_Iva, Codice, Selezionato " & _
                    " FROM wTmp_MovimentiPN " & _
                    " WHERE Tipologia=0"
                ' Unlike the first copy, this read has no ID_Pacchetto > 0 filter, and the update
                ' below has no Tipologia condition. The summary row is rewritten together with its
                ' lines.
                drLettura2 = GetReaderFromSQL(strSQL, 30)
                Do While drLettura2.Read()
                    If drLettura2("Selezionato") <> 0 Then
                        i = 1
                    Else
                        i = 0
                    End If
                    strSQL = "UPDATE wTmp_MovimentiPN " & _
                        " SET Cd_Iva=" & CChrQ(drLettura2("Cd_Iva")) & ", Codice=" & CChrQ(drLettura2("Codice")) & ", Selezionato=" & i & _
                        " WHERE ID_Pacchetto=" & drLettura2("ID_Pacchetto")
                    ' ID_Pacchetto goes into the SQL unquoted, as read.
                    Call RunCommandFromSQL(strSQL, 30)
                Loop
                drLettura2.Close()
                drLettura2 = Nothing

                ' The Tipologia 0 summary rows have done their job and must not become document
                ' lines.
                strSQL = "DELETE FROM wTmp_MovimentiPN " & _
                    " WHERE Tipologia=0"
                ' Removed in both document paths. Only the invoice path inserts summary rows, so
                ' this delete usually finds none on the receipt path.
                Call RunCommandFromSQL(strSQL, 30)

                ' One receipt is made per counter and header pair among the remaining lines. The
                ' work table holds only this payment's lines.
                If TipoDoc_Finale = 1 Then
                    ' Date and time are taken once per payment, so all receipts of this payment
                    ' share them.
                    DataReg = Date.Now
                    OraReg = TimeOfDay
                    ' Counter rows are kept per year, and the year comes from this registration
                    ' date.
                    AnnoDoc = Year(DataReg)
                    TipoDoc = "RI"
                    TipoDoc_Des = 26
                    ' No customer filter in this grouping. The line insert and delete below add
                    ' one on Cod_Scad_Glo.
                    strSQL = "SELECT Codice, Cd_Intestazione " & _
                        " FROM wTmp_MovimentiPN " & _
                        " WHERE Selezionato <> 0 " & _
                        " GROUP BY Codice, Cd_Intestazione"
                    drLettura2 = GetReaderFromSQL(strSQL, 30)
                    Do While drLettura2.Read()
                        CodContatore = drLettura2("Codice")
                        ' From here on Cd_Intestazione is the group's header; the stamp settings
                        ' and the line filters use it.
                        Cd_Intestazione = drLettura2("Cd_Intestazione")
                        ' Only counters with Gen_Aut set produce a receipt. Lines of other
                        ' counters stay undocumented and are cleared with the work table at the
                        ' next payment.
                        If CInt(DLookupQ("Gen_Aut", "Contatori_Fatture_Testate", "TipoFattura='RI' And CodiceContatore=" & CChrQ(CodContatore))) <> 0 Then
                            ' Semaphore is called with -1 before the counter is read and with 0
                            ' once the document and its log entry are written. Errore = 2 (and 3
                            ' for invoices) marks that span so the Catch makes the matching 0
                            ' call. TipoDoc_Des is 26 for receipts and 22 for invoices.
                            Call Semaphore(TipoDoc_Des, -1)
                            ' Set right after the Semaphore call, so any failure from the counter
                            ' read to the release triggers the reset in the Catch.
                            Errore = 2
                            ' A counter value of 0 means no row exists yet for this type, counter
                            ' and year. The row is then inserted with 1; otherwise the value is
                            ' raised by one and updated, e.g. 41 becomes 42.
                            Num_Prog_Testata = Num_Contatore_Fatture(TipoDoc, AnnoDoc, CodContatore)
                            ' Nuovo_Contatore chooses between inserting and updating the
                            ' Contatori_Fatture row for this type, counter and year.
                            Nuovo_Contatore = False
                            If Num_Prog_Testata = 0 Then
                                Nuovo_Contatore = True
                                Num_Prog_Testata = 1
                            Else
                                Num_Prog_Testata = Num_Prog_Testata + 1
                            End If
                            If Nuovo_Contatore Then
                                strSQL = "INSERT INTO Contatori_Fatture (TipoFattura, CodiceContatore, Contatore, Anno ) VALUES (" & _
                                    CChrQ(TipoDoc) & "," & CChrQ(CodContatore) & "," & Num_Prog_Testata & ", " & AnnoDoc & ")"
                                ' First document of the year on this counter: the row starts at 1.
                                Call RunCommandFromSQL(strSQL, 30)
                            Else
                                strSQL = "UPDATE Contatori_Fatture SET Contatore = " & Num_Prog_Testata & _
                                    " WHERE TipoFattura = " & CChrQ(TipoDoc) & " AND CodiceContatore=" & CChrQ(CodContatore) & " AND Anno = " & AnnoDoc
                                ' The stored counter becomes the number just assigned.
                                Call RunCommandFromSQL(strSQL, 30)
                            End If
                            ' Str puts a leading space before positive numbers, hence the LTrim.
                            ' Right(…, 2) keeps the last two digits of the year. Number 42 gives
                            ' "42_" followed by those two digits.
                            CodiceDoc = LTrim(Str(Num_Prog_Testata)) & "_" & Strings.Right(Str(AnnoDoc), 2)
                            ' Entity documents get the user's name and fiscal code as a note,
                            ' which is also kept in Note_Ente_Glo.
                            If Not Nullo_Vuoto(Str_Err) Then
                                Str_Err = "Ricevuta utente " & Str_Err
                                Note_Ente_Glo = Str_Err
                            End If
                            ' For a private customer Codice_Cliente is the customer and EnteFatt
                            ' is 0. For an entity, Codice_Cliente is the entity code, EnteFatt is
                            ' -1 and the note is filled. Codice_Ente always holds the customer
                            ' code.
                            If Trovato_Ente = 0 Then
                                strSQL = "INSERT INTO Ricevute (Codice,    Data_Reg,                    Ora_Reg,                 Codice_Cliente,                   Cd_Intestazione,           CodiceContatore,                      Numero,                Codice_Operatore,               EnteFatt, [Note],       Codice_Ente) " & _
                                    " VALUES (" & CChrQ(CodiceDoc) & ", " & Data_SqlQ(DataReg) & ", " & Ora_SqlG(OraReg) & ", " & CChrQ(Cod_Scad_Glo) & ", " & _
                                    Num_SqlQ(Cd_Intestazione) & ", " & CChrQ(CodContatore) & ", " & Num_SqlQ(Num_Prog_Testata) & ", " & _
                                    CChrQ(Codice_Operatore_Incassi) & ", 0,         '', " & CChrQ(Cod_Scad_Glo) & ")"
                            Else
                                strSQL = "INSERT INTO Ricevute (Codice,    Data_Reg,                    Ora_Reg,                 Codice_Cliente,                Cd_Intestazione,                CodiceContatore,              Numero,                   Codice_Operatore,               EnteFatt,    [Note],                   Codice_Ente) " & _
                                    " VALUES (" & CChrQ(CodiceDoc) & ", " & Data_SqlQ(DataReg) & ", " & Ora_SqlG(OraReg) & ", " & CChrQ(Cd_Ente) & ", " & _
                                    Num_SqlQ(Cd_Intestazione) & ", " & CChrQ(CodContatore) & ", " & Num_SqlQ(Num_Prog_Testata) & ", " & _
                                    CChrQ(Codice_Operatore_Incassi) & ", -1, " & CChrQ(Str_Err) & ", " & CChrQ(Cod_Scad_Glo) & ")"
                            End If
                            ' The header row goes in first; the lines and later updates find it by
                            ' CodiceDoc and CodContatore.
                            Call RunCommandFromSQL(strSQL, 30)
                            ' The amount is net of Perc_Provv before conversion, e.g. 100.00 at 10
                            ' gives 90.00. The rate comes from a left join, so a line without a
                            ' VAT code is still written, with a NULL rate.
                            strSQL = "INSERT INTO Righe_Ricevute (ID_Movimento, Codice, Tipologia, Codice_Struttura, Qta, Importo, Cd_Transazione, Cd_Iva, Aliquota_Iva, CodiceContatore, Codice_Cliente) " & _
                                " SELECT wTmp_MovimentiPN.ID, " & CChrQ(CodiceDoc) & _
                                ", wTmp_MovimentiPN.Tipologia, wTmp_MovimentiPN.Codice_Struttura, wTmp_MovimentiPN.Qta, dbo.Conversione_Euro_Dett(wTmp_MovimentiPN.Importo-(wTmp_MovimentiPN.Importo/100.00*wTmp_MovimentiPN.Perc_Provv)), wTmp_MovimentiPN.Cd_Transazione, wTmp_MovimentiPN.Cd_Iva, Tabella_Iva.Aliquota, wTmp_MovimentiPN.Codice, wTmp_MovimentiPN.Codice_Ente " & _
                                " FROM wTmp_MovimentiPN LEFT JOIN Tabella_IVA ON wTmp_MovimentiPN.Cd_Iva=Tabella_Iva.Cd_Iva " & _
                                " WHERE wTmp_MovimentiPN.Codice_Cliente=" & CChrQ(Cod_Scad_Glo) & _
                                " AND wTmp_MovimentiPN.Selezionato<>0 AND wTmp_MovimentiPN.Cd_Intestazione=" & Num_SqlQ(Cd_Intestazione) & _
                                " AND wTmp_MovimentiPN.Codice=" & CChrQ(CodContatore)
                            ' Only lines of this customer, header and counter are written.
                            ' Aliquota_Iva takes the rate of Cd_Iva as it is at this moment, so
                            ' split-VAT lines without Cd_Iva get no rate.
                            Call RunCommandFromSQL(strSQL, 30)
                            ' The lines just written are removed so that the next counter and
                            ' header pair cannot pick them up again.
                            strSQL = "DELETE FROM wTmp_MovimentiPN " & _
                                " WHERE Codice_Cliente=" & CChrQ(Cod_Scad_Glo) & " AND Selezionato<>0 AND Cd_Intestazione=" & Num_SqlQ(Cd_Intestazione) & _
                                " AND Codice=" & CChrQ(CodContatore)
                            ' Uses the same filter as the insert, so exactly the written lines are
                            ' removed.
                            Call RunCommandFromSQL(strSQL, 30)
                            ' wTmp_CalcoloIva holds only the current receipt's breakdown. The
                            ' stamp check and the printed totals read it whole.
                            strSQL = "DELETE FROM wTmp_CalcoloIva"
                            ' Emptied here so the breakdown below holds only this receipt's rows.
                            Call RunCommandFromSQL(strSQL, 30)
                            strSQL = "SELECT ID, Cd_Transazione, Cd_Iva, Importo AS TotRic, Imponibile AS TotImp, Iva AS TotIva " & _
                                " FROM Righe_Ricevute " & _
                                " WHERE Codice=" & CChrQ(CodiceDoc) & " AND CodiceContatore=" & CChrQ(CodContatore)
                            ' TotImp and TotIva are the line's stored Imponibile and Iva, read
                            ' back by document code and counter.
                            drLettura3 = GetReaderFromSQL(strSQL, 30)
                            Do While drLettura3.Read()
                                ' A receipt line with its own VAT code is shared over every sale
                                ' row of its transaction by Perc_Vendita. A line without one
                                ' (split VAT) goes to the Else branch, which also divides each
                                ' share between Cd_Iva (Perc_Iva) and Cd_Iva2 (100 - Perc_Iva).
                                If Not Nullo_Vuoto(drLettura3("Cd_Iva")) Then
                                    ' ID keeps the receipt line ID. Package sales are keyed by
                                    ' Tipologia 0 and ID_Pacchetto, the others by their own
                                    ' Tipologia and Codice; this is the key pair
                                    ' Descrizione_Transazione expects. For example, a line of
                                    ' 122.00 over sale rows at 70 and 30 gives 85.40 and 36.60.
                                    strSQL = "INSERT INTO wTmp_CalcoloIva_SQL (ID, Tipologia, Codice, Cd_Transazione, DesVendita, Cd_Iva, Importo, Imponibile, Iva) " & _
                                        " SELECT " & drLettura3("ID") & ", CASE WHEN ID_Pacchetto=0 THEN Tipologia ELSE 0 END, CASE WHEN ID_Pacchetto=0 THEN Codice ELSE ID_Pacchetto END, Cd_Transazione, DesVendita, " & _
                                        CChrQ(drLettura3("Cd_Iva")) & ", ((" & Num_SqlQ(drLettura3("TotRic")) & "/100.00)*Perc_Vendita), ((" & _
                                        Num_SqlQ(drLettura3("TotImp")) & "/100.00)*Perc_Vendita), ((" & Num_SqlQ(drLettura3("TotIva")) & "/100.00)*Perc_Vendita) " & _
                                        " FROM Gestione_Vendite " & _
                                        " WHERE Cd_Transazione=" & drLettura3("Cd_Transazione") & _
                                        " GROUP BY Cd_Transazione, ID, CASE WHEN ID_Pacchetto=0 THEN Tipologia ELSE 0 END, CASE WHEN ID_Pacchetto=0 THEN Codice ELSE ID_Pacchetto END, DesVendita, Perc_Vendita"
                                    ' This branch does not filter on Perc_Vendita, so full and
                                    ' partial sale rows are shared out by one statement.
                                    Call RunCommandFromSQL(strSQL, 30)
                                Else
                                    ' Split branch, full sales. The main code's part is Perc_Iva
                                    ' percent of the line amount. Imponibile and Iva start at 0
                                    ' and are computed from the rate below.
                                    strSQL = "INSERT INTO wTmp_CalcoloIva_SQL (ID, Tipologia, Codice, Cd_Transazione, DesVendita, Cd_Iva, Importo, Imponibile, Iva) " & _
                                        " SELECT " & drLettura3("ID") & ", CASE WHEN ID_Pacchetto=0 THEN Tipologia ELSE 0 END, CASE WHEN ID_Pacchetto=0 THEN Codice ELSE ID_Pacchetto END, Cd_Transazione, DesVendita, Cd_Iva, (" & _
                                        Num_SqlQ(drLettura3("TotRic")) & "/100.00)*Perc_Iva, 0, 0 " & _
                                        " FROM Gestione_Vendite " & _
                                        " WHERE Cd_Transazione=" & drLettura3("Cd_Transazione") & _
                                        " AND Perc_Vendita=100 " & _
                                        " GROUP BY Cd_Transazione, ID, CASE WHEN ID_Pacchetto=0 THEN Tipologia ELSE 0 END, CASE WHEN ID_Pacchetto=0 THEN Codice ELSE ID_Pacchetto END, DesVendita, Cd_Iva, Perc_Iva"
                                    Call RunCommandFromSQL(strSQL, 30)
                                    ' Example of the split for a full sale: a line of 122.00 with
                                    ' Perc_Iva 60 gives 73.20 on Cd_Iva and 48.80 on Cd_Iva2. The
                                    ' Cd_Iva2 part only exists when Perc_Iva < 100.
                                    strSQL = "INSERT INTO wTmp_CalcoloIva_SQL (ID, Tipologia, Codice, Cd_Transazione, DesVendita, Cd_Iva, Importo, Imponibile, Iva) " & _
                                        " SELECT " & drLettura3("ID") & ", CASE WHEN ID_Pacchetto=0 THEN Tipologia ELSE 0 END, CASE WHEN ID_Pacchetto=0 THEN Codice ELSE ID_Pacchetto END, Cd_Transazione, DesVendita, Cd_Iva2, (" & _
                                        Num_SqlQ(drLettura3("TotRic")) & "/100.00)*(100.00-Perc_Iva), 0, 0 " & _
                                        " FROM Gestione_Vendite " & _
                                        " WHERE Cd_Transazione=" & drLettura3("Cd_Transazione") & _
                                        " AND Perc_Vendita=100 AND Perc_Iva<100 " & _
                                        " GROUP BY Cd_Transazione, ID, CASE WHEN ID_Pacchetto=0 THEN Tipologia ELSE 0 END, CASE WHEN ID_Pacchetto=0 THEN Codice ELSE ID_Pacchetto END, DesVendita, Cd_Iva2, Perc_Iva"
                                    Call RunCommandFromSQL(strSQL, 30)
                                    ' For a partial sale the Perc_Vendita share is split again by
                                    ' Perc_Iva. Example: 122.00 at Perc_Vendita 50 and Perc_Iva 60
                                    ' gives 36.60 on Cd_Iva and 24.40 on Cd_Iva2.
                                    strSQL = "INSERT INTO wTmp_CalcoloIva_SQL (ID, Tipologia, Codice, Cd_Transazione, DesVendita, Cd_Iva, Importo, Imponibile, Iva) " & _
                                        " SELECT " & drLettura3("ID") & ", CASE WHEN ID_Pacchetto=0 THEN Tipologia ELSE 0 END, CASE WHEN ID_Pacchetto=0 THEN Codice ELSE ID_Pacchetto END, Cd_Transazione, DesVendita, Cd_Iva, (((" & _
                                        Num_SqlQ(drLettura3("TotRic")) & "/100.00)*Perc_Vendita)/100.00)*Perc_Iva, 0, 0 " & _
                                        " FROM Gestione_Vendite " & _
                                        " WHERE Cd_Transazione=" & drLettura3("Cd_Transazione") & _
                                        " AND Perc_Vendita<100 " & _
                                        " GROUP BY Cd_Transazione, ID, CASE WHEN ID_Pacchetto=0 THEN Tipologia ELSE 0 END, CASE WHEN ID_Pacchetto=0 THEN Codice ELSE ID_Pacchetto END, DesVendita, Cd_Iva, Perc_Vendita, Perc_Iva"
                                    Call RunCommandFromSQL(strSQL, 30)
                                    strSQL = "INSERT INTO wTmp_CalcoloIva_SQL (ID, Tipologia, Codice, Cd_Transazione, DesVendita, Cd_Iva, Importo, Imponibile, Iva) " & _
                                        " SELECT " & drLettura3("ID") & ", CASE WHEN ID_Pacchetto=0 THEN Tipologia ELSE 0 END, CASE WHEN ID_Pacchetto=0 THEN Codice ELSE ID_Pacchetto END, Cd_Transazione, DesVendita, Cd_Iva2, (((" & _
                                        Num_SqlQ(drLettura3("TotRic")) & "/100.00)*Perc_Vendita)/100.00)*(100.00-Perc_Iva), 0, 0 " & _
                                        " FROM Gestione_Vendite " & _
                                        " WHERE Cd_Transazione=" & drLettura3("Cd_Transazione") & _
                                        " AND Perc_Vendita<100 AND Perc_Iva<100 " & _
                                        " GROUP BY Cd_Transazione, ID, CASE WHEN ID_Pacchetto=0 THEN Tipologia ELSE 0 END, CASE WHEN ID_Pacchetto=0 THEN Codice ELSE ID_Pacchetto END, DesVendita, Cd_Iva2, Perc_Vendita, Perc_Iva"
                                    ' The fourth insert gives the Cd_Iva2 part of a partial sale
                                    ' and exists only when Perc_Iva < 100.
                                    Call RunCommandFromSQL(strSQL, 30)
                                End If
                            Loop
                            drLettura3.Close()
                            ' Released before the reader is reused for the header's stamp
                            ' settings.
                            drLettura3 = Nothing
                            strSQL = "UPDATE wTmp_CalcoloIva " & _
                                " SET wTmp_CalcoloIva.Aliquota_Iva=Tabella_Iva.Aliquota " & _
                                " FROM wTmp_CalcoloIva, Tabella_Iva " & _
                                " WHERE wTmp_CalcoloIva.Cd_Iva=Tabella_Iva.Cd_Iva"
                            ' Rows whose code is not in Tabella_Iva get no rate from this update.
                            Call RunCommandFromSQL(strSQL, 30)
                            ' Works the taxable amount and VAT back out of a VAT-inclusive amount.
                            ' Example: 122.00 at 22% gives Imponibile 100.00 and Iva 22.00. At a
                            ' rate of 0 the whole amount is taxable and Iva is 0. A code missing
                            ' from Tabella_Iva leaves Aliquota_Iva NULL, and both results then
                            ' come out NULL.
                            strSQL = "UPDATE wTmp_CalcoloIva " & _
                                " SET Imponibile=Importo/(1+(Aliquota_Iva/100.00)), " & _
                                " Iva=Importo-(Importo/(1+(Aliquota_Iva/100.00)))"
                            Call RunCommandFromSQL(strSQL, 30)
                            ' Writes the summed breakdown back only onto receipt lines without
                            ' their own VAT code, matching on the line ID kept in
                            ' wTmp_CalcoloIva.ID.
                            strSQL = "UPDATE Righe_Ricevute " & _
                                " SET Righe_Ricevute.Imponibile=(SELECT SUM(Imponibile) FROM wTmp_CalcoloIva WHERE wTmp_CalcoloIva.ID=Righe_Ricevute.ID), " & _
                                " Righe_Ricevute.Iva=(SELECT SUM(Iva) FROM wTmp_CalcoloIva WHERE wTmp_CalcoloIva.ID=Righe_Ricevute.ID) " & _
                                " WHERE Righe_Ricevute.Codice=" & CChrQ(CodiceDoc) & " AND Righe_Ricevute.CodiceContatore=" & CChrQ(CodContatore) & _
                                " AND (Righe_Ricevute.Cd_Iva Is Null OR Righe_Ricevute.Cd_Iva='')"
                            Call RunCommandFromSQL(strSQL, 30)
                            ' The stamp settings come from the group's header, which can differ
                            ' from the payment's sale header.
                            strSQL = "SELECT Bollo_SuRic, Bollo_Importo, Bollo_ImportoRif, Bollo_Des " & _
                                " FROM Anagrafica_Intestazioni_FA " & _
                                " WHERE Cd_Intestazione=" & Cd_Intestazione
                            drLettura3 = GetReaderFromSQL(strSQL, 30)
                            Do While drLettura3.Read()
                                ' These three columns are read without a DBNull check, so they
                                ' must be filled for every header. A NULL makes the assignment
                                ' throw, and the Catch ends the whole run.
                                Bollo_SuRic = drLettura3("Bollo_SuRic")
                                ImportoBollo = drLettura3("Bollo_Importo")
                                ImportoTotRif = drLettura3("Bollo_ImportoRif")
                                ' A NULL Bollo_Des keeps the description left from before.
                                If Not IsDBNull(drLettura3("Bollo_Des")) Then DesBollo = drLettura3("Bollo_Des")
                            Loop
                            drLettura3.Close()
                            drLettura3 = Nothing
                            ' Stamp duty stays on the receipt only when it is enabled for the
                            ' header, the threshold is above 0, and the zero-rate taxable total of
                            ' this receipt's breakdown is strictly above the threshold. Example:
                            ' with a threshold of 50.00, a total of 60.00 keeps the stamp and a
                            ' total of exactly 50.00 drops it. A NULL sum or an empty result also
                            ' drops it.
                            If Bollo_SuRic <> 0 And ImportoTotRif > 0 Then
                                strSQL = "SELECT SUM(Imponibile) AS ImportoRif " & _
                                    " FROM wTmp_CalcoloIva " & _
                                    " WHERE Aliquota_Iva=0"
                                ' An aggregate without GROUP BY returns one row even when no
                                ' zero-rate row exists, with a NULL sum. That case is handled by
                                ' the Nullo_Vuoto test, not by HasRows.
                                drLettura3 = GetReaderFromSQL(strSQL, 30)
                                If drLettura3.HasRows Then
                                    Do While drLettura3.Read()
                                        If Nullo_Vuoto(drLettura3("ImportoRif")) Then
                                            ImportoBollo = 0
                                            DesBollo = ""
                                        ElseIf drLettura3("ImportoRif") <= ImportoTotRif Then
                                            ImportoBollo = 0
                                            DesBollo = ""
                                        End If
                                    Loop
                                Else
                                    ' Empty result: no stamp.
                                    ImportoBollo = 0
                                    DesBollo = ""
                                End If
                                drLettura3.Close()
                                drLettura3 = Nothing
                            Else
                                ' Stamp disabled for the header, or no positive threshold: the
                                ' receipt gets 0 and an empty description.
                                ImportoBollo = 0
                                DesBollo = ""
                            End If
                            strSQL = "UPDATE Ricevute " & _
                                " SET Bollo_Importo=" & Num_SqlQ(ImportoBollo) & ", Bollo_Des=" & CChrQ(DesBollo) & _
                                " WHERE Codice=" & CChrQ(CodiceDoc) & " AND CodiceContatore=" & CChrQ(CodContatore)
                            ' The receipt header was inserted before the stamp was known, so its
                            ' final stamp values are set here.
                            Call RunCommandFromSQL(strSQL, 30)
                            ' Zero-rate rows get a second description line with the VAT table text
                            ' for their code.
                            strSQL = "SELECT IDK, Cd_Transazione, Tipologia, Codice, DesVendita, Cd_Iva, Aliquota_Iva " & _
                                " FROM wTmp_CalcoloIva"
                            drLettura3 = GetReaderFromSQL(strSQL, 30)
                            Do While drLettura3.Read()
                                ' Descrizione_Transazione rebuilds the sale text from
                                ' Gestione_Vendite using the Tipologia and Codice keys built in
                                ' the breakdown. It returns an empty string when no sale row
                                ' matches.
                                DesVendita = Descrizione_Transazione(drLettura3("Cd_Transazione"), drLettura3("Tipologia"), drLettura3("Codice"), 1)
                                If drLettura3("Aliquota_Iva") = 0 Then
                                    DesVendita = DesVendita & vbCrLf
                                    ' The second line is the VAT table's Descrizi for the row's
                                    ' code, placed after a line break.
                                    DesVendita = DesVendita & DLookupQ("Descrizi", "Tabella_Iva", "Cd_Iva=" & CChrQ(drLettura3("Cd_Iva")))
                                End If
                                strSQL = "UPDATE wTmp_CalcoloIva " & _
                                    " SET DesVendita=" & CChrQ(DesVendita) & " WHERE IDK=" & Num_SqlQ(drLettura3("IDK"))
                                ' Each row is updated by its IDK, read from the same table.
                                Call RunCommandFromSQL(strSQL, 30)
                            Loop
                            drLettura3.Close()
                            ' The log text is the document kind, the counter, the document code
                            ' and the registration date as dd/MM/yyyy.
                            DesLog = "Ricevuta " & CodContatore & " " & CodiceDoc & " del " & Format(DataReg, "dd/MM/yyyy")
                            strSQL = "INSERT INTO Log_Operatore (Codice_Operatore, Dati_Operatore, Codice_Cliente, Dati_Cliente, Op, Descrizi, Data_Log, Ora_Log) VALUES (" & _
                                CChrQ(Codice_Operatore_Incassi) & ", " & CChrQ(DesOperatore) & ", " & CChrQ(Cod_Scad_Glo) & ", " & CChrQ(DesIntestazDoc) & _
                                ", 25, " & CChrQ(DesLog) & ", " & Data_SqlQ(Date.Now) & ", " & Ora_SqlG(TimeOfDay) & ")"
                            ' The log entry is written inside the semaphore span, before the
                            ' release, and uses the operator code Codice_Operatore_Incassi.
                            Call RunCommandFromSQL(strSQL, 30)
                            ' Errore goes back to 1 here so that a failure while printing or
                            ' sending does not trigger a second reset in the Catch.
                            Call Semaphore(TipoDoc_Des, 0)
                            Errore = 1
                            ' Invio_Documenti is an Integer and Conferma_Email a Boolean, so And
                            ' works bit by bit, with True taken as -1. The test holds for any
                            ' nonzero Invio_Doc while sending is on. Printing, the PDF and the
                            ' e-mail all happen only inside this branch.
                            If Invio_Documenti And Conferma_Email Then
                                ' Print data for the receipt form starts here. wTmp_Vendite2 lists
                                ' the sales of every transaction that appears on this receipt.
                                strSQL = "DELETE FROM wTmp_Vendite2"
                                Call RunCommandFromSQL(strSQL, 30)
                                strSQL = "INSERT INTO wTmp_Vendite2_SQL (Cd_Transazione, Importo, Sconto, Descrizione, Tipologia, Codice, Note_Sconto) " & _
                                    " SELECT Cd_Transazione, SUM(Importo), Sconto, DesVendita, 0, ID_Pacchetto, Note_Sconto " & _
                                    " FROM Gestione_Vendite " & _
                                    " WHERE ID_Pacchetto>0 AND Cd_Transazione In " & _
                                    " (SELECT DISTINCT Cd_Transazione FROM Righe_Ricevute WHERE Codice=" & CChrQ(CodiceDoc) & " AND CodiceContatore=" & CChrQ(CodContatore) & ") " & _
                                    " GROUP BY Cd_Transazione, Sconto, DesVendita, ID_Pacchetto, Note_Sconto"
                                ' Package sales collapse to one row per package and transaction,
                                ' with Tipologia 0, Codice = ID_Pacchetto and Importo summed;
                                ' package rows of 30.00 and 20.00 give 50.00. Rows that differ in
                                ' Sconto, description or Note_Sconto stay separate.
                                Call RunCommandFromSQL(strSQL, 30)
                                strSQL = "INSERT INTO wTmp_Vendite2_SQL (Cd_Transazione, Importo, Sconto, Descrizione, Tipologia, Codice, Note_Sconto) " & _
                                    " SELECT Cd_Transazione, Importo, Sconto, DesVendita, Tipologia, Codice, Note_Sconto " & _
                                    " FROM Gestione_Vendite " & _
                                    " WHERE ID_Pacchetto=0 AND Cd_Transazione In " & _
                                    " (SELECT DISTINCT Cd_Transazione FROM Righe_Ricevute WHERE Codice=" & CChrQ(CodiceDoc) & " AND CodiceContatore=" & CChrQ(CodContatore) & ")"
                                ' Sales outside packages are copied one row each, with their own
                                ' type and code.
                                Call RunCommandFromSQL(strSQL, 30)
                                strSQL = "DELETE FROM wTmp_Vendite3"
                                Call RunCommandFromSQL(strSQL, 30)
                                ' Lists earlier receipts (lower Numero, any counter) that share a
                                ' transaction with this one.
                                strSQL = "INSERT INTO wTmp_Vendite3_SQL (Codice_Struttura, CodiceContatore_RI, DataRif, Importo, ID_Conv, Modalita) " & _
                                    " SELECT DISTINCT Ricevute.Codice, Ricevute.CodiceContatore, Ricevute.Data_Reg, Righe_Ricevute.Importo, Ricevute.Numero, Ricevute.SottoTipo_RI " & _
                                    " FROM Ricevute INNER JOIN Righe_Ricevute ON Ricevute.CodiceContatore=Righe_Ricevute.CodiceContatore AND Ricevute.Codice=Righe_Ricevute.Codice " & _
                                    " WHERE Ricevute.Numero<" & Num_SqlQ(Num_Prog_Testata) & " AND (Ricevute.Codice<>" & CChrQ(CodiceDoc) & _
                                    " OR Ricevute.CodiceContatore<>" & CChrQ(CodContatore) & ") AND Righe_Ricevute.Cd_Transazione>0 AND Righe_Ricevute.Cd_Transazione In " & _
                                    " (SELECT DISTINCT Cd_Transazione FROM Righe_Ricevute WHERE Codice=" & CChrQ(CodiceDoc) & _
                                    " AND CodiceContatore=" & CChrQ(CodContatore) & " AND Cd_Transazione>0)"
                                ' Columns are reused for this list: the receipt code goes into
                                ' Codice_Struttura, Numero into ID_Conv and SottoTipo_RI into
                                ' Modalita.
                                Call RunCommandFromSQL(strSQL, 30)
                                strSQL = "DELETE FROM wTmp_Righe_Ricevute"
                                Call RunCommandFromSQL(strSQL, 30)
                                strSQL = "INSERT INTO wTmp_Righe_Ricevute_SQL (Codice, CodiceContatore, Imponibile, Iva, ID, Codice_Struttura, Importo, Qta, Tipologia, Cd_Transazione, Aliquota_Iva, ID_Movimento) " & _
                                    " SELECT Codice, CodiceContatore, Imponibile, Iva, ID, Codice_Struttura, Importo, Qta, Tipologia, Cd_Transazione, Aliquota_Iva, ID_Movimento " & _
                                    " FROM Righe_Ricevute  " & _
                                    " WHERE Codice=" & CChrQ(CodiceDoc) & " AND CodiceContatore=" & CChrQ(CodContatore)
                                ' A copy of this receipt's lines for the form. The text columns
                                ' are filled per line below.
                                Call RunCommandFromSQL(strSQL, 30)
                                strSQL = "SELECT IDK, Cd_Transazione, ID_Movimento, Codice_Struttura, Tipologia, ID_Movimento " & _
                                    " FROM wTmp_Righe_Ricevute"
                                drLettura3 = GetReaderFromSQL(strSQL, 30)
                                Do While drLettura3.Read()
                                    ' Descrizione comes from Des_Ricevuta. Des_Prov is the sale
                                    ' description reached through the movement's transaction by
                                    ' Descrizione_Riga_RI.
                                    DesRiga = Des_Ricevuta(drLettura3("Cd_Transazione"), drLettura3("ID_Movimento"))
                                    DesProv = Descrizione_Riga_RI(drLettura3("Codice_Struttura"), drLettura3("Tipologia"), drLettura3("ID_Movimento"))
                                    strSQL = "UPDATE wTmp_Righe_Ricevute " & _
                                        " SET Descrizione=" & CChrQ(DesRiga) & ", Des_Prov=" & CChrQ(DesProv) & _
                                        " WHERE IDK=" & Num_SqlQ(drLettura3("IDK"))
                                    ' Each copied line is updated by its IDK.
                                    Call RunCommandFromSQL(strSQL, 30)
                                Loop
                                drLettura3.Close()
                                ' The printed code is the counter code, a space and the document
                                ' code: counter A with document 42_xx gives "A 42_xx".
                                Codice_Glo = CodContatore & " " & CodiceDoc
                                Data_Reg_Glo = Format(DataReg, "dd/MM/yyyy")
                                Intestatario_Glo = ""
                                ' The fictitious customer gets no address block. The VAT number is
                                ' shown instead of the fiscal code when present, and guardian
                                ' lines appear only when filled.
                                If Cod_Scad_Glo <> Codice_Cliente_Fittizio Then
                                    ' The heading's first line is surname and name. For an entity,
                                    ' AnaCognomeDoc already holds the company name.
                                    Intestatario_Glo = AnaCognomeDoc & " " & AnaNomeDoc
                                    Intestatario_Glo = Intestatario_Glo & vbCrLf & AnaIndirizzoDoc
                                    ' The third heading line is postcode, city and province
                                    ' separated by spaces; a missing city leaves an empty part.
                                    Intestatario_Glo = Intestatario_Glo & vbCrLf & AnaCapDoc & " " & AnaCittaDoc & " " & AnaProvDoc
                                    If Not Nullo_Vuoto(AnaIvaDoc) Then
                                        Intestatario_Glo = Intestatario_Glo & vbCrLf & "P.I. " & AnaIvaDoc
                                    Else
                                        ' The fiscal code is printed only when there is no VAT
                                        ' number.
                                        Intestatario_Glo = Intestatario_Glo & vbCrLf & "C.F. " & AnaCodFiscDoc
                                    End If
                                    If Not Nullo_Vuoto(AnaCognomeDoc_G) Then
                                        ' Guardian names are set only for private customers whose
                                        ' RifDoc_G is 1 or 2, so the line never appears for
                                        ' entities.
                                        Intestatario_Glo = Intestatario_Glo & vbCrLf & "Dati genitore: " & AnaCognomeDoc_G & " " & AnaNomeDoc_G
                                    End If
                                    If Not Nullo_Vuoto(AnaCodFiscDoc_G) Then
                                        Intestatario_Glo = Intestatario_Glo & vbCrLf & "C.F. genitore: " & AnaCodFiscDoc_G
                                    End If
                                End If
                                strSQL = "SELECT Note, Note_Stampa " & _
                                    " FROM Contatori_Fatture_Testate " & _
                                    " WHERE TipoFattura='RI' AND CodiceContatore=" & CChrQ(CodContatore)
                                drLettura3 = GetReaderFromSQL(strSQL, 30)
                                Do While drLettura3.Read()
                                    ' A NULL column leaves the global as the previous document set
                                    ' it.
                                    If Not IsDBNull(drLettura3("Note")) Then Note_Glo = drLettura3("Note")
                                    If Not IsDBNull(drLettura3("Note_Stampa")) Then Note_Stampa_Glo = drLettura3("Note_Stampa")
                                Loop
                                drLettura3.Close()
                                drLettura3 = Nothing
                                ' Taxable amount and VAT come from this receipt's breakdown. The
                                ' total is the sum of its line amounts plus the stamp, e.g. 50.00
                                ' + 72.00 + 2.00 = 124.00.
                                Imponibile_Glo = DSumQ("Imponibile", "wTmp_CalcoloIva", "1=1")
                                ' The VAT total is summed over this receipt's breakdown, so it
                                ' includes the split Cd_Iva2 parts.
                                IVA_Glo = DSumQ("Iva", "wTmp_CalcoloIva", "1=1")
                                Totale_Glo = DSumQ("Importo", "Righe_Ricevute", "CodiceContatore=" & CChrQ(CodContatore) & " And Codice=" & CChrQ(CodiceDoc)) + ImportoBollo
                                Bollo_Des_Glo = DesBollo
                                ' The stamp globals are set together with the totals, before the
                                ' form is shown.
                                Bollo_Importo_Glo = ImportoBollo
                                ' Show returns without waiting for the form to close. The PDF
                                ' check that follows relies on what the form writes while it is
                                ' being shown.
                                My.Forms.frmRicevute.Show()
                                ' The e-mail is prepared only if Ricevuta.pdf exists in the
                                ' startup folder after the form has been shown.
                                NomeFile = IO.Path.Combine(Application.StartupPath, "Ricevuta.pdf")
                                If My.Computer.FileSystem.FileExists(NomeFile) Then
                                    DesTipoDoc = "ricevuta"
                                    ' The subject is generated from document type, code and date.
                                    ' It replaces the template subject read at start-up.
                                    OggettoMex = "Invio " & DesTipoDoc & " n. " & CodiceDoc & " del " & Format(DataReg, "dd/MM/yyyy")
                                    DesMailing = DesModello
                                    If InStr(1, DesModello, "%nome%") > 0 Or InStr(1, DesModello, "%cognome%") Then
                                        ' Both placeholders are replaced in turn, so a template
                                        ' such as "Dear %nome%" with name X gives "Dear X".
                                        DesMailing = Replace(DesModello, "%nome%", AnaNomeDoc)
                                        DesMailing = Replace(DesMailing, "%cognome%", AnaCognomeDoc)
                                    End If
                                    strSQL = "DELETE FROM wTmp_Mailing"
                                    Call RunCommandFromSQL(strSQL, 30)
                                    ' The mailing table is emptied first so it holds just this
                                    ' message when the sender program starts.
                                    strSQL = "INSERT INTO wTmp_Mailing_SQL (Codice_Cliente, Oggetto_Messaggio, Testo_Messaggio, EMail, Conferma, Formato_Messaggio) VALUES (" & _
                                        CChrQ(Cod_Scad_Glo) & ", " & CChrQ(OggettoMex) & ", " & CChrQ(DesMailing) & ", " & CChrQ(Email_Cliente) & ", 1, 1)"
                                    Call RunCommandFromSQL(strSQL, 30)
                                    ' The database argument is the connection string cut before
                                    ' ";MultipleActiveResultSets=True". Example:
                                    ' "Server=x;Database=y;MultipleActiveResultSets=True" becomes
                                    ' "Server=x;Database=y". Both arguments are quoted because
                                    ' they may contain spaces.
                                    intSplitPtr = InStr(ConnString, ";MultipleActiveResultSets=True")
                                    If intSplitPtr > 0 Then
                                        ' Everything before the marker is kept; when the marker is
                                        ' missing DB_Name is not assigned here.
                                        DB_Name = Strings.Left(ConnString, intSplitPtr - 1)
                                    End If
                                    psiInvioRI = New ProcessStartInfo
                                    psiInvioRI.FileName = IO.Path.Combine(Application.StartupPath, "RentaFen.exe")
                                    ' The arguments are the database part of the connection string
                                    ' and the full PDF path, each in double quotes.
                                    psiInvioRI.Arguments = """" & DB_Name & """ """ & NomeFile & """"
                                    ' With UseShellExecute False the executable is started
                                    ' directly, without the shell.
                                    psiInvioRI.UseShellExecute = False
                                    psiInvioRI.WindowStyle = ProcessWindowStyle.Normal
                                    ' Process.Start returns once the process is launched; the loop
                                    ' below does the waiting.
                                    procInvioRI = Process.Start(psiInvioRI)
                                    ' This waits on the sender in 10-second slices, with no upper
                                    ' bound, and writes a status line to the console on each pass.
                                    ' The run goes on only after the sender exits.
                                    Do
                                        If Not procInvioRI.HasExited Then
                                            ' Refresh discards the cached process information, so
                                            ' Responding is evaluated afresh on every pass.
                                            procInvioRI.Refresh()
                                            If procInvioRI.Responding Then
                                                ' Responding reports whether the process's main
                                                ' window is answering messages. Only a console line
                                                ' is written either way, and the wait goes on.
                                                Console.WriteLine("Status = Running")
                                            Else
                                                Console.WriteLine("Status = Not Responding")
                                            End If
                                        End If
                                    Loop While Not procInvioRI.WaitForExit(10000)
                                    ' Only an exit code of 0 is recorded as sent (Tipo_Mailing 3).
                                    ' Mid drops the startup folder and its separator, leaving just
                                    ' "Ricevuta.pdf".
                                    If procInvioRI.ExitCode = 0 Then
                                        ' With a startup folder of 10 characters, the file name
                                        ' starts at position 12, just after the separator.
                                        NomeFile = Mid(NomeFile, Len(Application.StartupPath) + 2, Len(NomeFile) - Len(Application.StartupPath))
                                        strSQL = "INSERT INTO Clienti_Mailing (Codice_Cliente,      Tipo_Mailing, Codice_Operatore, Data_Invio,              TestoSMS,             Formato_Messaggio,   Oggetto_Messaggio,                Nome_File_Allegato) " & _
                                            " VALUES (                 " & CChrQ(Cod_Scad_Glo) & ",   3,            '', " & Data_SqlQ(Now.Date) & ", " & _
                                            CChrQ(DesMailing) & ", 1,         " & CChrQ(OggettoMex) & ", " & CChrQ(NomeFile) & ")"
                                        ' The sent row records Tipo_Mailing 3, an empty operator,
                                        ' today's date without time, and the body and subject
                                        ' exactly as queued.
                                        Call RunCommandFromSQL(strSQL, 30)
                                    End If
                                End If
                            End If
                        End If
                    Loop
                    ' Ends the receipt groups of this payment; control then reaches succ and the
                    ' next payment.
                    drLettura2.Close()
                    drLettura2 = Nothing
                ElseIf TipoDoc_Finale = 2 Then
                    ' The invoice date and time are fixed once per payment, like the receipt's.
                    DataReg_FA = Date.Now
                    OraReg_FA = TimeOfDay
                    AnnoDoc = Year(DataReg_FA)
                    ' 22 is the value Semaphore receives for invoices. It must be set before the
                    ' first call so that the Catch releases the right one.
                    TipoDoc_Des = 22
                    TipoDoc = "FA"
                    ' Invoices are grouped per counter and header among this customer's remaining
                    ' lines. The package summary rows are already gone.
                    strSQL = "SELECT Codice, Cd_Intestazione " & _
                        " FROM wTmp_MovimentiPN " & _
                        " WHERE Tipologia>0 AND Codice_Cliente=" & CChrQ(Cod_Scad_Glo) & " AND Selezionato <> 0 " & _
                        " GROUP BY Codice, Cd_Intestazione "
                    drLettura2 = GetReaderFromSQL(strSQL, 30)
                    Do While drLettura2.Read()
                        Cd_Intestazione = drLettura2("Cd_Intestazione")
                        ' CodContatore is the group's counter. Cd_Intestazione now holds the
                        ' group's header for the stamp settings and filters.
                        CodContatore = drLettura2("Codice")
                        ' Same Gen_Aut gate as for receipts, on the FA counter. Groups whose
                        ' counter fails it leave their lines in the table.
                        If CInt(DLookupQ("Gen_Aut", "Contatori_Fatture_Testate", "TipoFattura='FA' And CodiceContatore=" & CChrQ(CodContatore))) <> 0 Then
                            Call Semaphore(TipoDoc_Des, -1)
                            Errore = 2
                            ' Read inside the semaphore span.
                            Num_Prog_Testata = Num_Contatore_Fatture(TipoDoc, AnnoDoc, CodContatore)
                            Nuovo_Contatore = False
                            If Num_Prog_Testata = 0 Then
                                Nuovo_Contatore = True
                                Num_Prog_Testata = 1
                            Else
                                Num_Prog_Testata = Num_Prog_Testata + 1
                            End If
                            ' Errore 3 marks that the counter value is known and its write comes
                            ' next. The Catch treats 2 and 3 alike.
                            Errore = 3
                            If Nuovo_Contatore Then
                                strSQL = "INSERT INTO Contatori_Fatture (TipoFattura, CodiceContatore, Contatore, Anno ) VALUES (" & _
                                    CChrQ(TipoDoc) & "," & CChrQ(CodContatore) & "," & Num_Prog_Testata & ", " & AnnoDoc & ")"
                                Call RunCommandFromSQL(strSQL, 30)
                            Else
                                strSQL = "UPDATE Contatori_Fatture SET Contatore = " & Num_Prog_Testata & _
                                    " WHERE TipoFattura = " & CChrQ(TipoDoc) & " AND CodiceContatore=" & CChrQ(CodContatore) & " AND Anno = " & AnnoDoc
                                Call RunCommandFromSQL(strSQL, 30)
                            End If
                            ' CodiceContatoreDoc now holds the invoice number instead of the
                            ' default counter; the next payment reloads the default.
                            CodiceContatoreDoc = LTrim(Str(Num_Prog_Testata)) & "_" & Strings.Right(Str(AnnoDoc), 2)
                            If Not Nullo_Vuoto(Str_Err) Then
                                Str_Err = "Fattura utente " & Str_Err
                                Note_Ente_Glo = Str_Err
                            End If
                            ' Private invoice: Codice_Cliente and Codice_Ente are both the
                            ' customer code, and no EnteFatt or Note columns are written.
                            If Trovato_Ente = 0 Then
                                ' The invoice header is written with the stamp values left over
                                ' from before. The stamp check below overwrites Bollo_Importo and
                                ' Bollo_Des with the final values.
                                strSQL = "INSERT INTO Testate_FA (Codice, Data_Reg, Ora_Reg, Codice_Cliente, Cd_Intestazione, CodiceContatore, Numero, Codice_Operatore, Codice_Ente, Bollo_Importo, Bollo_Des) " & _
                                    " VALUES (" & CChrQ(CodiceContatoreDoc) & ", " & Data_SqlQ(DataReg_FA) & ", " & Ora_SqlG(OraReg_FA) & ", " & CChrQ(Cod_Scad_Glo) & ", " & _
                                    Cd_Intestazione & "," & CChrQ(CodContatore) & "," & Num_SqlQ(Num_Prog_Testata) & ", " & CChrQ(Codice_Operatore_Incassi) & ", " & _
                                    CChrQ(Cod_Scad_Glo) & ", " & Num_SqlQ(ImportoBollo) & ", " & CChrQ(DesBollo) & ")"
                            Else
                                ' Entity invoice: Codice_Cliente is the entity, Codice_Ente the
                                ' customer, EnteFatt -1 and Note the prefixed user text.
                                strSQL = "INSERT INTO Testate_FA (Codice, Data_Reg, Ora_Reg, Codice_Cliente, Cd_Intestazione, CodiceContatore, Numero, Codice_Operatore, Codice_Ente, Bollo_Importo, Bollo_Des, EnteFatt, Note) " & _
                                    " VALUES (" & CChrQ(CodiceContatoreDoc) & ", " & Data_SqlQ(DataReg_FA) & ", " & Ora_SqlG(OraReg_FA) & ", " & CChrQ(Cd_Ente) & ", " & _
                                    Cd_Intestazione & "," & CChrQ(CodContatore) & "," & Num_SqlQ(Num_Prog_Testata) & ", " & CChrQ(Codice_Operatore_Incassi) & ", " & _
                                    CChrQ(Cod_Scad_Glo) & ", " & Num_SqlQ(ImportoBollo) & ", " & CChrQ(DesBollo) & ", -1, " & CChrQ(Str_Err) & ")"
                            End If
                            ' The header goes in before its lines, which refer to it by
                            ' CodiceContatoreDoc and CodContatore.
                            Call RunCommandFromSQL(strSQL, 30)
                            ' Fixed-deadline lines get "-" as product code before they are copied
                            ' into the invoice lines below.
                            strSQL = "UPDATE wTmp_MovimentiPN SET Codice_Struttura = '-' WHERE Codice_Cliente=" & CChrQ(Cod_Scad_Glo) & _
                                " AND Tipologia In (9,10,11,12,21,22,23) "
                            ' Filtered by customer only, so lines of other counter groups still
                            ' waiting in the table are changed too.
                            Call RunCommandFromSQL(strSQL, 30)
                            ' Second VAT code per line from the package, multi-package,
                            ' subscription or article master. The multi-package update runs after
                            ' the package one and wins when both match. A missing code gives
                            ' Aliquota_Iva_S 0 through ISNULL.
                            strSQL = "UPDATE wTmp_MovimentiPN " & _
                                " SET wTmp_MovimentiPN.Cd_Iva_S=Anagrafica_Pacchetti.Cd_Iva_S " & _
                                " FROM wTmp_MovimentiPN INNER JOIN Anagrafica_Pacchetti ON wTmp_MovimentiPN.Codice_Abbonamento=Anagrafica_Pacchetti.Codice_Pacchetto " & _
                                " WHERE wTmp_MovimentiPN.Codice_Cliente=" & CChrQ(Cod_Scad_Glo) & " AND wTmp_MovimentiPN.Tipologia In (1,2,3)"
                            ' Package second VAT for types 1–3.
                            Call RunCommandFromSQL(strSQL, 30)
                            strSQL = "UPDATE wTmp_MovimentiPN " & _
                                " SET wTmp_MovimentiPN.Cd_Iva_S=Anagrafica_Pacchetti_Multipli.Cd_Iva_S " & _
                                " FROM wTmp_MovimentiPN INNER JOIN Anagrafica_Pacchetti_Multipli ON wTmp_MovimentiPN.Codice_Abbonamento=Anagrafica_Pacchetti_Multipli.Codice_PacchettoM " & _
                                " WHERE wTmp_MovimentiPN.Codice_Cliente=" & CChrQ(Cod_Scad_Glo) & " AND wTmp_MovimentiPN.Tipologia In (1,2,3)"
                            ' Multi-package second VAT, applied after the package one.
                            Call RunCommandFromSQL(strSQL, 30)
                            strSQL = "UPDATE wTmp_MovimentiPN " & _
                                " SET wTmp_MovimentiPN.Cd_Iva_S=Anagrafica_Abbonamenti.Cd_Iva_S " & _
                                " FROM wTmp_MovimentiPN INNER JOIN Anagrafica_Abbonamenti ON wTmp_MovimentiPN.Codice_Abbonamento=Anagrafica_Abbonamenti.Codice_Abbonamento " & _
                                " WHERE wTmp_MovimentiPN.Codice_Cliente=" & CChrQ(Cod_Scad_Glo) & " AND wTmp_MovimentiPN.Tipologia=4"
                            ' Subscription second VAT for type 4.
                            Call RunCommandFromSQL(strSQL, 30)
                            strSQL = "UPDATE wTmp_MovimentiPN " & _
                                " SET wTmp_MovimentiPN.Cd_Iva_S=Anagrafica_Articoli.Cd_Iva_S " & _
                                " FROM wTmp_MovimentiPN INNER JOIN Anagrafica_Articoli ON wTmp_MovimentiPN.Codice_Struttura=Anagrafica_Articoli.Codice_Articolo " & _
                                " WHERE wTmp_MovimentiPN.Codice_Cliente=" & CChrQ(Cod_Scad_Glo) & " AND wTmp_MovimentiPN.Tipologia=5"
                            ' Article second VAT for type 5, matched on the structure code.
                            Call RunCommandFromSQL(strSQL, 30)
                            ' Sconto takes Perc_Provv, and ID_Pagamento takes the paying movement,
                            ' which the already-invoiced checks match on.
                            strSQL = "INSERT INTO Righe_FA (Codice, Qta, Prezzo_Unitario, Codice_Prodotto, Descrizione, Notes, Tipologia, ID_Movimento, Cd_Iva, Aliquota_Iva, Cd_Transazione, Sconto, CodiceContatore, Importo_Sconto, Codice_Cliente, ID_Pacchetto, ID_Pagamento, Cd_Iva_S, Aliquota_Iva_S) " & _
                                " SELECT " & CChrQ(CodiceContatoreDoc) & _
                                ", wTmp_MovimentiPN.Qta, wTmp_MovimentiPN.Prezzo_Unitario, wTmp_MovimentiPN.Codice_Struttura, wTmp_MovimentiPN.DesVendita, wTmp_MovimentiPN.Causale, wTmp_MovimentiPN.Tipologia, wTmp_MovimentiPN.ID, wTmp_MovimentiPN.Cd_Iva, a.Aliquota, wTmp_MovimentiPN.Cd_Transazione, wTmp_MovimentiPN.Perc_Provv, wTmp_MovimentiPN.Codice, wTmp_MovimentiPN.Importo_Sconto, wTmp_MovimentiPN.Codice_Ente, wTmp_MovimentiPN.ID_Pacchetto, wTmp_MovimentiPN.IDRif, wTmp_MovimentiPN.Cd_Iva_S, ISNULL(b.Aliquota, 0) " & _
                                " FROM wTmp_MovimentiPN LEFT JOIN Tabella_IVA a ON wTmp_MovimentiPN.Cd_Iva=a.Cd_Iva " & _
                                " LEFT JOIN Tabella_IVA b ON wTmp_MovimentiPN.Cd_Iva_S=b.Cd_Iva " & _
                                " WHERE wTmp_MovimentiPN.Tipologia>0 AND wTmp_MovimentiPN.Codice_Cliente=" & CChrQ(Cod_Scad_Glo) & _
                                " AND wTmp_MovimentiPN.Selezionato<>0 AND wTmp_MovimentiPN.Cd_Intestazione=" & Num_SqlQ(Cd_Intestazione) & _
                                " AND wTmp_MovimentiPN.Codice=" & CChrQ(CodContatore)
                            ' Aliquota_Iva is the rate of Cd_Iva from the left join. A line
                            ' without Cd_Iva gets a NULL rate and is rebuilt below; Aliquota_Iva_S
                            ' falls back to 0 through ISNULL.
                            Call RunCommandFromSQL(strSQL, 30)
                            strSQL = "DELETE FROM wTmp_MovimentiPN " & _
                                " WHERE Tipologia>0 AND Codice_Cliente=" & CChrQ(Cod_Scad_Glo) & " AND Selezionato<>0 AND Cd_Intestazione=" & Num_SqlQ(Cd_Intestazione) & _
                                " AND Codice=" & CChrQ(CodContatore)
                            ' Uses the same filter as the insert, so exactly the lines written to
                            ' this invoice leave the work table.
                            Call RunCommandFromSQL(strSQL, 30)
                            ' Invoice lines with no Cd_Iva are the split-VAT lines cleared
                            ' earlier. Each is rebuilt as one line per VAT part, and TotFatt =
                            ' Qta*Prezzo_Unitario is the amount shared out. Example: TotFatt
                            ' 100.00 with Perc_Iva 70 gives 70.00 on Cd_Iva and, because Perc_Iva
                            ' < 100, 30.00 on Cd_Iva2.
                            strSQL = "SELECT ID, Tipologia, ID_Movimento, ID_Pacchetto, Cd_Iva, (Qta*Prezzo_Unitario) AS TotFatt " & _
                                " FROM Righe_FA " & _
                                " WHERE Codice=" & CChrQ(CodiceContatoreDoc) & " AND CodiceContatore=" & CChrQ(CodContatore) & _
                                " AND (Cd_Iva Is Null OR Cd_Iva='')"
                            ' Each line without a VAT code is handled on its own. The type cases
                            ' below empty wTmp_CalcoloIva before filling it for that line.
                            drLettura3 = GetReaderFromSQL(strSQL, 30)
                            Do While drLettura3.Read()
                                Select Case drLettura3("Tipologia")
                                    Case 1, 2, 3
                                        ' Types 1–3 are looked up among sale rows with Tipologia 2
                                        ' of the same package; type 4 among sale rows with
                                        ' Tipologia 1. In both, CodiceN of the movement is the
                                        ' sale code.
                                        CodiceN = DLookupQ("CodiceN", "PN_Movimenti", "ID=" & drLettura3("ID_Movimento"))
                                        ' Emptied per line, so the parts inserted below belong to
                                        ' this line alone.
                                        strSQL = "DELETE FROM wTmp_CalcoloIva"
                                        Call RunCommandFromSQL(strSQL, 30)
                                        strSQL = "INSERT INTO wTmp_CalcoloIva_SQL (ID, Cd_Iva, Importo, Sconto, Cd_Iva_S) " & _
                                            " SELECT " & drLettura3("ID") & ", Cd_Iva, (" & Num_SqlQ(drLettura3("TotFatt")) & "/100.00)*Perc_Iva, Sconto, Cd_Iva_S " & _
                                            " FROM Gestione_Vendite " & _
                                            " WHERE Tipologia=2 AND Codice=" & CodiceN & " AND ID_Pacchetto=" & drLettura3("ID_Pacchetto")
                                        ' The sale code and the package ID are concatenated as
                                        ' read. Only package course rows (Tipologia 2) of that
                                        ' package are used.
                                        Call RunCommandFromSQL(strSQL, 30)
                                        strSQL = "INSERT INTO wTmp_CalcoloIva_SQL (ID, Cd_Iva, Importo, Sconto, Cd_Iva_S) " & _
                                            " SELECT " & drLettura3("ID") & ", Cd_Iva2, (" & Num_SqlQ(drLettura3("TotFatt")) & "/100.00)*(100.00-Perc_Iva), Sconto, Cd_Iva_S " & _
                                            " FROM Gestione_Vendite " & _
                                            " WHERE Tipologia=2 AND Codice=" & CodiceN & " AND ID_Pacchetto=" & drLettura3("ID_Pacchetto") & " AND Perc_Iva<100"
                                        ' The second part exists only when Perc_Iva < 100; with
                                        ' Perc_Iva 100 the line gets a single part on Cd_Iva.
                                        Call RunCommandFromSQL(strSQL, 30)
                                    Case 4
                                        CodiceN = DLookupQ("CodiceN", "PN_Movimenti", "ID=" & drLettura3("ID_Movimento"))
                                        strSQL = "DELETE FROM wTmp_CalcoloIva"
                                        Call RunCommandFromSQL(strSQL, 30)
                                        strSQL = "INSERT INTO wTmp_CalcoloIva_SQL (ID, Cd_Iva, Importo, Sconto, Cd_Iva_S) " & _
                                            " SELECT " & drLettura3("ID") & ", Cd_Iva, (" & Num_SqlQ(drLettura3("TotFatt")) & "/100.00)*Perc_Iva, Sconto, Cd_Iva_S " & _
                                            " FROM Gestione_Vendite " & _
                                            " WHERE Tipologia=1 AND Codice=" & CodiceN
                                        ' Subscriptions use the sale row with Tipologia 1 and the
                                        ' same code, with no package condition.
                                        Call RunCommandFromSQL(strSQL, 30)
                                        strSQL = "INSERT INTO wTmp_CalcoloIva_SQL (ID, Cd_Iva, Importo, Sconto, Cd_Iva_S) " & _
                                            " SELECT " & drLettura3("ID") & ", Cd_Iva2, (" & Num_SqlQ(drLettura3("TotFatt")) & "/100.00)*(100.00-Perc_Iva), Sconto, Cd_Iva_S " & _
                                            " FROM Gestione_Vendite " & _
                                            " WHERE Tipologia=1 AND Codice=" & CodiceN & " AND Perc_Iva<100"
                                        ' The Cd_Iva2 part of a subscription, again only when
                                        ' Perc_Iva < 100.
                                        Call RunCommandFromSQL(strSQL, 30)
                                End Select
                                strSQL = "UPDATE wTmp_CalcoloIva " & _
                                    " SET wTmp_CalcoloIva.Aliquota_Iva=Tabella_Iva.Aliquota " & _
                                    " FROM wTmp_CalcoloIva, Tabella_Iva " & _
                                    " WHERE wTmp_CalcoloIva.Cd_Iva=Tabella_Iva.Cd_Iva"
                                ' The main rate of each part.
                                Call RunCommandFromSQL(strSQL, 30)
                                strSQL = "UPDATE wTmp_CalcoloIva " & _
                                    " SET wTmp_CalcoloIva.Aliquota_Iva_S=Tabella_Iva.Aliquota " & _
                                    " FROM wTmp_CalcoloIva, Tabella_Iva " & _
                                    " WHERE wTmp_CalcoloIva.Cd_Iva_S=Tabella_Iva.Cd_Iva"
                                ' The second rate, from Cd_Iva_S, looked up the same way.
                                Call RunCommandFromSQL(strSQL, 30)
                                ' Each part copies the original line and takes its price, VAT
                                ' codes and rates from the breakdown row with the same line ID.
                                strSQL = "INSERT INTO Righe_FA (Codice, Qta, Prezzo_Unitario, Codice_Prodotto, Descrizione, Notes, Tipologia, ID_Movimento, Cd_Iva, Aliquota_Iva, Cd_Transazione, Sconto, CodiceContatore, Importo_Sconto, Codice_Cliente, ID_Pacchetto, ID_Pagamento, CD_Iva_S, Aliquota_Iva_S) " & _
                                    " SELECT Righe_FA.Codice, Righe_FA.Qta, wTmp_CalcoloIva.Importo, Righe_FA.Codice_Prodotto, Righe_FA.Descrizione, Righe_FA.Notes, Righe_FA.Tipologia, Righe_FA.ID_Movimento, wTmp_CalcoloIva.Cd_Iva, wTmp_CalcoloIva.Aliquota_Iva, Righe_FA.Cd_Transazione, Righe_FA.Sconto, Righe_FA.CodiceContatore, Righe_FA.Importo_Sconto, Righe_FA.Codice_Cliente, Righe_FA.ID_Pacchetto, Righe_FA.ID_Pagamento, wTmp_CalcoloIva.Cd_Iva_S, wTmp_CalcoloIva.Aliquota_Iva_S " & _
                                    " FROM Righe_FA INNER JOIN wTmp_CalcoloIva ON Righe_FA.ID=wTmp_CalcoloIva.ID " & _
                                    " WHERE Righe_FA.ID=" & drLettura3("ID")
                                ' Each part's amount goes into Prezzo_Unitario, while Qta and the
                                ' other columns are copied from the original line.
                                Call RunCommandFromSQL(strSQL, 30)
                            Loop
                            ' Closed before the deletion of the original lines, which this reader
                            ' was walking.
                            drLettura3.Close()
                            ' The original lines still without a VAT code are removed once their
                            ' parts have been inserted. This also removes lines of types other
                            ' than 1–4, for which the Select above makes no parts.
                            strSQL = "DELETE FROM Righe_FA " & _
                                " WHERE Codice=" & CChrQ(CodiceContatoreDoc) & " AND CodiceContatore=" & CChrQ(CodContatore) & _
                                " AND (Cd_Iva Is Null OR Cd_Iva='')"
                            ' Runs after all parts are inserted. The parts carry a Cd_Iva whenever
                            ' the sale row had one, so they survive this delete.
                            Call RunCommandFromSQL(strSQL, 30)
                            strSQL = "SELECT Bollo_SuFat, Bollo_Importo, Bollo_ImportoRif, Bollo_Des " & _
                                " FROM Anagrafica_Intestazioni_FA " & _
                                " WHERE Cd_Intestazione=" & Cd_Intestazione
                            drLettura3 = GetReaderFromSQL(strSQL, 30)
                            Do While drLettura3.Read()
                                ' Same precondition as for receipts: Bollo_SuFat, Bollo_Importo
                                ' and Bollo_ImportoRif must not be NULL for this header.
                                Bollo_SuFat = drLettura3("Bollo_SuFat")
                                ' Stamp amount and threshold come from the group's header.
                                ImportoBollo = drLettura3("Bollo_Importo")
                                ImportoTotRif = drLettura3("Bollo_ImportoRif")
                                ' A NULL Bollo_Des keeps the description left from before.
                                If Not IsDBNull(drLettura3("Bollo_Des")) Then DesBollo = drLettura3("Bollo_Des")
                            Loop
                            drLettura3.Close()
                            ' For invoices, only lines that are zero-rate on both the main and the
                            ' second VAT count toward the threshold, and lines whose Natura_FE is
                            ' N6 are left out. The rule is the same as for receipts: strictly
                            ' above Bollo_ImportoRif.
                            If Bollo_SuFat <> 0 And ImportoTotRif > 0 Then
                                ' Imponibile is summed from this invoice's Righe_FA as stored. The
                                ' inner join on Tabella_IVA leaves out lines whose Cd_Iva is not
                                ' in that table.
                                strSQL = "SELECT SUM(Imponibile) AS ImportoRif " & _
                                    " FROM Righe_FA INNER JOIN Tabella_IVA ON Righe_FA.Cd_Iva=Tabella_IVA.Cd_IVA " & _
                                    " WHERE Righe_FA.Aliquota_Iva=0 AND Righe_FA.Aliquota_IVA_S=0 AND (Tabella_IVA.Natura_FE Is Null OR Tabella_IVA.Natura_FE='' OR Tabella_IVA.Natura_FE<>'N6') AND Righe_FA.Codice=" & _
                                    CChrQ(CodiceContatoreDoc) & " AND Righe_FA.CodiceContatore=" & CChrQ(CodContatore)
                                drLettura3 = GetReaderFromSQL(strSQL, 30)
                                ' As for receipts, an aggregate without GROUP BY gives one row, so
                                ' the NULL test inside the loop is what catches an empty match.
                                If drLettura3.HasRows Then
                                    Do While drLettura3.Read()
                                        If Nullo_Vuoto(drLettura3("ImportoRif")) Then
                                            ImportoBollo = 0
                                            DesBollo = ""
                                        ElseIf drLettura3("ImportoRif") <= ImportoTotRif Then
                                            ImportoBollo = 0
                                            DesBollo = ""
                                        End If
                                    Loop
                                Else
                                    ImportoBollo = 0
                                    DesBollo = ""
                                End If
                                drLettura3.Close()
                                drLettura3 = Nothing
                            Else
                                ' Stamp disabled for the header, or no positive threshold: the
                                ' invoice gets 0 and an empty description.
                                ImportoBollo = 0
                                DesBollo = ""
                            End If
                            strSQL = "UPDATE Testate_FA " & _
                                " SET Bollo_Importo=" & Num_SqlQ(ImportoBollo) & ", Bollo_Des=" & CChrQ(DesBollo) & _
                                " WHERE Codice=" & CChrQ(CodiceContatoreDoc) & " AND CodiceContatore=" & CChrQ(CodContatore)
                            ' Overwrites the stamp values written on the header at insert time
                            ' with the values just decided.
                            Call RunCommandFromSQL(strSQL, 30)
                            ' The log entry uses operation 25 for both receipts and invoices.
                            DesLog = "Fattura attiva " & CodContatore & " " & CodiceContatoreDoc & " del " & Format(DataReg_FA, "dd/MM/yyyy")
                            strSQL = "INSERT INTO Log_Operatore (Codice_Operatore, Dati_Operatore, Codice_Cliente, Dati_Cliente, Op, Descrizi, Data_Log, Ora_Log) VALUES (" & _
                                CChrQ(Codice_Operatore_Incassi) & ", " & CChrQ(DesOperatore) & ", " & CChrQ(Cod_Scad_Glo) & ", " & CChrQ(DesIntestazDoc) & _
                                ", 25, " & CChrQ(DesLog) & ", " & Data_SqlQ(Date.Now) & ", " & Ora_SqlG(TimeOfDay) & ")"
                            ' Written inside the semaphore span, before the release.
                            Call RunCommandFromSQL(strSQL, 30)
                            ' Released after the log entry, as for receipts.
                            Call Semaphore(TipoDoc_Des, 0)
                            Errore = 1
                            ' As for receipts, any nonzero Invio_Doc passes when Conferma_Email is
                            ' True. The print data, the form and the e-mail are produced only
                            ' here.
                            If Invio_Documenti And Conferma_Email Then
                                ' wTmp_Righe_FA is the print table for the invoice form. Every
                                ' insert below filters on this invoice's counter and code.
                                strSQL = "DELETE FROM wTmp_Righe_FA"
                                Call RunCommandFromSQL(strSQL, 30)
                                ' The print rows come from five inserts. Lines without Cd_Iva_S
                                ' are listed with their own VAT and flagged ID = 1. Lines with
                                ' Cd_Iva_S are listed with Iva_S and Aliquota_IVA_S and flagged
                                ' -1. Types 1–3 that carry a Codice_Abbonamento are collapsed into
                                ' one row per subscription, with Tipologia 0, Codice_Prodotto =
                                ' Codice_Abbonamento and the highest movement ID. Qta_FE replaces
                                ' Qta whenever it is not zero.
                                strSQL = "INSERT INTO wTmp_Righe_FA_SQL (Imponibile, Iva, Codice, CodiceContatore, Cd_Iva, Descrizione, Aliquota_IVA, Sconto, Codice_Prodotto, Tipologia, ID_Movimento, Importo_Sconto, Imponibile_L, Iva_L, Notes, Data_Acquisto, Cd_Transazione, Qta, DesManuale, ID) " & _
                                    " SELECT Righe_FA.Imponibile, Righe_FA.Iva, Righe_FA.Codice, Righe_FA.CodiceContatore, Righe_FA.Cd_Iva, Tabella_Iva.Descrizi, Righe_FA.Aliquota_IVA, Righe_FA.Sconto, Righe_FA.Codice_Prodotto, Righe_FA.Tipologia, Righe_FA.ID_Movimento, Righe_FA.Importo_Sconto, Righe_FA.Imponibile_L, Righe_FA.Iva_L, Righe_FA.Notes, PN_Movimenti.Data_Mov, Righe_FA.Cd_Transazione, CASE WHEN Righe_FA.Qta_FE=0 THEN Righe_FA.Qta ELSE Righe_FA.Qta_FE END, Righe_FA.DesManuale, 1 " & _
                                    " FROM Righe_FA INNER JOIN PN_Movimenti ON Righe_FA.ID_Movimento=PN_Movimenti.ID INNER JOIN Tabella_IVA ON Righe_FA.Cd_Iva = Tabella_IVA.Cd_IVA " & _
                                    " WHERE PN_Movimenti.Tipologia In (1,2,3) AND PN_Movimenti.Codice_Abbonamento Is Null AND Righe_FA.CodiceContatore = " & CChrQ(CodContatore) & _
                                    " AND Righe_FA.Codice = " & CChrQ(CodiceContatoreDoc) & _
                                    " AND (Righe_FA.Cd_Iva_S Is Null OR Righe_FA.Cd_Iva_S='')"
                                ' Each insert inner-joins PN_Movimenti and Tabella_IVA, so lines
                                ' whose movement or VAT code is missing there are not printed.
                                Call RunCommandFromSQL(strSQL, 30)
                                strSQL = "INSERT INTO wTmp_Righe_FA_SQL (Imponibile, Iva, Codice, CodiceContatore, Cd_Iva, Descrizione, Aliquota_IVA, Sconto, Codice_Prodotto, Tipologia, ID_Movimento, Importo_Sconto, Imponibile_L, Iva_L, Notes, Data_Acquisto, Cd_Transazione, Qta, DesManuale, ID) " & _
                                    " SELECT SUM(Righe_FA.Imponibile), SUM(Righe_FA.Iva), Righe_FA.Codice, Righe_FA.CodiceContatore, Righe_FA.Cd_Iva, Tabella_Iva.Descrizi, Righe_FA.Aliquota_IVA, Righe_FA.Sconto, PN_Movimenti.Codice_Abbonamento, 0, MAX(Righe_FA.ID_Movimento), SUM(Righe_FA.Importo_Sconto), SUM(Righe_FA.Imponibile_L), SUM(Righe_FA.Iva_L), Righe_FA.Notes, PN_Movimenti.Data_Mov, Righe_FA.Cd_Transazione, CASE WHEN Righe_FA.Qta_FE=0 THEN Righe_FA.Qta ELSE Righe_FA.Qta_FE END, Righe_FA.DesManuale, 1 " & _
                                    " FROM Righe_FA INNER JOIN PN_Movimenti ON Righe_FA.ID_Movimento=PN_Movimenti.ID INNER JOIN Tabella_IVA ON Righe_FA.Cd_Iva = Tabella_IVA.Cd_IVA " & _
                                    " WHERE PN_Movimenti.Tipologia In (1,2,3) AND PN_Movimenti.Codice_Abbonamento Is Not Null AND Righe_FA.CodiceContatore = " & CChrQ(CodContatore) & _
                                    " AND Righe_FA.Codice = " & CChrQ(CodiceContatoreDoc) & _
                                    " AND (Righe_FA.Cd_Iva_S Is Null OR Righe_FA.Cd_Iva_S='') " & _
                                    " GROUP BY Righe_FA.Codice, Righe_FA.CodiceContatore, Righe_FA.Cd_Iva, Tabella_Iva.Descrizi, Righe_FA.Aliquota_IVA, Righe_FA.Sconto, PN_Movimenti.Codice_Abbonamento, Righe_FA.Notes, PN_Movimenti.Data_Mov, Righe_FA.Cd_Transazione, Righe_FA.ID_Pacchetto, CASE WHEN Righe_FA.Qta_FE=0 THEN Righe_FA.Qta ELSE Righe_FA.Qta_FE END, Righe_FA.DesManuale"
                                ' Subscription lines sharing VAT, discount, notes, date,
                                ' transaction, package, quantity and manual description collapse
                                ' to one row; three lines with 30.00 taxable each give one row of
                                ' 90.00.
                                Call RunCommandFromSQL(strSQL, 30)
                                strSQL = "INSERT INTO wTmp_Righe_FA_SQL (Imponibile, Iva, Codice, CodiceContatore, Cd_Iva, Descrizione, Aliquota_IVA, Sconto, Codice_Prodotto, Tipologia, ID_Movimento, Importo_Sconto, Imponibile_L, Iva_L, Notes, Data_Acquisto, Cd_Transazione, Qta, DesManuale, ID) " & _
                                    " SELECT Righe_FA.Imponibile, Righe_FA.Iva, Righe_FA.Codice, Righe_FA.CodiceContatore, Righe_FA.Cd_Iva, Tabella_Iva.Descrizi, Righe_FA.Aliquota_IVA, Righe_FA.Sconto, Righe_FA.Codice_Prodotto, Righe_FA.Tipologia, Righe_FA.ID_Movimento, Righe_FA.Importo_Sconto, Righe_FA.Imponibile_L, Righe_FA.Iva_L, Righe_FA.Notes, PN_Movimenti.Data_Mov, Righe_FA.Cd_Transazione, CASE WHEN Righe_FA.Qta_FE=0 THEN Righe_FA.Qta ELSE Righe_FA.Qta_FE END, Righe_FA.DesManuale, 1 " & _
                                    " FROM Righe_FA INNER JOIN PN_Movimenti ON Righe_FA.ID_Movimento=PN_Movimenti.ID INNER JOIN Tabella_IVA ON Righe_FA.Cd_Iva = Tabella_IVA.Cd_IVA " & _
                                    " WHERE PN_Movimenti.Tipologia Not In (1,2,3) AND Righe_FA.CodiceContatore = " & CChrQ(CodContatore) & _
                                    " AND Righe_FA.Codice = " & CChrQ(CodiceContatoreDoc) & _
                                    " AND (Righe_FA.Cd_Iva_S Is Null OR Righe_FA.Cd_Iva_S='')"
                                ' All other types are listed one row per line.
                                Call RunCommandFromSQL(strSQL, 30)
                                strSQL = "INSERT INTO wTmp_Righe_FA_SQL (Imponibile, Iva, Codice, CodiceContatore, Cd_Iva, Descrizione, Aliquota_IVA, Sconto, Codice_Prodotto, Tipologia, ID_Movimento, Importo_Sconto, Imponibile_L, Iva_L, Notes, Data_Acquisto, Cd_Transazione, Qta, DesManuale, ID) " & _
                                    " SELECT Righe_FA.Imponibile, Righe_FA.Iva_S, Righe_FA.Codice, Righe_FA.CodiceContatore, Righe_FA.Cd_Iva_S, Tabella_Iva.Descrizi, Righe_FA.Aliquota_IVA_S, Righe_FA.Sconto, Righe_FA.Codice_Prodotto, Righe_FA.Tipologia, Righe_FA.ID_Movimento, Righe_FA.Importo_Sconto, Righe_FA.Imponibile_L, Righe_FA.Iva_L, Righe_FA.Notes, PN_Movimenti.Data_Mov, Righe_FA.Cd_Transazione, CASE WHEN Righe_FA.Qta_FE=0 THEN Righe_FA.Qta ELSE Righe_FA.Qta_FE END, Righe_FA.DesManuale, -1 " & _
                                    " FROM Righe_FA INNER JOIN PN_Movimenti ON Righe_FA.ID_Movimento=PN_Movimenti.ID INNER JOIN Tabella_IVA ON Righe_FA.Cd_Iva_S = Tabella_IVA.Cd_IVA " & _
                                    " WHERE PN_Movimenti.Tipologia In (1,2,3) AND PN_Movimenti.Codice_Abbonamento Is Null AND Righe_FA.CodiceContatore = " & CChrQ(CodContatore) & _
                                    " AND Righe_FA.Codice = " & CChrQ(CodiceContatoreDoc)
                                ' Lines with a Cd_Iva_S get no row from the three inserts above,
                                ' because those require Cd_Iva_S to be empty. The -1 rows here and
                                ' below are their only print rows.
                                Call RunCommandFromSQL(strSQL, 30)
                                strSQL = "INSERT INTO wTmp_Righe_FA_SQL (Imponibile, Iva, Codice, CodiceContatore, Cd_Iva, Descrizione, Aliquota_IVA, Sconto, Codice_Prodotto, Tipologia, ID_Movimento, Importo_Sconto, Imponibile_L, Iva_L, Notes, Data_Acquisto, Cd_Transazione, Qta, DesManuale, ID) " & _
                                    " SELECT SUM(Righe_FA.Imponibile), SUM(Righe_FA.Iva_S), Righe_FA.Codice, Righe_FA.CodiceContatore, Righe_FA.Cd_Iva_S, Tabella_Iva.Descrizi, Righe_FA.Aliquota_IVA_S, Righe_FA.Sconto, PN_Movimenti.Codice_Abbonamento, 0, MAX(Righe_FA.ID_Movimento), SUM(Righe_FA.Importo_Sconto), SUM(Righe_FA.Imponibile_L), SUM(Righe_FA.Iva_L), Righe_FA.Notes, PN_Movimenti.Data_Mov, Righe_FA.Cd_Transazione, CASE WHEN Righe_FA.Qta_FE=0 THEN Righe_FA.Qta ELSE Righe_FA.Qta_FE END, Righe_FA.DesManuale, -1 " & _
                                    " FROM Righe_FA INNER JOIN PN_Movimenti ON Righe_FA.ID_Movimento=PN_Movimenti.ID INNER JOIN Tabella_IVA ON Righe_FA.Cd_Iva_S = Tabella_IVA.Cd_IVA " & _
                                    " WHERE PN_Movimenti.Tipologia In (1,2,3) AND PN_Movimenti.Codice_Abbonamento Is Not Null AND Righe_FA.CodiceContatore = " & CChrQ(CodContatore) & _
                                    " AND Righe_FA.Codice = " & CChrQ(CodiceContatoreDoc) & _
                                    " GROUP BY Righe_FA.Codice, Righe_FA.CodiceContatore, Righe_FA.Cd_Iva_S, Tabella_Iva.Descrizi, Righe_FA.Aliquota_IVA_S, Righe_FA.Sconto, PN_Movimenti.Codice_Abbonamento, Righe_FA.Notes, PN_Movimenti.Data_Mov, Righe_FA.Cd_Transazione, Righe_FA.ID_Pacchetto, CASE WHEN Righe_FA.Qta_FE=0 THEN Righe_FA.Qta ELSE Righe_FA.Qta_FE END, Righe_FA.DesManuale"
                                ' Collapsed subscription rows for the second VAT, grouped like the
                                ' first-VAT version.
                                Call RunCommandFromSQL(strSQL, 30)
                                strSQL = "INSERT INTO wTmp_Righe_FA_SQL (Imponibile, Iva, Codice, CodiceContatore, Cd_Iva, Descrizione, Aliquota_IVA, Sconto, Codice_Prodotto, Tipologia, ID_Movimento, Importo_Sconto, Imponibile_L, Iva_L, Notes, Data_Acquisto, Cd_Transazione, Qta, DesManuale, ID) " & _
                                    " SELECT Righe_FA.Imponibile, Righe_FA.Iva_S, Righe_FA.Codice, Righe_FA.CodiceContatore, Righe_FA.Cd_Iva_S, Tabella_Iva.Descrizi, Righe_FA.Aliquota_IVA_S, Righe_FA.Sconto, Righe_FA.Codice_Prodotto, Righe_FA.Tipologia, Righe_FA.ID_Movimento, Righe_FA.Importo_Sconto, Righe_FA.Imponibile_L, Righe_FA.Iva_L, Righe_FA.Notes, PN_Movimenti.Data_Mov, Righe_FA.Cd_Transazione, CASE WHEN Righe_FA.Qta_FE=0 THEN Righe_FA.Qta ELSE Righe_FA.Qta_FE END, Righe_FA.DesManuale, -1 " & _
                                    " FROM Righe_FA INNER JOIN PN_Movimenti ON Righe_FA.ID_Movimento=PN_Movimenti.ID INNER JOIN Tabella_IVA ON Righe_FA.Cd_Iva_S = Tabella_IVA.Cd_IVA " & _
                                    " WHERE PN_Movimenti.Tipologia Not In (1,2,3) AND Righe_FA.CodiceContatore = " & CChrQ(CodContatore) & _
                                    " AND Righe_FA.Codice = " & CChrQ(CodiceContatoreDoc)
                                ' Other types with a second VAT, one row per line.
                                Call RunCommandFromSQL(strSQL, 30)
                                strSQL = "SELECT IDK, Codice_Prodotto, Tipologia, ID_Movimento, DesManuale " & _
                                    " FROM wTmp_Righe_FA"
                                drLettura3 = GetReaderFromSQL(strSQL, 30)
                                Do While drLettura3.Read()
                                    ' Descrizione_Riga_FA gives the manual description when the
                                    ' line has one, otherwise the sale text reached through the
                                    ' movement.
                                    DesRigaFA = Descrizione_Riga_FA(drLettura3("Codice_Prodotto"), drLettura3("Tipologia"), drLettura3("ID_Movimento"), drLettura3("DesManuale"))
                                    strSQL = "UPDATE wTmp_Righe_FA " & _
                                        " SET Des_Prov=" & CChrQ(DesRigaFA) & " WHERE IDK=" & Num_SqlQ(drLettura3("IDK"))
                                    ' Each print row is updated by its IDK.
                                    Call RunCommandFromSQL(strSQL, 30)
                                Loop
                                drLettura3.Close()
                                ' The printed code is the counter code, a space and the invoice
                                ' number.
                                Codice_Glo = CodContatore & " " & CodiceContatoreDoc
                                Data_Reg_Glo = Format(DataReg_FA, "dd/MM/yyyy")
                                Intestatario_Glo = ""
                                If Cod_Scad_Glo <> Codice_Cliente_Fittizio Then
                                    Intestatario_Glo = AnaCognomeDoc & " " & AnaNomeDoc
                                    Intestatario_Glo = Intestatario_Glo & vbCrLf & AnaIndirizzoDoc
                                    Intestatario_Glo = Intestatario_Glo & vbCrLf & AnaCapDoc & " " & AnaCittaDoc & " " & AnaProvDoc
                                    If Not Nullo_Vuoto(AnaIvaDoc) Then
                                        Intestatario_Glo = Intestatario_Glo & vbCrLf & "P.I. " & AnaIvaDoc
                                    Else
                                        Intestatario_Glo = Intestatario_Glo & vbCrLf & "C.F. " & AnaCodFiscDoc
                                    End If
                                    If Not Nullo_Vuoto(AnaCognomeDoc_G) Then
                                        Intestatario_Glo = Intestatario_Glo & vbCrLf & "Dati genitore: " & AnaCognomeDoc_G & " " & AnaNomeDoc_G
                                    End If
                                    If Not Nullo_Vuoto(AnaCodFiscDoc_G) Then
                                        Intestatario_Glo = Intestatario_Glo & vbCrLf & "C.F. genitore: " & AnaCodFiscDoc_G
                                    End If
                                End If
                                strSQL = "SELECT Note, Note_Stampa " & _
                                    " FROM Contatori_Fatture_Testate " & _
                                    " WHERE TipoFattura='FA' AND CodiceContatore=" & CChrQ(CodContatore)
                                drLettura3 = GetReaderFromSQL(strSQL, 30)
                                Do While drLettura3.Read()
                                    If Not IsDBNull(drLettura3("Note")) Then Note_Glo = drLettura3("Note")
                                    If Not IsDBNull(drLettura3("Note_Stampa")) Then Note_Stampa_Glo = drLettura3("Note_Stampa")
                                Loop
                                drLettura3.Close()
                                drLettura3 = Nothing
                                ' Both sums are over the print rows, so a collapsed subscription
                                ' row counts once with its summed values.
                                Imponibile_Glo = DSumQ("Imponibile", "wTmp_Righe_FA", "1=1")
                                IVA_Glo = DSumQ("Iva", "wTmp_Righe_FA", "1=1")
                                ' Pagare_Glo leaves out the VAT of the rows flagged -1 (those
                                ' listed with Cd_Iva_S); Totale_Glo includes it. Example:
                                ' Imponibile 150.00, IVA 33.00 of which 11.00 on -1 rows, stamp
                                ' 2.00: Totale 185.00, Pagare 174.00.
                                Pagare_Glo = Imponibile_Glo + IVA_Glo - DSumQ("Iva", "wTmp_Righe_FA", "ID=-1") + ImportoBollo
                                ' Totale_Glo keeps the VAT of the -1 rows that Pagare_Glo leaves
                                ' out.
                                Totale_Glo = Imponibile_Glo + IVA_Glo + ImportoBollo
                                Bollo_Des_Glo = DesBollo
                                Bollo_Importo_Glo = ImportoBollo
                                ' As for receipts, the PDF check that follows relies on what the
                                ' form writes while being shown.
                                My.Forms.frmFatture.Show()
                                NomeFile = IO.Path.Combine(Application.StartupPath, "Fattura.pdf")
                                If My.Computer.FileSystem.FileExists(NomeFile) Then
                                    DesTipoDoc = "fattura"
                                    ' The subject uses the invoice number held in
                                    ' CodiceContatoreDoc.
                                    OggettoMex = "Invio " & DesTipoDoc & " n. " & CodiceContatoreDoc & " del " & Format(DataReg_FA, "dd/MM/yyyy")
                                    DesMailing = DesModello
                                    If InStr(1, DesModello, "%nome%") > 0 Or InStr(1, DesModello, "%cognome%") Then
                                        DesMailing = Replace(DesModello, "%nome%", AnaNomeDoc)
                                        DesMailing = Replace(DesMailing, "%cognome%", AnaCognomeDoc)
                                    End If
                                    strSQL = "DELETE FROM wTmp_Mailing"
                                    Call RunCommandFromSQL(strSQL, 30)
                                    strSQL = "INSERT INTO wTmp_Mailing_SQL (Codice_Cliente, Oggetto_Messaggio, Testo_Messaggio, EMail, Conferma, Formato_Messaggio) VALUES (" & _
                                        CChrQ(Cod_Scad_Glo) & ", " & CChrQ(OggettoMex) & ", " & CChrQ(DesMailing) & ", " & CChrQ(Email_Cliente) & ", 1, 1)"
                                    ' The mailing table holds this single message when the sender
                                    ' starts.
                                    Call RunCommandFromSQL(strSQL, 30)
                                    intSplitPtr = InStr(ConnString, ";MultipleActiveResultSets=True")
                                    If intSplitPtr > 0 Then
                                        ' Same cut of the connection string as for receipts.
                                        DB_Name = Strings.Left(ConnString, intSplitPtr - 1)
                                    End If
                                    psiInvioFA = New ProcessStartInfo
                                    psiInvioFA.FileName = IO.Path.Combine(Application.StartupPath, "RentaFen.exe")
                                    ' Same two quoted arguments, with the invoice PDF path.
                                    psiInvioFA.Arguments = """" & DB_Name & """ """ & NomeFile & """"
                                    psiInvioFA.UseShellExecute = False
                                    psiInvioFA.WindowStyle = ProcessWindowStyle.Normal
                                    ' The same sender program, waited on by the same open-ended
                                    ' loop.
                                    procInvioFA = Process.Start(psiInvioFA)
                                    Do
                                        If Not procInvioFA.HasExited Then
                                            procInvioFA.Refresh()
                                            If procInvioFA.Responding Then
                                                Console.WriteLine("Status = Running")
                                            Else
                                                Console.WriteLine("Status = Not Responding")
                                            End If
                                        End If
                                    Loop While Not procInvioFA.WaitForExit(10000)
                                    ' Only an exit code of 0 adds the sent row.
                                    If procInvioFA.ExitCode = 0 Then
                                        NomeFile = Mid(NomeFile, Len(Application.StartupPath) + 2, Len(NomeFile) - Len(Application.StartupPath))
                                        strSQL = "INSERT INTO Clienti_Mailing (Codice_Cliente,      Tipo_Mailing, Codice_Operatore, Data_Invio,              TestoSMS,             Formato_Messaggio,   Oggetto_Messaggio,                Nome_File_Allegato) " & _
                                            " VALUES (                 " & CChrQ(Cod_Scad_Glo) & ",   3,            '', " & Data_SqlQ(Now.Date) & ", " & _
                                            CChrQ(DesMailing) & ", 1,         " & CChrQ(OggettoMex) & ", " & CChrQ(NomeFile) & ")"
                                        ' Same sent row as for receipts, with the invoice subject
                                        ' and the file name Fattura.pdf.
                                        Call RunCommandFromSQL(strSQL, 30)
                                    End If
                                End If
                            End If
                        End If
                    Loop
                    ' Ends the invoice groups of this payment; control then reaches succ and the
                    ' next payment.
                    drLettura2.Close()
                End If
' Target for skipped payments; processing resumes with the next payment row.
succ:
            Loop
            ' Reached after the last payment row has been read.
            drLettura.Close()
            drLettura = Nothing

            ' 0 means every candidate payment row was read. It does not say whether any document
            ' was produced.
            Return 0
        Catch ex As Exception
            ' Only a failure between the two Semaphore calls (Errore 2 or 3) needs the reset, and
            ' TipoDoc_Des still holds the branch's value. Any error ends the whole run: the
            ' customers still unread get no document.
            If Errore = 2 Or Errore = 3 Then Call Semaphore(TipoDoc_Des, 0)
            ' The log line names the failing method through reflection and ends with a line break.
            Call WriteToFile(Now.ToString _
                            & " - Errore funzione " & _
                            System.Reflection.MethodBase.GetCurrentMethod().ToString & _
                            ": " & ex.Message & vbCrLf, _
                        LogFile)
            ' -1 tells the caller the run stopped at the first exception.
            Return -1
        End Try
    End Function

End Class
