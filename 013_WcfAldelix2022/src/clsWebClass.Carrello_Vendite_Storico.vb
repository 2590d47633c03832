Imports WcfAldelix2022.modCommonFun
Imports System.Web
Imports System.Web.Script.Serialization
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Activation
Imports System.ServiceModel.Web

Imports System.Data.SqlClient

Imports System.Net.Security
Imports System.Net.WebRequestMethods

Imports System.Security.Cryptography

Imports MimeKit
Imports MailKit.Net.Smtp
Imports MailKit
Imports System.Net.Mail
Imports System.Text.RegularExpressions

Partial Public Class clsWebClass

    ''' <summary>
    ''' Returns the client's ten most recent web-booked payment groups as one VENDITE document. Each
    ''' VENDITA carries the payment date, the transaction code, the two PayPal identifiers and the
    ''' summed payment, followed by one OGGETTO per sale line of that transaction. ESITO and ERRMSG
    ''' close the document on both the success and the error path.
    ''' </summary>
    Public Function Carrello_Vendite_Storico(ByRef Cliente As String) As String
        Const NomeFunzione As String = "Carrello_Vendite_Storico"
        Dim Rec As SqlClient.SqlDataReader
        Dim RecCompare As SqlClient.SqlDataReader
        Dim sSQL As String
        Dim XMLVendite As String
        Dim DescrVendita As String
        Dim ImportoVendita As Double
        Dim DataVendita As String
        Dim ImportoTotaleVendita As Double
        Dim NumeroAutorizzazione1 As Object
        Dim NumeroAutorizzazione2 As Object
        Dim CodiceTransazione As Object
        Dim DataPagamento As Object

        Dim strDataOggi As String = Format(Today, "dd/MM/yyyy")
        Dim strOraAdesso As String = Format(Now, "HH:mm")


        ' The root tag is opened before Try so that Finally can still close the document when the
        ' connection or a query fails. If a failure happens inside the inner loop, the reply keeps
        ' a VENDITA block without its closing tag.
        XMLVendite = "<VENDITE>"
        Try
            ' cnGlob is opened here only if it is closed, and it is closed again in Finally, so
            ' every call ends with the shared connection closed.
            If (cnGlob.State <> ConnectionState.Open) Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' TuttoOK and MsgErrore are fields declared outside this method. They are reset here
            ' and read back in Finally to build ESITO and ERRMSG.
            MsgErrore = vbNullString
            TuttoOK = 1


            'RICERCA ULTIME VENDITE (APERTE E CHIUSE)
            sSQL = "SELECT TOP 10 Cd_Transazione, Data_Pagamento, ID_PayPal1, ID_PayPal2, SUM(Costo_Pagamento) AS TotPag " &
                   " FROM Gestione_Pagamenti " &
                   " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND Cd_Transazione In " &
                   "(SELECT Cd_Transazione" &
                   " FROM Gestione_Vendite" &
                   " WHERE Codice_Cliente=" & CChrQ(Cliente) & " AND Web_Pren<>0) " &
                   " GROUP BY Cd_Transazione, Data_Pagamento, ID_PayPal1, ID_PayPal2 " &
                   " ORDER BY Data_Pagamento DESC"

            ' The query groups by payment date and both PayPal ids as well as by transaction, so a
            ' transaction paid on two different dates yields two VENDITA blocks. TOP 10 counts
            ' these groups, not transactions. Only transactions with at least one Gestione_Vendite
            ' row for the same client and Web_Pren<>0 are considered.
            RecCompare = GetReaderFromSQL(sSQL, Nothing, 30)
            If RecCompare.HasRows Then
                Do While RecCompare.Read()
                    CodiceTransazione = RecCompare("Cd_Transazione")
                    ' A null or empty payment date is passed on as Nothing, so DATA shows whatever
                    ' StringaZeroSeNullo returns for Nothing rather than a formatted date.
                    If Nullo_Vuoto(RecCompare("Data_Pagamento")) Then
                        DataPagamento = Nothing
                    Else
                        DataPagamento = Format(RecCompare("Data_Pagamento"), "dd/MM/yyyy")
                    End If
                    ' TotPag is the SUM of Costo_Pagamento within the group. IMPORTOTOT is not
                    ' derived from the sale lines listed below it.
                    ImportoTotaleVendita = RecCompare("TotPag")
                    NumeroAutorizzazione1 = RecCompare("ID_PayPal1")
                    NumeroAutorizzazione2 = RecCompare("ID_PayPal2")

                    XMLVendite = XMLVendite & "<VENDITA>"
                    XMLVendite = XMLVendite & "<DATA><![CDATA[" & StringaZeroSeNullo(DataPagamento) & "]]></DATA>"
                    XMLVendite = XMLVendite & "<CODICE>" & BW_CStr(CodiceTransazione) & "</CODICE>"
                    XMLVendite = XMLVendite & "<NUM1>" & BW_CStr(NumeroAutorizzazione1) & "</NUM1>"
                    XMLVendite = XMLVendite & "<NUM2>" & BW_CStr(NumeroAutorizzazione2) & "</NUM2>"
                    XMLVendite = XMLVendite & "<IMPORTOTOT>" & Format(ImportoTotaleVendita, "#,##0.00") & "</IMPORTOTOT>"
                    ' The inner query fetches every sale line of the current transaction while the
                    ' outer reader stays on that row. These lines are filtered only by
                    ' Cd_Transazione, not by client or Web_Pren.
                    sSQL = "SELECT DesVendita, Importo, Sconto " &
                           " FROM Gestione_Vendite " &
                           " WHERE Cd_Transazione=" & CodiceTransazione

                    Rec = GetReaderFromSQL(sSQL, Nothing, 30)
                    If Rec.HasRows Then
                        Do While Rec.Read()
                            DescrVendita = Rec("DesVendita")
                            ' Sconto is a percentage of Importo and is applied before
                            ' Conversione_Euro_Dett. For example, Importo 120 with Sconto 10 gives
                            ' 120 - 1.2 * 10 = 108, shown as 108.00.
                            ImportoVendita = Conversione_Euro_Dett(Rec("Importo") - (Rec("Importo") / 100 * Rec("Sconto")))
                            XMLVendite = XMLVendite & "<OGGETTO>"
                            XMLVendite = XMLVendite & "<DESOGGETTO><![CDATA[" & StringaZeroSeNullo(DescrVendita) & "]]></DESOGGETTO>"
                            XMLVendite = XMLVendite & "<IMPORTOPARZ>" & Format(ImportoVendita, "#,##0.00") & "</IMPORTOPARZ>"
                            XMLVendite = XMLVendite & "</OGGETTO>"
                        Loop
                    End If
                    ' Each transaction's reader is closed before the outer loop advances, so at
                    ' most one inner reader is open at a time.
                    Rec.Close()
                    XMLVendite = XMLVendite & "</VENDITA>"
                Loop
            End If
            RecCompare.Close()
        Catch ex As Exception
            ' On failure ESITO becomes 0, and the exception message goes both to the log and to
            ' ERRMSG.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            Call WriteLog("Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
        Finally
            XMLVendite = XMLVendite & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            XMLVendite = XMLVendite & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
            XMLVendite = XMLVendite & "</VENDITE>"
            ' The return value is assigned inside Finally, so the caller receives a closed VENDITE
            ' document even after an exception.
            Carrello_Vendite_Storico = XMLVendite
            RecCompare = Nothing
            Rec = Nothing
            If (cnGlob.State = ConnectionState.Open) Then
                cnGlob.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Checks whether the client may add one item of type Tipo to the web cart and returns a single
    ''' VENDITA with the item's code, description and validity dates. ESITO 0 with text in ERRMSG
    ''' means the purchase is refused. Because Codice is ByRef, a catalogue match overwrites it with
    ''' the code read from the database.
    ''' </summary>
    Public Function Carrello_Vendite_Riepilogo_Date(
        ByRef Tipo As Object,
        ByRef Codice As Object,
        ByRef Cliente As String) As String
        Const NomeFunzione As String = "Carrello_Vendite_Riepilogo_Date"
        Dim Rec As SqlClient.SqlDataReader
        Dim strSQL As String
        Dim strSQL2 As String
        Dim sDescrizione As Object
        Dim lLimiteAcquisti As Integer
        Dim iGiorniOContatore As Object
        Dim lGiorniRinnovoSpesa As Integer
        Dim lRinnovoSpesa As Integer
        Dim VenditaEsclusiva As Object
        Dim dDataInizio As Object
        Dim dDataFine As Object
        Dim strDataOggi As String = Format(Today, "dd/MM/yyyy")
        Dim strOraAdesso As String = Format(Now, "HH:mm")


        Try
            If (cnGlob.State <> ConnectionState.Open) Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            TuttoOK = 1
            MsgErrore = vbNullString

            strSQL2 = "SELECT Limite_Web, Giorni_Riac, Giorni_Rinnovo " &
                      " FROM Impostazioni_Funzionamento"
            ' Only the first settings row is used, because Exit Do leaves after one Read.
            ' Limite_Web from this row is the overall cap on unsettled web sales.
            Rec = GetReaderFromSQL(strSQL2, Nothing, 30)
            If Rec.HasRows Then
                Do While Rec.Read()
                    lLimiteAcquisti = Rec("Limite_Web")
                    lRinnovoSpesa = Rec("Giorni_Riac")
                    lGiorniRinnovoSpesa = Rec("Giorni_Rinnovo")
                    Exit Do
                Loop
            End If
            Rec.Close()

            ' A refusal here does not stop the method. The Select Case still runs and nothing
            ' resets TuttoOK to 1, but a later item check may replace MsgErrore with its own text.
            ' A global limit of 0 or less skips this check.
            If lLimiteAcquisti > 0 Then
                If Verifica_Carrello_Vendite(Cliente, lLimiteAcquisti) = 0 Then
                    TuttoOK = 0
                    MsgErrore = "Attenzione! E' stato raggiunto il limite di vendite non ancora regolarizzate (" & lLimiteAcquisti & "). Riprovare la prenotazione dopo aver verificato il carrello vendite."
                End If
            End If

            ' Tipo is compared with string literals. A value outside 1 to 4, 8 and 9 matches no
            ' case and leaves the description and both dates unset.
            Select Case Tipo
                Case "1" 'ABBONAMENTI
                    strSQL2 = "SELECT TOP 1 Codice_Abbonamento, Descrizione, Costo_Abbonamento AS Prezzo, Prezzo_Web, Note_Web, Limite_Web, Valido_Da_Web, Valido_A_Web, Totale_Web, " &
                              "Periodo_Attivazione, Vendita_Esclusiva " &
                              " FROM Anagrafica_Abbonamenti " &
                              " WHERE Codice_Abbonamento='" & Replace(CStr(Codice), "'", "''") & "'"
                    Rec = GetReaderFromSQL(strSQL2, Nothing, 30)
                    If Rec.HasRows Then
                        Do While Rec.Read()
                            ' The code and description come from the catalogue row.
                            ' lLimiteAcquisti is replaced by the item's own Limite_Web, so from
                            ' here on the limit is per item rather than global.
                            Codice = Rec("Codice_Abbonamento")
                            sDescrizione = Rec("Descrizione")
                            lLimiteAcquisti = Rec("Limite_Web")
                            iGiorniOContatore = Rec("Periodo_Attivazione")
                            VenditaEsclusiva = Rec("Vendita_Esclusiva")
                            dDataInizio = strDataOggi
                            ' The end date is the start date plus Periodo_Attivazione days. A
                            ' period of 30 ends thirty days after today, and a period of 0 ends
                            ' today.
                            dDataFine = Format(DateAdd("d", iGiorniOContatore, dDataInizio), "dd/MM/yyyy")
                            If lLimiteAcquisti > 0 Then
                                ' The purchase is refused when the client already has as many
                                ' pending web memberships for this code as the limit allows, where
                                ' pending means Web_Pren<>0 and Fatto=0. With Limite_Web 2 and two
                                ' such rows, 2 >= 2 blocks a third.
                                If DCountQ("*", "Gestione_Iscrizioni", "Codice_Cliente=" & CChrQ(Cliente) & " And Codice_Abbonamento=" & CChrQ(Codice) &
                                           " And Web_Pren<>0 And Fatto=0", 0) >= lLimiteAcquisti Then
                                    MsgErrore = "Attenzione! Risultano altri abbonamenti acquistati e non ancora regolarizzati. Operazione annullata."
                                    TuttoOK = 0
                                End If
                            End If
                            Exit Do
                        Loop
                    End If
                    Rec.Close()
                Case "2" 'ARTICOLI BAR
                    ' Bar articles have no validity period, so the start and end dates are both
                    ' today.
                    strSQL2 = "SELECT TOP 1 Codice_Articolo, Descrizione, Prezzo_Unitario AS Prezzo, Prezzo_Web, Limite_Web, Note_Web, Valido_Da_Web, Valido_A_Web, Totale_Web " &
                              " FROM Anagrafica_Articoli " &
                              " WHERE Codice_Articolo='" & Replace(CStr(Codice), "'", "''") & "'"
                    Rec = GetReaderFromSQL(strSQL2, Nothing, 30)
                    If Rec.HasRows Then
                        Do While Rec.Read()
                            Codice = Rec("Codice_Articolo")
                            sDescrizione = Rec("Descrizione")
                            lLimiteAcquisti = Rec("Limite_Web")
                            dDataInizio = strDataOggi
                            dDataFine = strDataOggi
                            Exit Do
                        Loop
                    End If
                    Rec.Close()
                    ' This check runs after the reader is closed. When no article matches Codice,
                    ' lLimiteAcquisti still holds the settings value read at the top, and the
                    ' count uses the code as sent.
                    If lLimiteAcquisti > 0 Then
                        If DCountQ("*", "Gestione_Bar", "Codice_Cliente=" & CChrQ(Cliente) & " And Codice_Articolo=" & CChrQ(Codice) & " And Web_Pren<>0 And Fatto=0", 0) >= lLimiteAcquisti Then
                            MsgErrore = "Attenzione! Risultano altri articoli acquistati e non ancora regolarizzati. Operazione annullata."
                            TuttoOK = 0
                        End If
                    End If
                Case "3" 'PACCHETTI INTEGRATIVI PER ABBONAMENTI
                    strSQL2 = "SELECT TOP 1 Codice_Pacchetto, Descrizione, Costo_Pacchetto AS Prezzo, Prezzo_Web, Note_Web, Limite_Web, Valido_Da_Web, Valido_A_Web, Totale_Web, " &
                              "Periodo_Attivazione " &
                              " FROM Anagrafica_Pacchetti " &
                              " WHERE Codice_Pacchetto='" & Replace(CStr(Codice), "'", "''") & "'"
                    Rec = GetReaderFromSQL(strSQL2, Nothing, 30)
                    If Rec.HasRows Then
                        Do While Rec.Read()
                            Codice = Rec("Codice_Pacchetto")
                            sDescrizione = Rec("Descrizione")
                            lLimiteAcquisti = Rec("Limite_Web")
                            iGiorniOContatore = Rec("Periodo_Attivazione")
                            dDataInizio = strDataOggi
                            dDataFine = Format(DateAdd("d", iGiorniOContatore, dDataInizio), "dd/MM/yyyy")
                            If lLimiteAcquisti > 0 Then
                                ' Single packages are counted as Gestione_Aggiunte rows whose
                                ' Codice_Pacchetto matches, using the same pending condition as
                                ' memberships.
                                If DCountQ("ID_Pacchetto", "Gestione_Aggiunte", "Codice_Cliente=" & CChrQ(Cliente) & " And Codice_Pacchetto=" & CChrQ(Codice) &
                                           " And Web_Pren<>0 And Fatto=0", 1) >= lLimiteAcquisti Then
                                    MsgErrore = "Attenzione! Risultano altri pacchetti integrativi acquistati e non ancora regolarizzati. Operazione annullata."
                                    TuttoOK = 0
                                End If
                            End If
                            Exit Do
                        Loop
                    End If
                    Rec.Close()
                Case "4" 'PACCHETTI MULTIPLI PER ABBONAMENTI
                    strSQL2 = "SELECT TOP 1 Codice_PacchettoM, Descrizione, Costo_PacchettoM AS Prezzo, Prezzo_Web, Note_Web, Limite_Web, Valido_Da_Web, Valido_A_Web, Totale_Web, " &
                              "Periodo_Attivazione " &
                              " FROM Anagrafica_Pacchetti_Multipli " &
                              " WHERE Codice_PacchettoM='" & Replace(CStr(Codice), "'", "''") & "'"
                    Rec = GetReaderFromSQL(strSQL2, Nothing, 30)
                    If Rec.HasRows Then
                        Do While Rec.Read()
                            Codice = Rec("Codice_PacchettoM")
                            sDescrizione = Rec("Descrizione")
                            lLimiteAcquisti = Rec("Limite_Web")
                            iGiorniOContatore = Rec("Periodo_Attivazione")
                            dDataInizio = strDataOggi
                            dDataFine = Format(DateAdd("d", iGiorniOContatore, dDataInizio), "dd/MM/yyyy")
                            If lLimiteAcquisti > 0 Then
                                ' Multiple packages use the same table but match on
                                ' Codice_PacchettoM. The refusal text is the same as for single
                                ' packages, so ERRMSG does not tell the two types apart.
                                If DCountQ("ID_Pacchetto", "Gestione_Aggiunte", "Codice_Cliente=" & CChrQ(Cliente) & " And Codice_PacchettoM=" & CChrQ(Codice) & " And Web_Pren<>0 And Fatto=0", 1) >= lLimiteAcquisti Then
                                    MsgErrore = "Attenzione! Risultano altri pacchetti integrativi acquistati e non ancora regolarizzati. Operazione annullata."
                                    TuttoOK = 0
                                End If
                            End If
                            Exit Do
                        Loop
                    End If
                    Rec.Close()
                ' Types 8 and 9 do no catalogue lookup and no per-item limit check. Both dates are
                ' today, DESC carries no description and Codice is returned as sent.
                Case "8" 'MANTENUTO IN ATTESA QUALCHE GIORNO IL POSTO IN ALLENAMENTO
                    dDataInizio = strDataOggi
                    dDataFine = strDataOggi
                Case "9" 'MANTENUTO IN ATTESA QUALCHE GIORNO IL PACCHETTO ISCRITTI IN SALA PESI
                    dDataInizio = strDataOggi
                    dDataFine = strDataOggi
            End Select
        Catch ex As Exception
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            Call WriteLog("Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
        Finally
            ' Tipo and Codice pass through SecurityElement.Escape, which turns <, >, &, " and '
            ' into entities. CODICE is also wrapped in literal single quotes that a reader must
            ' strip. The description is in CDATA instead, and the dates are already formatted as
            ' dd/MM/yyyy strings.
            Carrello_Vendite_Riepilogo_Date = "<VENDITA>" +
                                              "<TIPO>" + System.Security.SecurityElement.Escape(Convert.ToString(Tipo)) + "</TIPO>" +
                                              "<CODICE>'" + System.Security.SecurityElement.Escape(Convert.ToString(Codice)) + "'</CODICE>" +
                                              "<DESC><![CDATA[" + StringaZeroSeNullo(sDescrizione) + "]]></DESC>" +
                                              "<DATAI>" + dDataInizio + "</DATAI>" +
                                              "<DATAF>" + dDataFine + "</DATAF>" +
                                              "<ESITO>" + BW_CStr(TuttoOK) + "</ESITO>" +
                                              "<ERRMSG><![CDATA[" + MsgErrore + "]]></ERRMSG>" +
                                              "</VENDITA>"
            Rec = Nothing
            ' As in the history method, the shared connection is closed on every exit path,
            ' including after a refusal.
            If (cnGlob.State = ConnectionState.Open) Then
                cnGlob.Close()
            End If
        End Try
    End Function

End Class
