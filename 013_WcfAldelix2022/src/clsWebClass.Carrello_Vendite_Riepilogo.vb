Partial Public Class clsWebClass

    ''' <summary>
    ''' Prices one item for one client and returns the result as a VENDITA XML fragment: the item
    ''' type is chosen by Tipo ("1" to "9"), and the price comes from the item's master record with
    ''' at most one promotion applied. Codice is ByRef and is overwritten with the code read from
    ''' the database, so the caller sees the stored value. Importo is used only for type "9". The
    ''' XML is built in Finally, so every path returns it, including failures, where ESITO is 0 and
    ''' ERRMSG carries the reason.
    ''' </summary>
    Public Function Carrello_Vendite_Riepilogo(ByRef Tipo As String, ByRef Codice As String, ByRef Cliente As String, ByRef Importo As String) As String
        Dim strXML As String
        Dim cProc As String = "Carrello_Vendite_Riepilogo"
        ' rdT1 reads the outer row (settings, blocking dues, promo or item); rdT3 is opened and
        ' closed inside an rdT1 loop, so two readers are open on cnGlob at the same time while an
        ' item row is processed.
        Dim rdT1 As SqlClient.SqlDataReader, rdT3 As SqlClient.SqlDataReader
        Dim Desc As Object = Nothing, Note As Object = Nothing, NoteP As Object
        Dim Prezzo As Double = Nothing, NoteW As Object = Nothing, Modalita As Object = Nothing
        Dim CodPromo As Object = Nothing, xTpP As Object, Vendite As Object, Inizio As Object, Scadenza As Object
        Dim Gruppo As Object, ScontoP As Double = 0, ImportoScP As Object = 0
        Dim VenditeG As Object, fAppo As Object, VenditeEsclusive As Object, CodCentro As Object
        Dim TuttoOKS As Object, Gestisci As Object
        Dim ImportoVendita As Object
        ' Taken once at entry and passed to the exclusive-sale check, so the whole call uses one
        ' date even if it runs past midnight.
        Dim DataOggi As Date = Today
        Dim Db_DataEntry As Object, PuntiRec1 As Object, PuntiRec2 As Object, PuntiRecGiorni As Object, GiorniRiac As Object, GiorniRinnovo As Object


        Dim xSQL As String
        Dim Tipologia As Object

        ' The success flag, the error message and the connection are shared members, not locals;
        ' the Finally block reads them to build the reply and then closes the connection.
        Try
            ' Reuses the shared connection if it is already open; otherwise it reapplies the
            ' connection string before opening, because the Finally block closes it after every
            ' call.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' Resets the shared outcome left by any earlier call; each check below can only lower
            ' TuttoOK to 0 and set its own message.
            TuttoOK = 1
            MsgErrore = vbNullString

            Note = Nothing

            ' Only the first row of the settings table is read, because of the Exit While below;
            ' each column is copied into a local Object as it is.
            xSQL = "SELECT Data_Fine_Obb, Punti_Rec1, Punti_Rec2, Punti_Rec_Giorni, Giorni_Riac, Giorni_Rinnovo " &
                    " FROM Impostazioni_Funzionamento"
            rdT1 = GetReaderFromSQL(xSQL)
            If rdT1.HasRows = True Then
                While rdT1.Read()

                    Db_DataEntry = rdT1("Data_Fine_Obb")
                    PuntiRec1 = rdT1("Punti_Rec1")
                    PuntiRec2 = rdT1("Punti_Rec2")
                    PuntiRecGiorni = rdT1("Punti_Rec_Giorni")
                    GiorniRiac = rdT1("Giorni_Riac")
                    GiorniRinnovo = rdT1("Giorni_Rinnovo")

                    Exit While
                End While
            End If
            rdT1.Close()

            ' Lists the fixed dues that are managed and that block sales; the client must have no
            ' open entry of any of them before anything is priced.
            xSQL = "SELECT Tipo_Scadenza FROM Tabella_ScadenzeFisse " &
                   " WHERE Gestisci<>0 AND No_Vendite<>0"
            rdT1 = GetReaderFromSQL(xSQL)
            If rdT1.HasRows = True Then
                ' The loop stops at the first blocking due it finds, so MsgErrore describes a
                ' single failure; And evaluates Read() even when TuttoOK is already 0.
                While rdT1.Read() And TuttoOK = 1
                    Gestisci = rdT1("Tipo_Scadenza")
                    ' Maps Tipo_Scadenza to the Modalita code used in Giornale: 1→2, 2→3, 3→14,
                    ' 4→19, 5→20, 6→21. For example, a due with Tipo_Scadenza 3 makes the check
                    ' count Giornale rows of this client with Modalita=14.
                    If Gestisci = 1 Then
                        Tipologia = 2
                    ElseIf Gestisci = 2 Then
                        Tipologia = 3
                    ElseIf Gestisci = 3 Then
                        Tipologia = 14
                    ElseIf Gestisci = 4 Then
                        Tipologia = 19
                    ElseIf Gestisci = 5 Then
                        Tipologia = 20
                    ElseIf Gestisci = 6 Then
                        Tipologia = 21
                    End If
                    ' Any matching Giornale row counts as an outstanding due; DCountQ's last
                    ' argument is passed as 0 here.
                    If DCountQ("ID", "Giornale", "Codice_Cliente=" & CChrQ(Cliente) & " And Modalita=" & Tipologia, 0) > 0 Then
                        TuttoOK = 0
                        MsgErrore = "Attenzione! Per proseguire è necessario che l'utente sia in regola con le scadenze fisse obbligatorie che abilitano la vendita."
                    End If
                End While
            End If
            rdT1.Close()

            ' GoTo jumps to the label just before Catch, which leaves the Try block; Finally then
            ' replies with ESITO 0, the passed Codice and an IMPORTO of 0.00.
            If TuttoOK = 0 Then
                GoTo Gestione_Err
            End If

            ' Default is "no promotion": Modalita 0, no promo code and no sales cap, so the checks
            ' below are skipped unless a Modalita=1 row is found.
            Modalita = 0
            CodPromo = Nothing
            Vendite = 0
            Prezzo = 0
            ScontoP = 0
            ImportoScP = 0

            ' Looks for a Modalita=1 promotion for this client and code. Tipo_Promo is limited to
            ' 0, 2 and 3, which are exactly the three cases handled by the sales-counting Select
            ' Case blocks below, so one of them always builds the filter.
            xSQL = "SELECT Tipo_Promo, Codice_Promo, Tipologia, Codice, Sconto, Importo_Sconto, Inizio, Scadenza, Vendite, Gruppo, Notes " &
                        " FROM wTmp_PromoWeb_SQL " &
                        " WHERE Modalita=1 AND Tipo_Promo In (0,2,3) AND Codice_Cliente=" & CChrQ(Cliente) & " AND Codice=" & CChrQ(Codice)
            rdT1 = GetReaderFromSQL(xSQL)
            If rdT1.HasRows = True Then
                While rdT1.Read()

                    ' Only the first matching row is used (Exit While). Its fields are kept for
                    ' every item type, and Vendite is the sales cap, where 0 means no cap.
                    Modalita = 1
                    xTpP = rdT1("Tipo_Promo")
                    CodPromo = rdT1("Codice_Promo")
                    Vendite = rdT1("Vendite")
                    Inizio = rdT1("Inizio")
                    Scadenza = rdT1("Scadenza")
                    Gruppo = rdT1("Gruppo")
                    ScontoP = rdT1("Sconto")
                    ImportoScP = rdT1("Importo_Sconto")
                    NoteP = rdT1("Notes")

                    Exit While
                End While
            End If
            rdT1.Close()

            ' Each branch reads the item master, may withdraw the Modalita=1 promotion once its
            ' cap is reached, and then applies either that promotion or a Modalita=2 discount. The
            ' two kinds of promotion never combine.
            Select Case Tipo
                Case "1"

                    ' TOP 1 on the code; Costo_Abbonamento is aliased to Prezzo so that all
                    ' branches read the list price under the same name.
                    xSQL = "SELECT TOP 1 Codice_Abbonamento, Descrizione, Costo_Abbonamento AS Prezzo, Prezzo_Web, Note_Web, Limite_Web, Valido_Da_Web, Valido_A_Web, Totale_Web, " &
                            "Vendita_Esclusiva, Codice_Centro " &
                            " FROM Anagrafica_Abbonamenti " &
                            " WHERE Codice_Abbonamento=" & CChrQ(Codice)
                    rdT1 = GetReaderFromSQL(xSQL)
                    If rdT1.HasRows = True Then
                        While rdT1.Read()

                            ' Codice is replaced with the stored code, which is then used in the
                            ' XML and in the later lookups.
                            Codice = rdT1("Codice_Abbonamento")
                            Desc = rdT1("Descrizione")
                            Note = rdT1("Note_Web")
                            NoteW = rdT1("Limite_Web")
                            Prezzo = rdT1("Prezzo")

                            ' Kept for use after the reader is closed: the exclusive-sale check
                            ' and the associated dues check need them.
                            VenditeEsclusive = rdT1("Vendita_Esclusiva")
                            CodCentro = rdT1("Codice_Centro")

                            ' The cap is enforced only when the promotion set one; without a
                            ' Modalita=1 row Vendite is 0 and this block is skipped.
                            If Vendite > 0 Then
                                ' Builds the WHERE conditions on Gestione_Iscrizioni. Type 0
                                ' counts web bookings from Inizio, and up to Scadenza only when
                                ' one is set; type 2 counts rows carrying this promo code between
                                ' the dates; type 3 adds the web-only condition to type 2.
                                Select Case xTpP
                                    Case 0
                                        xSQL = "Web_Pren<>0 AND Data_Reg>=" & Data_SqlQ(Inizio)
                                        If Not Nullo_Vuoto(Scadenza) Then
                                            xSQL = xSQL & " AND Data_Reg<=" & Data_SqlQ(Scadenza)
                                        End If
                                    Case 2
                                        xSQL = "Codice_Promo=" & CChrQ(CodPromo) & " AND Data_Reg BETWEEN " & Data_SqlQ(Inizio) & " AND " & Data_SqlQ(Scadenza)
                                    Case 3
                                        xSQL = "Codice_Promo=" & CChrQ(CodPromo) & " AND Data_Reg BETWEEN " & Data_SqlQ(Inizio) & " AND " & Data_SqlQ(Scadenza) & " AND Web_Pren<>0"
                                End Select

                                ' With a Gruppo the count covers every code in the client's
                                ' Modalita=1 promotion group, so sales of any item in the group
                                ' use up the shared cap; without one it covers only this
                                ' subscription.
                                If Not Nullo_Vuoto(Gruppo) Then
                                    xSQL = xSQL & " AND Codice_Abbonamento In " &
                                            " (SELECT Codice FROM wTmp_PromoWeb_SQL " &
                                            " WHERE Modalita=1 AND Codice_Cliente=" & CChrQ(Cliente) & " AND Gruppo=" & CChrQ(Gruppo) & ")"
                                Else
                                    xSQL = xSQL & " AND Codice_Abbonamento=" & CChrQ(Codice)
                                End If

                                ' The condition string built above is wrapped into the final COUNT
                                ' query, so xSQL is reused: first as a fragment, then as the full
                                ' statement.
                                VenditeG = 0
                                xSQL = "SELECT COUNT(Codice_Iscrizione) AS TotV " &
                                        " FROM Gestione_Iscrizioni " &
                                        " WHERE " & xSQL
                                rdT3 = GetReaderFromSQL(xSQL)
                                If rdT3.HasRows = True Then
                                    While rdT3.Read()

                                        VenditeG = rdT3("TotV")

                                        Exit While
                                    End While
                                End If
                                rdT3.Close()

                                ' The promotion is withdrawn once the sales reach the cap. For
                                ' example, Vendite 3 and VenditeG 3 resets Modalita to 0, so the
                                ' Modalita=2 lookup below is tried instead.
                                If VenditeG >= Vendite Then
                                    Modalita = 0
                                    CodPromo = Nothing
                                    ScontoP = 0
                                    ImportoScP = 0
                                End If
                            End If

                            ' A surviving Modalita=1 promotion takes precedence; only when there
                            ' is none is a Modalita=2 discount looked for.
                            If Modalita = 1 Then
                                ' A fixed amount wins over a percentage. For example, price 50
                                ' with Sconto 10 and Importo_Sconto 0 gives 50 - 50/100*10 = 45;
                                ' with Importo_Sconto 8 it gives 42. Either result is passed
                                ' through Conversione_Euro_Dett.
                                If ImportoScP = 0 Then
                                    Prezzo = Conversione_Euro_Dett(Prezzo - (Prezzo / 100 * ScontoP))
                                Else
                                    Prezzo = Conversione_Euro_Dett(Prezzo - ImportoScP)
                                End If
                            Else
                                ' Modalita=2 discounts for subscriptions are matched on Tipologia
                                ' 1 or 2; only the first row is applied. If there is none, Prezzo
                                ' stays at the list price read above.
                                xSQL = "SELECT Sconto, Importo_Sconto, Notes " &
                                        " FROM wTmp_PromoWeb_SQL " &
                                        " WHERE Tipologia In (1,2) AND Modalita=2 AND Codice_Cliente=" & CChrQ(Cliente) & " AND Codice=" & CChrQ(Codice)
                                rdT3 = GetReaderFromSQL(xSQL)
                                If rdT3.HasRows = True Then
                                    While rdT3.Read()

                                        Modalita = 2
                                        ScontoP = rdT3("Sconto")
                                        ImportoScP = rdT3("Importo_Sconto")
                                        NoteP = rdT3("Notes")

                                        If ImportoScP = 0 Then
                                            Prezzo = Conversione_Euro_Dett(Prezzo - (Prezzo / 100 * ScontoP))
                                        Else
                                            Prezzo = Conversione_Euro_Dett(Prezzo - ImportoScP)
                                        End If

                                        Exit While
                                    End While
                                End If
                                rdT3.Close()
                            End If

                            ' Only one master row is processed, even though TOP 1 already limits
                            ' it.
                            Exit While
                        End While
                    End If
                    rdT1.Close()

                    ' A positive Vendita_Esclusiva restricts who may buy; the check returns a
                    ' code, and "0" to "3" each block the sale with their own message.
                    If VenditeEsclusive > 0 Then

                        ' Ritorno is a shared member, not a local. A return value other than "0"
                        ' to "3" lets the sale proceed.
                        Ritorno = Controllo_Vendita_Esclusiva(VenditeEsclusive, Cliente, Codice, DataOggi)
                        Select Case Ritorno
                            Case "0"
                                TuttoOK = 0
                                MsgErrore = "Attenzione! Errore nella registrazione della vendita."
                            Case "1"
                                TuttoOK = 0
                                MsgErrore = "Attenzione! L'abbonamento selezionato può essere venduto solo a NUOVI utenti."
                            Case "2"
                                TuttoOK = 0
                                MsgErrore = "Attenzione! L'abbonamento selezionato può essere venduto solo in caso di RINNOVO abbonamento."
                            Case "3"
                                TuttoOK = 0
                                MsgErrore = "Attenzione! L'abbonamento selezionato può essere venduto solo a utenti RIACQUISITI."
                        End Select
                    End If

                    ' Placed after pricing, so a blocked subscription still leaves its description
                    ' and price in the XML, but ESITO becomes 0.
                    If TuttoOK = 0 Then
                        GoTo Gestione_Err
                    End If

                    fAppo = 0
                    ' Subscriptions pass 1 as the second argument; packages pass 2 and
                    ' multi-packages pass 3. fAppo is reset to 0 before each call because it is
                    ' passed into the check.
                    TuttoOKS = Verifica_ScadenzeFisse_Associate(fAppo, Cliente, 1, Codice, ImportoVendita, CodCentro)

                Case "2"

                    ' Articles follow the subscription flow but count sales in Gestione_Bar; they
                    ' have no exclusive-sale or associated-dues check.
                    xSQL = "SELECT TOP 1 Codice_Articolo, Descrizione, Prezzo_Unitario AS Prezzo, Prezzo_Web, Limite_Web, Note_Web, Valido_Da_Web, Valido_A_Web, Totale_Web " &
                            " FROM Anagrafica_Articoli " &
                            " WHERE Codice_Articolo=" & CChrQ(Codice)
                    rdT1 = GetReaderFromSQL(xSQL)
                    If rdT1.HasRows = True Then
                        While rdT1.Read()

                            Codice = rdT1("Codice_Articolo")
                            Desc = rdT1("Descrizione")
                            Note = rdT1("Note_Web")
                            NoteW = rdT1("Limite_Web")
                            Prezzo = rdT1("Prezzo")

                            ' Same cap rule as for subscriptions: the filter conditions are
                            ' matched on Data_Reg and Codice_Articolo.
                            If Vendite > 0 Then
                                Select Case xTpP
                                    Case 0
                                        xSQL = "Web_Pren<>0 AND Data_Reg>=" & Data_SqlQ(Inizio)
                                        If Not Nullo_Vuoto(Scadenza) Then
                                            xSQL = xSQL & " AND Data_Reg<=" & Data_SqlQ(Scadenza)
                                        End If
                                    Case 2
                                        xSQL = "Codice_Promo=" & CChrQ(CodPromo) & " AND Data_Reg BETWEEN " & Data_SqlQ(Inizio) & " AND " & Data_SqlQ(Scadenza)
                                    Case 3
                                        xSQL = "Codice_Promo=" & CChrQ(CodPromo) & " AND Data_Reg BETWEEN " & Data_SqlQ(Inizio) & " AND " & Data_SqlQ(Scadenza) & " AND Web_Pren<>0"
                                End Select

                                If Not Nullo_Vuoto(Gruppo) Then
                                    xSQL = xSQL & " AND Codice_Articolo In " &
                                            " (SELECT Codice FROM wTmp_PromoWeb_SQL " &
                                            " WHERE Modalita=1 AND Codice_Cliente=" & CChrQ(Cliente) & " AND Gruppo=" & CChrQ(Gruppo) & ")"
                                Else
                                    xSQL = xSQL & " AND Codice_Articolo=" & CChrQ(Codice)
                                End If

                                VenditeG = 0
                                xSQL = "SELECT COUNT(Codice_Articolo) AS TotV " &
                                        " FROM Gestione_Bar " &
                                        " WHERE " & xSQL
                                rdT3 = GetReaderFromSQL(xSQL)
                                If rdT3.HasRows = True Then
                                    While rdT3.Read()

                                        VenditeG = rdT3("TotV")

                                        Exit While
                                    End While
                                End If
                                rdT3.Close()

                                ' At or above the cap the article loses the Modalita=1 promotion
                                ' and falls through to the Modalita=2 lookup.
                                If VenditeG >= Vendite Then
                                    Modalita = 0
                                    CodPromo = Nothing
                                    ScontoP = 0
                                    ImportoScP = 0
                                End If
                            End If

                            If Modalita = 1 Then
                                If ImportoScP = 0 Then
                                    Prezzo = Conversione_Euro_Dett(Prezzo - (Prezzo / 100 * ScontoP))
                                Else
                                    Prezzo = Conversione_Euro_Dett(Prezzo - ImportoScP)
                                End If
                            Else
                                ' Modalita=2 discounts for articles are matched on Tipologia 3 or
                                ' 4.
                                xSQL = "SELECT Sconto, Importo_Sconto, Notes " &
                                        " FROM wTmp_PromoWeb_SQL " &
                                        " WHERE Tipologia In (3,4) AND Modalita=2 AND Codice_Cliente=" & CChrQ(Cliente) & " AND Codice=" & CChrQ(Codice)
                                rdT3 = GetReaderFromSQL(xSQL)
                                If rdT3.HasRows = True Then
                                    While rdT3.Read

                                        Modalita = 2
                                        ScontoP = rdT3("Sconto")
                                        ImportoScP = rdT3("Importo_Sconto")
                                        NoteP = rdT3("Notes")

                                        If ImportoScP = 0 Then
                                            Prezzo = Conversione_Euro_Dett(Prezzo - (Prezzo / 100 * ScontoP))
                                        Else
                                            Prezzo = Conversione_Euro_Dett(Prezzo - ImportoScP)
                                        End If

                                        Exit While
                                    End While
                                Else
                                    ' With no Modalita=2 discount, the list price is read again
                                    ' from the still-open outer reader.
                                    Prezzo = rdT1("Prezzo")
                                End If
                                rdT3.Close()
                            End If

                            Exit While
                        End While
                    End If
                    rdT1.Close()

                Case "3"

                    ' Packages are counted on Data_Acquisto in Gestione_Aggiunte rather than on
                    ' Data_Reg.
                    xSQL = "SELECT TOP 1 Codice_Pacchetto, Descrizione, Costo_Pacchetto AS Prezzo, Prezzo_Web, Note_Web, Limite_Web, " &
                                "Valido_Da_Web, Valido_A_Web, Totale_Web, Codice_Centro " &
                            " FROM Anagrafica_Pacchetti " &
                            " WHERE Codice_Pacchetto=" & CChrQ(Codice)
                    rdT1 = GetReaderFromSQL(xSQL)
                    If rdT1.HasRows = True Then
                        While rdT1.Read()

                            Codice = rdT1("Codice_Pacchetto")
                            Desc = rdT1("Descrizione")
                            Note = rdT1("Note_Web")
                            NoteW = rdT1("Limite_Web")
                            Prezzo = rdT1("Prezzo")

                            ' Kept for the associated dues check after this reader is closed.
                            CodCentro = rdT1("Codice_Centro")

                            ' VenditeG is reset here because it is accumulated from two counts
                            ' below rather than assigned once.
                            If Vendite > 0 Then
                                VenditeG = 0

                                ' First count: rows of Gestione_Aggiunte linked through
                                ' Codice_Pacchetto, with each ID_Pacchetto counted once.
                                Select Case xTpP
                                    Case 0
                                        xSQL = "Web_Pren<>0 AND Data_Acquisto>=" & Data_SqlQ(Inizio)
                                        If Not Nullo_Vuoto(Scadenza) Then
                                            xSQL = xSQL & " AND Data_Acquisto<=" & Data_SqlQ(Scadenza)
                                        End If
                                    Case 2
                                        xSQL = "Codice_Promo=" & CChrQ(CodPromo) & " AND Data_Acquisto BETWEEN " & Data_SqlQ(Inizio) & " AND " & Data_SqlQ(Scadenza)
                                    Case 3
                                        xSQL = "Codice_Promo=" & CChrQ(CodPromo) & " AND Data_Acquisto BETWEEN " & Data_SqlQ(Inizio) & " AND " & Data_SqlQ(Scadenza) & " AND Web_Pren<>0"
                                End Select

                                If Not Nullo_Vuoto(Gruppo) Then
                                    xSQL = xSQL & " AND Codice_Pacchetto In " &
                                            " (SELECT Codice FROM wTmp_PromoWeb_SQL " &
                                            " WHERE Modalita=1 AND Codice_Cliente=" & CChrQ(Cliente) & " AND Gruppo=" & CChrQ(Gruppo) & ")"
                                Else
                                    xSQL = xSQL & " AND Codice_Pacchetto=" & CChrQ(Codice)
                                End If

                                xSQL = "SELECT COUNT(DISTINCT ID_Pacchetto) AS TotV " &
                                        " FROM Gestione_Aggiunte " &
                                        " WHERE " & xSQL
                                rdT3 = GetReaderFromSQL(xSQL)
                                If rdT3.HasRows = True Then
                                    While rdT3.Read()

                                        VenditeG = VenditeG + rdT3("TotV")

                                        Exit While
                                    End While
                                End If
                                rdT3.Close()

                                ' The same date and promo conditions are rebuilt, because the
                                ' previous string was consumed by the first query.
                                Select Case xTpP
                                    Case 0
                                        xSQL = "Web_Pren<>0 AND Data_Acquisto>=" & Data_SqlQ(Inizio)
                                        If Not Nullo_Vuoto(Scadenza) Then
                                            xSQL = xSQL & " AND Data_Acquisto<=" & Data_SqlQ(Scadenza)
                                        End If
                                    Case 2
                                        xSQL = "Codice_Promo=" & CChrQ(CodPromo) & " AND Data_Acquisto BETWEEN " & Data_SqlQ(Inizio) & " AND " & Data_SqlQ(Scadenza)
                                    Case 3
                                        xSQL = "Codice_Promo=" & CChrQ(CodPromo) & " AND Data_Acquisto BETWEEN " & Data_SqlQ(Inizio) & " AND " & Data_SqlQ(Scadenza) & " AND Web_Pren<>0"
                                End Select

                                If Not Nullo_Vuoto(Gruppo) Then
                                    ' Second count: the same conditions, matched through
                                    ' Codice_PacchettoM. It is added to the first, so a package
                                    ' reached both ways counts once in each query.
                                    xSQL = xSQL & " AND Codice_PacchettoM In " &
                                            " (SELECT Codice FROM wTmp_PromoWeb_SQL " &
                                            " WHERE Modalita=1 AND Codice_Cliente=" & CChrQ(Cliente) & " AND Gruppo=" & CChrQ(Gruppo) & ")"
                                Else
                                    xSQL = xSQL & " AND Codice_PacchettoM=" & CChrQ(Codice)
                                End If

                                xSQL = "SELECT COUNT(DISTINCT ID_Pacchetto) AS TotV " &
                                        " FROM Gestione_Aggiunte " &
                                        " WHERE " & xSQL
                                rdT3 = GetReaderFromSQL(xSQL)
                                If rdT3.HasRows = True Then
                                    While rdT3.Read()

                                        VenditeG = VenditeG + rdT3("TotV")

                                        Exit While
                                    End While
                                End If
                                rdT3.Close()

                                ' The sum of both counts is compared with the cap. For example, 2
                                ' + 1 = 3 against Vendite 3 withdraws the promotion.
                                If VenditeG >= Vendite Then
                                    Modalita = 0
                                    CodPromo = Nothing
                                    ScontoP = 0
                                    ImportoScP = 0
                                End If
                            End If

                            If Modalita = 1 Then
                                If ImportoScP = 0 Then
                                    Prezzo = Conversione_Euro_Dett(Prezzo - (Prezzo / 100 * ScontoP))
                                Else
                                    Prezzo = Conversione_Euro_Dett(Prezzo - ImportoScP)
                                End If
                            Else
                                ' Modalita=2 discounts for packages are matched on Tipologia 5, 6
                                ' or 14; multi-packages use the same set.
                                xSQL = "SELECT Sconto, Importo_Sconto, Notes " &
                                        " FROM wTmp_PromoWeb_SQL " &
                                        " WHERE Tipologia In (5,6,14) AND Modalita=2 AND Codice_Cliente=" & CChrQ(Cliente) & " AND Codice=" & CChrQ(Codice)
                                rdT3 = GetReaderFromSQL(xSQL)
                                If rdT3.HasRows = True Then
                                    While rdT3.Read()

                                        Modalita = 2
                                        ScontoP = rdT3("Sconto")
                                        ImportoScP = rdT3("Importo_Sconto")
                                        NoteP = rdT3("Notes")

                                        If ImportoScP = 0 Then
                                            Prezzo = Conversione_Euro_Dett(Prezzo - (Prezzo / 100 * ScontoP))
                                        Else
                                            Prezzo = Conversione_Euro_Dett(Prezzo - ImportoScP)
                                        End If

                                        Exit While
                                    End While
                                Else
                                    ' Restores the list price from the outer reader when no
                                    ' discount row exists.
                                    Prezzo = rdT1("Prezzo")
                                End If
                                rdT3.Close()
                            End If

                            Exit While
                        End While
                    End If
                    rdT1.Close()

                    fAppo = 0
                    TuttoOKS = Verifica_ScadenzeFisse_Associate(fAppo, Cliente, 2, Codice, ImportoVendita, CodCentro)

                Case "4"

                    ' Multi-packages repeat the package flow on Anagrafica_Pacchetti_Multipli,
                    ' including the two summed counts in Gestione_Aggiunte.
                    xSQL = "SELECT TOP 1 Codice_PacchettoM, Descrizione, Costo_PacchettoM AS Prezzo, Prezzo_Web, Note_Web, Limite_Web, " &
                                "Valido_Da_Web, Valido_A_Web, Totale_Web, Codice_Centro " &
                            " FROM Anagrafica_Pacchetti_Multipli " &
                            " WHERE Codice_PacchettoM=" & CChrQ(Codice)
                    rdT1 = GetReaderFromSQL(xSQL)
                    If rdT1.HasRows = True Then
                        While rdT1.Read()

                            Codice = rdT1("Codice_PacchettoM")
                            Desc = rdT1("Descrizione")
                            Note = rdT1("Note_Web")
                            NoteW = rdT1("Limite_Web")
                            Prezzo = rdT1("Prezzo")
                            CodCentro = rdT1("Codice_Centro")

                            ' VenditeG accumulates the counts through Codice_Pacchetto and through
                            ' Codice_PacchettoM, as for single packages.
                            If Vendite > 0 Then
                                VenditeG = 0

                                Select Case xTpP
                                    Case 0
                                        xSQL = "Web_Pren<>0 AND Data_Acquisto>=" & Data_SqlQ(Inizio)
                                        If Not Nullo_Vuoto(Scadenza) Then
                                            xSQL = xSQL & " AND Data_Acquisto<=" & Data_SqlQ(Scadenza)
                                        End If
                                    Case 2
                                        xSQL = "Codice_Promo=" & CChrQ(CodPromo) & " AND Data_Acquisto BETWEEN " & Data_SqlQ(Inizio) & " AND " & Data_SqlQ(Scadenza)
                                    Case 3
                                        xSQL = "Codice_Promo=" & CChrQ(CodPromo) & " AND Data_Acquisto BETWEEN " & Data_SqlQ(Inizio) & " AND " & Data_SqlQ(Scadenza) & " AND Web_Pren<>0"
                                End Select
                                If Not Nullo_Vuoto(Gruppo) Then
                                    xSQL = xSQL & " AND Codice_Pacchetto In " &
                                            " (SELECT Codice FROM wTmp_PromoWeb_SQL " &
                                            " WHERE Modalita=1 AND Codice_Cliente=" & CChrQ(Cliente) & " AND Gruppo=" & CChrQ(Gruppo) & ")"
                                Else
                                    xSQL = xSQL & " AND Codice_Pacchetto=" & CChrQ(Codice)
                                End If

                                xSQL = "SELECT COUNT(DISTINCT ID_Pacchetto) AS TotV " &
                                        " FROM Gestione_Aggiunte " &
                                        " WHERE " & xSQL
                                rdT3 = GetReaderFromSQL(xSQL)
                                If rdT3.HasRows = True Then
                                    While rdT3.Read()

                                        VenditeG = VenditeG + rdT3("TotV")

                                        Exit While
                                    End While
                                End If
                                rdT3.Close()

                                Select Case xTpP
                                    Case 0
                                        xSQL = "Web_Pren<>0 AND Data_Acquisto>=" & Data_SqlQ(Inizio)
                                        If Not Nullo_Vuoto(Scadenza) Then
                                            xSQL = xSQL & " AND Data_Acquisto<=" & Data_SqlQ(Scadenza)
                                        End If
                                    Case 2
                                        xSQL = "Codice_Promo=" & CChrQ(CodPromo) & " AND Data_Acquisto BETWEEN " & Data_SqlQ(Inizio) & " AND " & Data_SqlQ(Scadenza)
                                    Case 3
                                        xSQL = "Codice_Promo=" & CChrQ(CodPromo) & " AND Data_Acquisto BETWEEN " & Data_SqlQ(Inizio) & " AND " & Data_SqlQ(Scadenza) & " AND Web_Pren<>0"
                                End Select
                                If Not Nullo_Vuoto(Gruppo) Then
                                    xSQL = xSQL & " AND Codice_PacchettoM In " &
                                            " (SELECT Codice FROM wTmp_PromoWeb_SQL " &
                                            " WHERE Modalita=1 AND Codice_Cliente=" & CChrQ(Cliente) & " AND Gruppo=" & CChrQ(Gruppo) & ")"
                                Else
                                    xSQL = xSQL & " AND Codice_PacchettoM=" & CChrQ(Codice)
                                End If

                                ' Second half of the sum, matched on Codice_PacchettoM.
                                xSQL = "SELECT COUNT(DISTINCT ID_Pacchetto) AS TotV " &
                                        " FROM Gestione_Aggiunte " &
                                        " WHERE " & xSQL
                                rdT3 = GetReaderFromSQL(xSQL)
                                If rdT3.HasRows = True Then
                                    While rdT3.Read()

                                        VenditeG = VenditeG + rdT3("TotV")

                                        Exit While
                                    End While
                                End If
                                rdT3.Close()

                                If VenditeG >= Vendite Then
                                    Modalita = 0
                                    CodPromo = Nothing
                                    ScontoP = 0
                                    ImportoScP = 0
                                End If
                            End If

                            If Modalita = 1 Then
                                If ImportoScP = 0 Then
                                    Prezzo = Conversione_Euro_Dett(Prezzo - (Prezzo / 100 * ScontoP))
                                Else
                                    Prezzo = Conversione_Euro_Dett(Prezzo - ImportoScP)
                                End If
                            Else
                                ' Matched on Tipologia 5, 6 or 14, the same set as single
                                ' packages.
                                xSQL = "SELECT Sconto, Importo_Sconto, Notes " &
                                        " FROM wTmp_PromoWeb_SQL " &
                                        " WHERE Tipologia In (5,6,14) AND Modalita=2 AND Codice_Cliente=" & CChrQ(Cliente) & " AND Codice=" & CChrQ(Codice)
                                rdT3 = GetReaderFromSQL(xSQL)
                                If rdT3.HasRows = True Then
                                    While rdT3.Read()

                                        Modalita = 2
                                        ScontoP = rdT3("Sconto")
                                        ImportoScP = rdT3("Importo_Sconto")
                                        NoteP = rdT3("Notes")

                                        If ImportoScP = 0 Then
                                            Prezzo = Conversione_Euro_Dett(Prezzo - (Prezzo / 100 * ScontoP))
                                        Else
                                            Prezzo = Conversione_Euro_Dett(Prezzo - ImportoScP)
                                        End If

                                        Exit While
                                    End While
                                Else
                                    Prezzo = rdT1("Prezzo")
                                End If
                                rdT3.Close()
                            End If

                            Exit While
                        End While
                    End If
                    rdT1.Close()

                    ' Multi-packages pass 3 as the type argument of the associated dues check.
                    fAppo = 0
                    TuttoOKS = Verifica_ScadenzeFisse_Associate(fAppo, Cliente, 3, Codice, ImportoVendita, CodCentro)

                ' No lookup for these types: the reply keeps the passed Codice, an empty
                ' description and IMPORTO 0.00, with ESITO still 1 unless an earlier check failed.
                Case "5", "6", "7"

                Case "8"

                    ' Fixed dues are looked up by numeric ID, so Codice is formatted with Num_SqlQ
                    ' instead of CChrQ; the Modalita=1 promotion and its cap are not used here.
                    xSQL = "SELECT TOP 1 ID_Scadenza, Scadenza, Importo " &
                            " FROM ScadenzeFisse_Dettaglio " &
                            " WHERE ID_Scadenza=" & Num_SqlQ(Codice)
                    rdT1 = GetReaderFromSQL(xSQL)
                    If rdT1.HasRows = True Then
                        While rdT1.Read()

                            Codice = rdT1("ID_Scadenza")
                            Desc = rdT1("Scadenza")
                            Prezzo = rdT1("Importo")

                            ' Modalita=2 discounts for fixed dues are matched on Tipologia 10, 11,
                            ' 12, 15, 16 or 17, and on ID_Scadenza rather than Codice.
                            xSQL = "SELECT Sconto, Importo_Sconto, Notes " &
                                    " FROM wTmp_PromoWeb_SQL " &
                                    " WHERE Tipologia In (10,11,12,15,16,17) AND Modalita=2 AND Codice_Cliente=" & CChrQ(Cliente) & " AND ID_Scadenza=" & Num_SqlQ(Codice)
                            rdT3 = GetReaderFromSQL(xSQL)
                            If rdT3.HasRows = True Then
                                While rdT3.Read()

                                    Modalita = 2
                                    ScontoP = rdT3("Sconto")
                                    ImportoScP = rdT3("Importo_Sconto")
                                    NoteP = rdT3("Notes")

                                    If ImportoScP = 0 Then
                                        Prezzo = Conversione_Euro_Dett(Prezzo - (Prezzo / 100 * ScontoP))
                                    Else
                                        Prezzo = Conversione_Euro_Dett(Prezzo - ImportoScP)
                                    End If

                                    Exit While
                                End While
                            Else
                                ' Without a discount the price is the due's Importo from the outer
                                ' reader.
                                Prezzo = rdT1("Importo")
                            End If
                            rdT3.Close()

                            Exit While
                        End While
                    End If
                    rdT1.Close()

                Case "9"

                    ' Only the description comes from the card table; the amount to charge is
                    ' supplied by the caller.
                    xSQL = "SELECT TOP 1 ID_TipoMC, Descrizi " &
                            " FROM Tabella_MoneyCard " &
                            " WHERE ID_TipoMC=" & Num_SqlQ(Codice)
                    rdT1 = GetReaderFromSQL(xSQL)
                    If rdT1.HasRows = True Then
                        While rdT1.Read()

                            Codice = rdT1("ID_TipoMC")
                            Desc = rdT1("Descrizi")
                            ' Importo is a String converted to Double on assignment, so a
                            ' non-numeric value throws and ends in the Catch block with ESITO 0.
                            Prezzo = Importo

                            ' Money-card discounts are matched on Tipologia 13 and the card type
                            ' ID.
                            xSQL = "SELECT Sconto, Importo_Sconto, Notes " &
                                    " FROM wTmp_PromoWeb_SQL " &
                                    " WHERE Tipologia=13 AND Modalita=2 AND Codice_Cliente=" & CChrQ(Cliente) & " AND ID_TipoMC=" & Num_SqlQ(Codice)
                            rdT3 = GetReaderFromSQL(xSQL)
                            If rdT3.HasRows = True Then
                                While rdT3.Read()

                                    Modalita = 2
                                    ScontoP = rdT3("Sconto")
                                    ImportoScP = rdT3("Importo_Sconto")
                                    NoteP = rdT3("Notes")

                                    If ImportoScP = 0 Then
                                        Prezzo = Conversione_Euro_Dett(Prezzo - (Prezzo / 100 * ScontoP))
                                    Else
                                        Prezzo = Conversione_Euro_Dett(Prezzo - ImportoScP)
                                    End If

                                    Exit While
                                End While
                            Else
                                ' With no discount the caller's amount is used unchanged.
                                Prezzo = Importo
                            End If
                            rdT3.Close()

                            Exit While
                        End While
                    End If
                    rdT1.Close()

            End Select


' Target of the early exits; control passes to Finally from here without running Catch.
Gestione_Err:

        Catch ex As Exception

            ' Any exception marks the call as failed and replaces any earlier message with the
            ' exception text.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString

            ' Err.Number is the VB error number set for the caught exception; the log names this
            ' procedure through cProc.
            WriteLog("Funzione: " & cProc & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)


        Finally

            ' CODICE is wrapped in single quotes inside the element. IMPORTO uses the current
            ' culture's separators, e.g. 1234.5 gives "1,234.50" under an English culture and
            ' "1.234,50" under an Italian one. Description and notes go in CDATA, with
            ' StringaZeroSeNullo applied to possibly null values.
            strXML = "<VENDITA>" &
                        "<TIPO>" & Tipo & "</TIPO>" &
                        "<CODICE>'" & Codice & "'</CODICE>" &
                        "<DESC><![CDATA[" & StringaZeroSeNullo(Desc) & "]]></DESC>" &
                        "<IMPORTO>" & Format(Prezzo, "#,##0.00") & "</IMPORTO>" &
                        "<NOTE><![CDATA[" & StringaZeroSeNullo(Note) & "]]></NOTE>"

            ' ESITO is 1 on success and 0 on any block or exception; ERRMSG carries the matching
            ' message in CDATA.
            strXML = strXML &
                      "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>" &
                      "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>" &
                     "</VENDITA>"

            ' Only the references are cleared here; each reader was already closed on its normal
            ' path.
            rdT1 = Nothing
            rdT3 = Nothing
            ' Closes the shared connection after every call, which is why the start of the method
            ' reopens it when needed.
            If cnGlob.State = ConnectionState.Open Then
                cnGlob.Close()
            End If

        End Try

        ' The return sits after Finally, so the XML built there is returned on every path,
        ' including after an exception.
        Return strXML

    End Function

End Class
