' Builds, for one customer, the list of currently offered promotional and web-priced items in the
' work table wTmp_PromoWeb_SQL, with every row tagged Modalita=1 and the customer's code. It first
' clears that customer's Modalita=1 rows and reads the customer's Stato, which picks the
' Promozioni_Abbonamenti column that must be non-zero for a promotion to apply. Each promotion of
' Tipo_Promo 2 or 3 whose dates include today is then handled by its Tipologia. Some cases write
' one row for a single item. Others first have an Esplosione_Gruppi_* routine fill
' wTmp_DistinteWeb_SQL with the group's members, then write one row per member. A positive Totale
' on the promotion is a sales cap, checked against sales already recorded in the promotion's date
' window. Finally, web-priced subscriptions, packages, multi-packages and articles valid today are
' appended unless their code is already listed, so promotion rows take precedence.
Imports System.Security.Cryptography
Imports MimeKit
Imports MailKit.Net.Smtp
Imports MailKit.Security
Imports System.Data.SqlClient
Imports System.ServiceModel.Channels
Imports System.ServiceModel

Imports System.Web.HttpUtility
Imports System.Web.Script.Serialization

Partial Public Class clsWebClass
    ''' <summary>
    ''' Cliente is only read here and is quoted with CChrQ into every statement. The Short result is
    ''' 1 when all steps ran and 0 when any step threw. The shared connection cnGlob and the
    ''' class-level Ritorno, TuttoOK and MsgErrore are the state this method touches outside its own
    ''' locals.
    ''' </summary>
    Private Function Verifica_Promo(ByRef Cliente As Object) As Short
        Dim rsPromo As SqlDataReader
        Dim rsTmp As SqlDataReader
        Dim sSQL As String
        ' sFiltro stays Nothing when the customer's Stato is outside 0 to 5, because no Case
        ' matches. Concatenating Nothing yields an empty string, so in that case the promotion
        ' query carries no Stato filter at all.
        Dim sFiltro As Object
        Dim ListinoCliente As Object
        ' Totale and Prezzo are late-bound Objects. Totale holds the sales count read back from
        ' the database and is compared with the promotion's own Totale cap. Prezzo holds a
        ' catalogue price fetched for single-item promotions.
        Dim Totale As Object
        Dim Prezzo As Object
        Dim DataValida As Date
        Dim NomeFunzione As String = "Verifica_Promo"

        Try
            ' The shared connection is reused when already open. The connection string is assigned
            ' only while it is closed, since it cannot be changed on an open connection.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' Today carries no time part. The same date drives both the promotion window test and
            ' the web validity test, so every row written in one call is judged against the same
            ' day.
            DataValida = Today

            ' The customer's Stato value selects the tier filter below. For example, a Stato of 2
            ' admits only promotions whose Stato2 column is non-zero.
            ListinoCliente = DLookUpQ("Stato", "Anagrafica_Clienti", "Codice_Cliente=" & CChrQ(Cliente))

            ' Only this customer's Modalita=1 rows are removed, so the list is rebuilt from
            ' scratch on each call and rows with other Modalita values survive. The final web
            ' inserts exclude codes already present among Modalita=1 rows, so stale rows left here
            ' would wrongly hide web items.
            sSQL = "DELETE FROM wTmp_PromoWeb_SQL " & _
                                        " WHERE Modalita=1 AND Codice_Cliente=" & CChrQ(Cliente)
            RunCommandFromSQL(sSQL, Nothing, 30)

            Select Case ListinoCliente
                Case 0
                    sFiltro = " AND Promozioni_Abbonamenti.Stato0<>0"
                Case 1
                    sFiltro = " AND Promozioni_Abbonamenti.Stato1<>0"
                Case 2
                    sFiltro = " AND Promozioni_Abbonamenti.Stato2<>0"
                Case 3
                    sFiltro = " AND Promozioni_Abbonamenti.Stato3<>0"
                Case 4
                    sFiltro = " AND Promozioni_Abbonamenti.Stato4<>0"
                Case 5
                    sFiltro = " AND Promozioni_Abbonamenti.Stato5<>0"
            End Select


            ' Both ends of the promotion window are inclusive: a promotion running from the 1st to
            ' the 31st is picked up on the 1st and on the 31st. The tier filter in sFiltro is
            ' appended last, so it must begin with " AND".
            sSQL = "SELECT Anagrafica_Promozioni.Codice_Promo, Anagrafica_Promozioni.Tipo_Promo, Anagrafica_Promozioni.Descrizione, Anagrafica_Promozioni.Data_Inizio, Anagrafica_Promozioni.Data_Fine, Promozioni_Abbonamenti.Tipologia, Promozioni_Abbonamenti.Codice_Abbonamento, Promozioni_Abbonamenti.Sconto, Promozioni_Abbonamenti.Importo_Sconto, Promozioni_Abbonamenti.Totale, Promozioni_Abbonamenti.Notes " & _
                     " FROM Anagrafica_Promozioni INNER JOIN Promozioni_Abbonamenti ON Anagrafica_Promozioni.Codice_Promo=Promozioni_Abbonamenti.Codice_Promo " & _
                     " WHERE Anagrafica_Promozioni.Tipo_Promo In (2,3)" & _
                     " AND Anagrafica_Promozioni.Data_Inizio<=" & Data_SqlQ(DataValida) & _
                     " AND Anagrafica_Promozioni.Data_Fine>=" & Data_SqlQ(DataValida) & _
                     sFiltro
            ' rsPromo stays open for the whole loop while other commands and readers run for each
            ' promotion row.
            rsPromo = GetReaderFromSQL(sSQL, Nothing, 30)
            If rsPromo.HasRows Then
                Do While rsPromo.Read
                    ' Tipologia selects how the promotion is expanded. Cases 1, 3 and 14 explode a
                    ' group and write one row per member. Cases 2, 4, 5 and 6 write a single row.
                    ' Any other value is skipped without writing anything.
                    Select Case rsPromo!Tipologia
                        Case 1
                            ' The explosion table is shared across promotions for this customer.
                            ' It is cleared first so that the counts and inserts below see only
                            ' the current group's members, not leftovers from an earlier promotion
                            ' in this loop.
                            sSQL = "DELETE FROM wTmp_DistinteWeb_SQL " & _
                               " WHERE Codice_Cliente=" & CChrQ(Cliente)
                            RunCommandFromSQL(sSQL, Nothing, 30)

                            ' The queries below read this customer's Cd_Figlio rows from
                            ' wTmp_DistinteWeb_SQL, so this call must leave the group's members
                            ' there. Its result in Ritorno is not checked before continuing.
                            Ritorno = Esplosione_Gruppi_Abbonamenti(rsPromo!Codice_Abbonamento, rsPromo!Codice_Abbonamento, Cliente)

                            ' A positive Totale makes the promotion capped, so its rows are
                            ' written only while recorded sales are below the cap. Zero or a
                            ' negative value writes the rows unconditionally in the Else branch.
                            If rsPromo("Totale") > 0 Then
                                ' Counts registrations made under this promotion within its
                                ' inclusive date window, restricted to subscriptions that belong
                                ' to the exploded group.
                                sSQL = "SELECT COUNT(Codice_Iscrizione) AS TotV " & _
                                    " FROM Gestione_Iscrizioni " & _
                                    " WHERE Codice_Promo=" & CChrQ(rsPromo!Codice_Promo) & _
                                    " AND Data_Reg BETWEEN " & Data_SqlQ(rsPromo!Data_Inizio) & _
                                    " AND " & Data_SqlQ(rsPromo!Data_Fine) & _
                                    " AND Codice_Abbonamento In " & _
                                    " (SELECT Cd_Figlio FROM wTmp_DistinteWeb_SQL WHERE Codice_Cliente=" & CChrQ(Cliente) & ")"
                                ' COUNT returns exactly one row, so the loop reads that row and
                                ' exits. The Else branch is only a fallback that keeps Totale
                                ' defined.
                                rsTmp = GetReaderFromSQL(sSQL, Nothing, 30)
                                If rsTmp.HasRows Then
                                    Do While rsTmp.Read
                                        Totale = rsTmp("TotV")
                                        Exit Do
                                    Loop
                                Else
                                    Totale = 0
                                End If
                                ' The reader is closed before the next command is sent on the same
                                ' connection.
                                rsTmp.Close()

                                ' The comparison is strict. With a cap of 10, a count of 9 still
                                ' writes the rows, while a count of 10 writes nothing for this
                                ' promotion.
                                If Totale < rsPromo("Totale") Then
                                    ' INSERT...SELECT writes one row per group member. Importo is
                                    ' taken from that member's Costo_Abbonamento and Vendite from
                                    ' the promotion's cap. Gruppo records the group code. Members
                                    ' with no matching Anagrafica_Abbonamenti record are dropped
                                    ' by the inner join.
                                    sSQL = "INSERT INTO wTmp_PromoWeb_SQL" & _
                                               " (Tipologia, Codice, Inizio, Scadenza, Importo, Sconto, Importo_Sconto, Vendite, Notes, Tipo_Promo, Codice_Promo, Codice_Cliente, Gruppo, Modalita) " & _
                                               " SELECT 1, wTmp_DistinteWeb_SQL.Cd_Figlio, " & _
                                               Data_SqlQ(rsPromo!Data_Inizio) & ", " & Data_SqlQ(rsPromo!Data_Fine) & ", Anagrafica_Abbonamenti.Costo_Abbonamento, " & _
                                               Num_SqlQ(rsPromo!Sconto) & ", " & Num_SqlQ(rsPromo!Importo_Sconto) & ", " & rsPromo!Totale & ", " & CChrQ(rsPromo!Notes) & ", " & rsPromo!Tipo_Promo & ", " & CChrQ(rsPromo!Codice_Promo) & ", " & _
                                               CChrQ(Cliente) & ", " & CChrQ(rsPromo!Codice_Abbonamento) & ", 1 " & _
                                               " FROM wTmp_DistinteWeb_SQL INNER JOIN Anagrafica_Abbonamenti ON wTmp_DistinteWeb_SQL.Cd_Figlio=Anagrafica_Abbonamenti.Codice_Abbonamento " & _
                                               " WHERE wTmp_DistinteWeb_SQL.Codice_Cliente=" & CChrQ(Cliente)
                                    RunCommandFromSQL(sSQL, Nothing, 30)
                                End If
                            Else
                                ' Uncapped path. It writes the same per-member rows as the capped
                                ' insert, without a sales check.
                                sSQL = "INSERT INTO wTmp_PromoWeb_SQL" & _
                                       " (Tipologia, Codice, Inizio, Scadenza, Importo, Sconto, Importo_Sconto, Vendite, Notes, Tipo_Promo, Codice_Promo, Codice_Cliente, Gruppo, Modalita) " & _
                                       " SELECT 1, wTmp_DistinteWeb_SQL.Cd_Figlio, " & _
                                       Data_SqlQ(rsPromo!Data_Inizio) & ", " & Data_SqlQ(rsPromo!Data_Fine) & ", Anagrafica_Abbonamenti.Costo_Abbonamento, " & _
                                       Num_SqlQ(rsPromo!Sconto) & ", " & Num_SqlQ(rsPromo!Importo_Sconto) & "," & rsPromo!Totale & ", " & CChrQ(rsPromo!Notes) & ", " & rsPromo!Tipo_Promo & ", " & CChrQ(rsPromo!Codice_Promo) & ", " & _
                                       CChrQ(Cliente) & ", " & CChrQ(rsPromo!Codice_Abbonamento) & ", 1 " & _
                                       " FROM wTmp_DistinteWeb_SQL INNER JOIN Anagrafica_Abbonamenti ON wTmp_DistinteWeb_SQL.Cd_Figlio=Anagrafica_Abbonamenti.Codice_Abbonamento " & _
                                       " WHERE wTmp_DistinteWeb_SQL.Codice_Cliente=" & CChrQ(Cliente)
                                RunCommandFromSQL(sSQL, Nothing, 30)
                            End If

                        Case 2
                            ' A single-subscription promotion takes its price from the
                            ' subscription's catalogue record. Codice_Abbonamento on the promotion
                            ' row is the item code itself here, not a group.
                            Prezzo = DLookUpQ("Costo_Abbonamento", "Anagrafica_Abbonamenti", "Codice_Abbonamento=" & CChrQ(rsPromo!Codice_Abbonamento))

                            If rsPromo("Totale") > 0 Then
                                ' The count is limited to this one subscription code rather than a
                                ' group membership list.
                                sSQL = "SELECT COUNT(Codice_Iscrizione) AS TotV " & _
                                    " FROM Gestione_Iscrizioni " & _
                                    " WHERE Codice_Promo=" & CChrQ(rsPromo!Codice_Promo) & _
                                    " AND Data_Reg BETWEEN " & Data_SqlQ(rsPromo!Data_Inizio) & _
                                    " AND " & Data_SqlQ(rsPromo!Data_Fine) & _
                                    " AND Codice_Abbonamento=" & CChrQ(rsPromo!Codice_Abbonamento)
                                rsTmp = GetReaderFromSQL(sSQL, Nothing, 30)
                                If rsTmp.HasRows Then
                                    Do While rsTmp.Read
                                        Totale = rsTmp("TotV")
                                        Exit Do
                                    Loop
                                Else
                                    Totale = 0
                                End If
                                rsTmp.Close()

                                If Totale < rsPromo("Totale") Then
                                    ' A single VALUES row stored with Tipologia 1 and Prezzo as
                                    ' Importo. The Gruppo column is not written for single items.
                                    sSQL = "INSERT INTO wTmp_PromoWeb_SQL" & _
                                               " (Tipologia, Codice, Inizio, Scadenza, Importo, Sconto, Importo_Sconto, Vendite, Notes, Tipo_Promo, Codice_Promo, Codice_Cliente, Modalita) " & _
                                               " VALUES (1, " & _
                                               CChrQ(rsPromo!Codice_Abbonamento) & ", " & Data_SqlQ(rsPromo!Data_Inizio) & ", " & Data_SqlQ(rsPromo!Data_Fine) & ", " & _
                                               Num_SqlQ(Prezzo) & ", " & Num_SqlQ(rsPromo!Sconto) & ", " & Num_SqlQ(rsPromo!Importo_Sconto) & ", " & rsPromo!Totale & ", " & CChrQ(rsPromo!Notes) & ", " & rsPromo!Tipo_Promo & ", " & CChrQ(rsPromo!Codice_Promo) & ", " & _
                                               CChrQ(Cliente) & ", 1)"
                                    RunCommandFromSQL(sSQL, Nothing, 30)
                                End If
                            Else
                                ' Uncapped single subscription, written with the same values as
                                ' the capped insert.
                                sSQL = "INSERT INTO wTmp_PromoWeb_SQL" & _
                                           " (Tipologia, Codice, Inizio, Scadenza, Importo, Sconto, Importo_Sconto, Vendite, Notes, Tipo_Promo, Codice_Promo, Codice_Cliente, Modalita) " & _
                                           " VALUES (1, " & _
                                           CChrQ(rsPromo!Codice_Abbonamento) & ", " & Data_SqlQ(rsPromo!Data_Inizio) & ", " & Data_SqlQ(rsPromo!Data_Fine) & ", " & _
                                           Num_SqlQ(Prezzo) & ", " & Num_SqlQ(rsPromo!Sconto) & ", " & Num_SqlQ(rsPromo!Importo_Sconto) & ", " & rsPromo!Totale & ", " & CChrQ(rsPromo!Notes) & ", " & rsPromo!Tipo_Promo & ", " & CChrQ(rsPromo!Codice_Promo) & ", " & _
                                           CChrQ(Cliente) & ", 1)"
                                RunCommandFromSQL(sSQL, Nothing, 30)
                            End If
                        Case 3
                            ' Same clearing as for subscription groups, so the article explosion
                            ' below starts from an empty member list for this customer.
                            sSQL = "DELETE FROM wTmp_DistinteWeb_SQL " & _
                               " WHERE Codice_Cliente=" & CChrQ(Cliente)
                            RunCommandFromSQL(sSQL, Nothing, 30)

                            ' Articles are exploded by a different routine into the same table and
                            ' columns. The code below reads Cd_Figlio as article codes.
                            Ritorno = Esplosione_Gruppi_Articoli(rsPromo!Codice_Abbonamento, rsPromo!Codice_Abbonamento, Cliente)

                            If rsPromo("Totale") > 0 Then
                                ' Counts purchase rows in Gestione_Bar, one per row regardless of
                                ' any quantity column, within the inclusive window and for
                                ' articles in the exploded group.
                                sSQL = "SELECT COUNT(Codice_Articolo) AS TotV " & _
                                    " FROM Gestione_Bar " & _
                                    " WHERE Codice_Promo=" & CChrQ(rsPromo!Codice_Promo) & _
                                    " AND Data_Acquisto BETWEEN " & Data_SqlQ(rsPromo!Data_Inizio) & _
                                    " AND " & Data_SqlQ(rsPromo!Data_Fine) & _
                                    " AND Codice_Articolo In " & _
                                    " (SELECT Cd_Figlio FROM wTmp_DistinteWeb_SQL WHERE Codice_Cliente=" & CChrQ(Cliente) & ")"
                                rsTmp = GetReaderFromSQL(sSQL, Nothing, 30)
                                If rsTmp.HasRows Then
                                    Do While rsTmp.Read
                                        Totale = rsTmp("TotV")
                                        Exit Do
                                    Loop
                                Else
                                    Totale = 0
                                End If
                                rsTmp.Close()

                                If Totale < rsPromo("Totale") Then
                                    ' Article group members are stored with Tipologia 3. Importo
                                    ' is each article's Prezzo_Unitario, and members missing from
                                    ' Anagrafica_Articoli are dropped by the join.
                                    sSQL = "INSERT INTO wTmp_PromoWeb_SQL" & _
                                               " (Tipologia, Codice, Inizio, Scadenza, Importo, Sconto, Importo_Sconto, Vendite, Notes, Tipo_Promo, Codice_Promo, Codice_Cliente, Gruppo, Modalita) " & _
                                               " SELECT 3, wTmp_DistinteWeb_SQL.Cd_Figlio, " & _
                                               Data_SqlQ(rsPromo!Data_Inizio) & ", " & Data_SqlQ(rsPromo!Data_Fine) & ", Anagrafica_Articoli.Prezzo_Unitario, " & _
                                               Num_SqlQ(rsPromo!Sconto) & ", " & Num_SqlQ(rsPromo!Importo_Sconto) & ", " & rsPromo!Totale & ", " & CChrQ(rsPromo!Notes) & ", " & rsPromo!Tipo_Promo & ", " & CChrQ(rsPromo!Codice_Promo) & ", " & _
                                               CChrQ(Cliente) & ", " & CChrQ(rsPromo!Codice_Abbonamento) & ", 1 " & _
                                               " FROM wTmp_DistinteWeb_SQL INNER JOIN Anagrafica_Articoli ON wTmp_DistinteWeb_SQL.Cd_Figlio=Anagrafica_Articoli.Codice_Articolo " & _
                                               " WHERE wTmp_DistinteWeb_SQL.Codice_Cliente=" & CChrQ(Cliente)
                                    RunCommandFromSQL(sSQL, Nothing, 30)
                                End If
                            Else
                                ' Uncapped article group; the same per-member insert without the
                                ' sales check.
                                sSQL = "INSERT INTO wTmp_PromoWeb_SQL" & _
                                           " (Tipologia, Codice, Inizio, Scadenza, Importo, Sconto, Importo_Sconto, Vendite, Notes, Tipo_Promo, Codice_Promo, Codice_Cliente, Gruppo, Modalita) " & _
                                           " SELECT 3, wTmp_DistinteWeb_SQL.Cd_Figlio, " & _
                                           Data_SqlQ(rsPromo!Data_Inizio) & ", " & Data_SqlQ(rsPromo!Data_Fine) & ", Anagrafica_Articoli.Prezzo_Unitario, " & _
                                           Num_SqlQ(rsPromo!Sconto) & ", " & Num_SqlQ(rsPromo!Importo_Sconto) & ", " & rsPromo!Totale & ", " & CChrQ(rsPromo!Notes) & ", " & rsPromo!Tipo_Promo & ", " & CChrQ(rsPromo!Codice_Promo) & ", " & _
                                           CChrQ(Cliente) & ", " & CChrQ(rsPromo!Codice_Abbonamento) & ", 1 " & _
                                           " FROM wTmp_DistinteWeb_SQL INNER JOIN Anagrafica_Articoli ON wTmp_DistinteWeb_SQL.Cd_Figlio=Anagrafica_Articoli.Codice_Articolo " & _
                                           " WHERE wTmp_DistinteWeb_SQL.Codice_Cliente=" & CChrQ(Cliente)
                                RunCommandFromSQL(sSQL, Nothing, 30)
                            End If
                        Case 4
                            ' For a single-article promotion the promotion's Codice_Abbonamento
                            ' column carries the article code, used here to fetch Prezzo_Unitario.
                            Prezzo = DLookUpQ("Prezzo_Unitario", "Anagrafica_Articoli", "Codice_Articolo=" & CChrQ(rsPromo!Codice_Abbonamento))

                            If rsPromo("Totale") > 0 Then
                                ' Counts Gestione_Bar rows for this single article in the
                                ' promotion window.
                                sSQL = "SELECT COUNT(Codice_Articolo) AS TotV " & _
                                    " FROM Gestione_Bar " & _
                                    " WHERE Codice_Promo=" & CChrQ(rsPromo!Codice_Promo) & _
                                    " AND Data_Acquisto BETWEEN " & Data_SqlQ(rsPromo!Data_Inizio) & _
                                    " AND " & Data_SqlQ(rsPromo!Data_Fine) & _
                                    " AND Codice_Articolo=" & CChrQ(rsPromo!Codice_Abbonamento)
                                rsTmp = GetReaderFromSQL(sSQL, Nothing, 30)
                                If rsTmp.HasRows Then
                                    Do While rsTmp.Read
                                        Totale = rsTmp("TotV")
                                        Exit Do
                                    Loop
                                Else
                                    Totale = 0
                                End If
                                rsTmp.Close()

                                If Totale < rsPromo("Totale") Then
                                    ' A single article row, stored with Tipologia 3 like article
                                    ' group members.
                                    sSQL = "INSERT INTO wTmp_PromoWeb_SQL" & _
                                               " (Tipologia, Codice, Inizio, Scadenza, Importo, Sconto, Importo_Sconto, Vendite, Notes, Tipo_Promo, Codice_Promo, Codice_Cliente, Modalita) " & _
                                               " VALUES (3, " & _
                                               CChrQ(rsPromo!Codice_Abbonamento) & ", " & Data_SqlQ(rsPromo!Data_Inizio) & ", " & Data_SqlQ(rsPromo!Data_Fine) & ", " & _
                                               Num_SqlQ(Prezzo) & ", " & Num_SqlQ(rsPromo!Sconto) & ", " & Num_SqlQ(rsPromo!Importo_Sconto) & ", " & rsPromo!Totale & ", " & CChrQ(rsPromo!Notes) & ", " & rsPromo!Tipo_Promo & ", " & CChrQ(rsPromo!Codice_Promo) & ", " & _
                                               CChrQ(Cliente) & ", 1)"
                                    RunCommandFromSQL(sSQL, Nothing, 30)
                                End If
                            Else
                                ' Uncapped single article, written with the same values as the
                                ' capped insert.
                                sSQL = "INSERT INTO wTmp_PromoWeb_SQL" & _
                                           " (Tipologia, Codice, Inizio, Scadenza, Importo, Sconto, Importo_Sconto, Vendite, Notes, Tipo_Promo, Codice_Promo, Codice_Cliente, Modalita) " & _
                                           " VALUES (3, " & _
                                           CChrQ(rsPromo!Codice_Abbonamento) & ", " & Data_SqlQ(rsPromo!Data_Inizio) & ", " & Data_SqlQ(rsPromo!Data_Fine) & ", " & _
                                           Num_SqlQ(Prezzo) & ", " & Num_SqlQ(rsPromo!Sconto) & ", " & Num_SqlQ(rsPromo!Importo_Sconto) & ", " & rsPromo!Totale & ", " & CChrQ(rsPromo!Notes) & ", " & rsPromo!Tipo_Promo & ", " & CChrQ(rsPromo!Codice_Promo) & ", " & _
                                           CChrQ(Cliente) & ", 1)"
                                RunCommandFromSQL(sSQL, Nothing, 30)
                            End If

                        ' Packages (5) and multi-packages (6) share this branch. Only the
                        ' catalogue used for the price differs, and both are stored with Tipologia
                        ' 2.
                        Case 5, 6
                            If rsPromo!Tipologia = 5 Then
                                Prezzo = DLookUpQ("Costo_Pacchetto", "Anagrafica_Pacchetti", "Codice_Pacchetto=" & CChrQ(rsPromo!Codice_Abbonamento))
                            Else
                                Prezzo = DLookUpQ("Costo_PacchettoM", "Anagrafica_Pacchetti_Multipli", "Codice_PacchettoM=" & CChrQ(rsPromo!Codice_Abbonamento))
                            End If

                            If rsPromo("Totale") > 0 Then
                                ' DISTINCT ID_Pacchetto counts each package purchase once even if
                                ' it spans several rows. For example, two rows with ID 7 and one
                                ' with ID 8 give 2. The code is matched against either package
                                ' column, so one query serves both Tipologia 5 and 6.
                                sSQL = "SELECT COUNT(DISTINCT ID_Pacchetto) AS TotV " & _
                                    " FROM Gestione_Aggiunte " & _
                                    " WHERE Codice_Promo=" & CChrQ(rsPromo!Codice_Promo) & _
                                    " AND Data_Acquisto BETWEEN " & Data_SqlQ(rsPromo!Data_Inizio) & _
                                    " AND " & Data_SqlQ(rsPromo!Data_Fine) & _
                                    " AND (Codice_Pacchetto=" & CChrQ(rsPromo!Codice_Abbonamento) & _
                                    " OR Codice_PacchettoM=" & CChrQ(rsPromo!Codice_Abbonamento) & ")"
                                rsTmp = GetReaderFromSQL(sSQL, Nothing, 30)
                                If rsTmp.HasRows Then
                                    Do While rsTmp.Read
                                        Totale = rsTmp("TotV")
                                        Exit Do
                                    Loop
                                Else
                                    Totale = 0
                                End If
                                rsTmp.Close()

                                If Totale < rsPromo("Totale") Then
                                    ' Written as one row with Tipologia 2, whether the source was
                                    ' a package or a multi-package.
                                    sSQL = "INSERT INTO wTmp_PromoWeb_SQL" & _
                                               " (Tipologia, Codice, Inizio, Scadenza, Importo, Sconto, Importo_Sconto, Vendite, Notes, Tipo_Promo, Codice_Promo, Codice_Cliente, Modalita) " & _
                                               " VALUES (2, " & _
                                               CChrQ(rsPromo!Codice_Abbonamento) & ", " & Data_SqlQ(rsPromo!Data_Inizio) & ", " & Data_SqlQ(rsPromo!Data_Fine) & ", " & _
                                               Num_SqlQ(Prezzo) & ", " & Num_SqlQ(rsPromo!Sconto) & ", " & Num_SqlQ(rsPromo!Importo_Sconto) & ", " & rsPromo!Totale & ", " & CChrQ(rsPromo!Notes) & ", " & rsPromo!Tipo_Promo & ", " & CChrQ(rsPromo!Codice_Promo) & ", " & _
                                               CChrQ(Cliente) & ", 1)"
                                    RunCommandFromSQL(sSQL, Nothing, 30)
                                End If
                            Else
                                ' Uncapped package promotion, written with the same values as the
                                ' capped insert.
                                sSQL = "INSERT INTO wTmp_PromoWeb_SQL" & _
                                           " (Tipologia, Codice, Inizio, Scadenza, Importo, Sconto, Importo_Sconto, Vendite, Notes, Tipo_Promo, Codice_Promo, Codice_Cliente, Modalita) " & _
                                           " VALUES (2, " & _
                                           CChrQ(rsPromo!Codice_Abbonamento) & ", " & Data_SqlQ(rsPromo!Data_Inizio) & ", " & Data_SqlQ(rsPromo!Data_Fine) & ", " & _
                                           Num_SqlQ(Prezzo) & ", " & Num_SqlQ(rsPromo!Sconto) & ", " & Num_SqlQ(rsPromo!Importo_Sconto) & ", " & rsPromo!Totale & ", " & CChrQ(rsPromo!Notes) & ", " & rsPromo!Tipo_Promo & ", " & CChrQ(rsPromo!Codice_Promo) & ", " & _
                                           CChrQ(Cliente) & ", 1)"
                                RunCommandFromSQL(sSQL, Nothing, 30)
                            End If

                        Case 14
                            ' Clears this customer's explosion rows before the package group is
                            ' expanded.
                            sSQL = "DELETE FROM wTmp_DistinteWeb_SQL " & _
                               " WHERE Codice_Cliente=" & CChrQ(Cliente)
                            RunCommandFromSQL(sSQL, Nothing, 30)

                            ' The routine is expected to list group members as Cd_Figlio. Those
                            ' codes are later matched against both package catalogues.
                            Ritorno = Esplosione_Gruppi_Pacchetti(rsPromo!Codice_Abbonamento, rsPromo!Codice_Abbonamento, Cliente)

                            If rsPromo("Totale") > 0 Then
                                ' Totale is reset because the two counts below are summed and
                                ' neither has an Else fallback. Without the reset, a count left
                                ' over from an earlier promotion would carry into this one
                                ' whenever a query returned no row.
                                Totale = 0

                                sSQL = "SELECT COUNT(DISTINCT ID_Pacchetto) AS TotV " & _
                                    " FROM Gestione_Aggiunte " & _
                                    " WHERE Codice_Promo=" & CChrQ(rsPromo!Codice_Promo) & _
                                    " AND Data_Acquisto BETWEEN " & Data_SqlQ(rsPromo!Data_Inizio) & _
                                    " AND " & Data_SqlQ(rsPromo!Data_Fine) & _
                                    " AND Codice_Pacchetto In " & _
                                    " (SELECT Cd_Figlio FROM wTmp_DistinteWeb_SQL WHERE Codice_Cliente=" & CChrQ(Cliente) & ")"
                                rsTmp = GetReaderFromSQL(sSQL, Nothing, 30)
                                If rsTmp.HasRows Then
                                    Do While rsTmp.Read
                                        Totale = rsTmp("TotV")
                                        Exit Do
                                    Loop
                                End If
                                rsTmp.Close()

                                ' The second count covers members purchased as multi-packages and
                                ' is added to the first. For example, 3 package sales plus 2
                                ' multi-package sales give 5, which is still under a cap of 6, so
                                ' the rows are written.
                                sSQL = "SELECT COUNT(DISTINCT ID_Pacchetto) AS TotV " & _
                                    " FROM Gestione_Aggiunte " & _
                                    " WHERE Codice_Promo=" & CChrQ(rsPromo!Codice_Promo) & _
                                    " AND Data_Acquisto BETWEEN " & Data_SqlQ(rsPromo!Data_Inizio) & _
                                    " AND " & Data_SqlQ(rsPromo!Data_Fine) & _
                                    " AND Codice_PacchettoM In " & _
                                    " (SELECT Cd_Figlio FROM wTmp_DistinteWeb_SQL WHERE Codice_Cliente=" & CChrQ(Cliente) & ")"
                                rsTmp = GetReaderFromSQL(sSQL, Nothing, 30)
                                If rsTmp.HasRows Then
                                    Do While rsTmp.Read
                                        Totale = Totale + rsTmp("TotV")
                                        Exit Do
                                    Loop
                                End If
                                rsTmp.Close()

                                If Totale < rsPromo("Totale") Then
                                    ' Two inserts are needed because group members may come from
                                    ' either catalogue. Each inner join keeps only the members
                                    ' found in its own catalogue and takes the price from it. A
                                    ' code present in both catalogues would produce two rows.
                                    sSQL = "INSERT INTO wTmp_PromoWeb_SQL" & _
                                               " (Tipologia, Codice, Inizio, Scadenza, Importo, Sconto, Importo_Sconto, Vendite, Notes, Tipo_Promo, Codice_Promo, Codice_Cliente, Gruppo, Modalita) " & _
                                               " SELECT 2, wTmp_DistinteWeb_SQL.Cd_Figlio, " & _
                                               Data_SqlQ(rsPromo!Data_Inizio) & ", " & Data_SqlQ(rsPromo!Data_Fine) & ", Anagrafica_Pacchetti.Costo_Pacchetto, " & _
                                               Num_SqlQ(rsPromo!Sconto) & ", " & Num_SqlQ(rsPromo!Importo_Sconto) & ", " & rsPromo!Totale & ", " & CChrQ(rsPromo!Notes) & ", " & rsPromo!Tipo_Promo & ", " & CChrQ(rsPromo!Codice_Promo) & ", " & _
                                               CChrQ(Cliente) & ", " & CChrQ(rsPromo!Codice_Abbonamento) & ", 1 " & _
                                               " FROM wTmp_DistinteWeb_SQL INNER JOIN Anagrafica_Pacchetti ON wTmp_DistinteWeb_SQL.Cd_Figlio=Anagrafica_Pacchetti.Codice_Pacchetto " & _
                                               " WHERE wTmp_DistinteWeb_SQL.Codice_Cliente=" & CChrQ(Cliente)
                                    RunCommandFromSQL(sSQL, Nothing, 30)

                                    sSQL = "INSERT INTO wTmp_PromoWeb_SQL" & _
                                               " (Tipologia, Codice, Inizio, Scadenza, Importo, Sconto, Importo_Sconto, Vendite, Notes, Tipo_Promo, Codice_Promo, Codice_Cliente, Gruppo, Modalita) " & _
                                               " SELECT 2, wTmp_DistinteWeb_SQL.Cd_Figlio, " & _
                                               Data_SqlQ(rsPromo!Data_Inizio) & ", " & Data_SqlQ(rsPromo!Data_Fine) & ", Anagrafica_Pacchetti_Multipli.Costo_PacchettoM, " & _
                                               Num_SqlQ(rsPromo!Sconto) & ", " & Num_SqlQ(rsPromo!Importo_Sconto) & ", " & rsPromo!Totale & ", " & CChrQ(rsPromo!Notes) & ", " & rsPromo!Tipo_Promo & ", " & CChrQ(rsPromo!Codice_Promo) & ", " & _
                                               CChrQ(Cliente) & ", " & CChrQ(rsPromo!Codice_Abbonamento) & ", 1 " & _
                                               " FROM wTmp_DistinteWeb_SQL INNER JOIN Anagrafica_Pacchetti_Multipli ON wTmp_DistinteWeb_SQL.Cd_Figlio=Anagrafica_Pacchetti_Multipli.Codice_PacchettoM " & _
                                               " WHERE wTmp_DistinteWeb_SQL.Codice_Cliente=" & CChrQ(Cliente)
                                    RunCommandFromSQL(sSQL, Nothing, 30)
                                End If
                            Else
                                ' Uncapped package group, the first of the two inserts, covering
                                ' members found in Anagrafica_Pacchetti.
                                sSQL = "INSERT INTO wTmp_PromoWeb_SQL" & _
                                           " (Tipologia, Codice, Inizio, Scadenza, Importo, Sconto, Importo_Sconto, Vendite, Notes, Tipo_Promo, Codice_Promo, Codice_Cliente, Gruppo, Modalita) " & _
                                           " SELECT 2, wTmp_DistinteWeb_SQL.Cd_Figlio, " & _
                                           Data_SqlQ(rsPromo!Data_Inizio) & ", " & Data_SqlQ(rsPromo!Data_Fine) & ", Anagrafica_Pacchetti.Costo_Pacchetto, " & _
                                           Num_SqlQ(rsPromo!Sconto) & ", " & Num_SqlQ(rsPromo!Importo_Sconto) & ", " & rsPromo!Totale & ", " & CChrQ(rsPromo!Notes) & ", " & rsPromo!Tipo_Promo & ", " & CChrQ(rsPromo!Codice_Promo) & ", " & _
                                           CChrQ(Cliente) & ", " & CChrQ(rsPromo!Codice_Abbonamento) & ", 1 " & _
                                           " FROM wTmp_DistinteWeb_SQL INNER JOIN Anagrafica_Pacchetti ON wTmp_DistinteWeb_SQL.Cd_Figlio=Anagrafica_Pacchetti.Codice_Pacchetto " & _
                                           " WHERE wTmp_DistinteWeb_SQL.Codice_Cliente=" & CChrQ(Cliente)
                                RunCommandFromSQL(sSQL, Nothing, 30)

                                ' The second insert of the uncapped path, covering members found
                                ' in Anagrafica_Pacchetti_Multipli.
                                sSQL = "INSERT INTO wTmp_PromoWeb_SQL" & _
                                           " (Tipologia, Codice, Inizio, Scadenza, Importo, Sconto, Importo_Sconto, Vendite, Notes, Tipo_Promo, Codice_Promo, Codice_Cliente, Gruppo, Modalita) " & _
                                           " SELECT 2, wTmp_DistinteWeb_SQL.Cd_Figlio, " & _
                                           Data_SqlQ(rsPromo!Data_Inizio) & ", " & Data_SqlQ(rsPromo!Data_Fine) & ", Anagrafica_Pacchetti_Multipli.Costo_PacchettoM, " & _
                                           Num_SqlQ(rsPromo!Sconto) & ", " & Num_SqlQ(rsPromo!Importo_Sconto) & ", " & rsPromo!Totale & ", " & CChrQ(rsPromo!Notes) & ", " & rsPromo!Tipo_Promo & ", " & CChrQ(rsPromo!Codice_Promo) & ", " & _
                                           CChrQ(Cliente) & ", " & CChrQ(rsPromo!Codice_Abbonamento) & ", 1 " & _
                                           " FROM wTmp_DistinteWeb_SQL INNER JOIN Anagrafica_Pacchetti_Multipli ON wTmp_DistinteWeb_SQL.Cd_Figlio=Anagrafica_Pacchetti_Multipli.Codice_PacchettoM " & _
                                           " WHERE wTmp_DistinteWeb_SQL.Codice_Cliente=" & CChrQ(Cliente)
                                RunCommandFromSQL(sSQL, Nothing, 30)
                            End If
                    End Select
                Loop
            End If
            ' The promotion reader is closed before the web-price inserts reuse the connection.
            rsPromo.Close()

            ' Adds active, web-enabled subscriptions whose web window covers today. A null start
            ' excludes the item, while a null end leaves the window open. Sconto is 0, and
            ' Importo_Sconto is list price minus web price, for example 50 minus 40 giving 10.
            ' Codes already listed with Modalita=1 are skipped, so a promotion row for the same
            ' code takes precedence.
            sSQL = "INSERT INTO wTmp_PromoWeb_SQL" & _
                   " (Tipologia, Codice, Inizio, Scadenza, Importo, Sconto, Importo_Sconto, Vendite, Notes, Tipo_Promo, Codice_Promo, Codice_Cliente, Gruppo, Modalita) " & _
                   " SELECT 1, Codice_Abbonamento, Valido_Da_Web, Valido_A_Web, Prezzo_Web, 0, (Costo_Abbonamento-Prezzo_Web), Totale_Web, Note_Web, 0, Null, " & CChrQ(Cliente) & ", Codice_Abbonamento, 1 " & _
                   " FROM Anagrafica_Abbonamenti " & _
                   " WHERE Attivo<>0 AND Web<>0" & _
                   " AND (Valido_Da_Web Is Not Null AND Valido_Da_Web<=" & Data_SqlQ(DataValida) & ")" & _
                   " AND (Valido_A_Web Is Null OR Valido_A_Web>=" & Data_SqlQ(DataValida) & ") " & _
                   " AND Codice_Abbonamento Not In " & _
                   " (SELECT Codice FROM wTmp_PromoWeb_SQL WHERE Modalita=1 AND Codice_Cliente=" & CChrQ(Cliente) & ")"
            RunCommandFromSQL(sSQL, Nothing, 30)

            ' Packages follow the same rules. The exclusion subquery now also sees the
            ' subscriptions just inserted, since it matches on Codice alone regardless of
            ' Tipologia.
            sSQL = "INSERT INTO wTmp_PromoWeb_SQL" & _
                   " (Tipologia, Codice, Inizio, Scadenza, Importo, Sconto, Importo_Sconto, Vendite, Notes, Tipo_Promo, Codice_Promo, Codice_Cliente, Gruppo, Modalita) " & _
                   " SELECT 2, Codice_Pacchetto, Valido_Da_Web, Valido_A_Web, Prezzo_Web, 0, (Costo_Pacchetto-Prezzo_Web), Totale_Web, Note_Web, 0, Null, " & CChrQ(Cliente) & ", Codice_Pacchetto, 1 " & _
                   " FROM Anagrafica_Pacchetti " & _
                   " WHERE Attivo<>0 AND Web<>0" & _
                   " AND (Valido_Da_Web Is Not Null AND Valido_Da_Web<=" & Data_SqlQ(DataValida) & ")" & _
                   " AND (Valido_A_Web Is Null OR Valido_A_Web>=" & Data_SqlQ(DataValida) & ") " & _
                   " AND Codice_Pacchetto Not In " & _
                   " (SELECT Codice FROM wTmp_PromoWeb_SQL WHERE Modalita=1 AND Codice_Cliente=" & CChrQ(Cliente) & ")"
            RunCommandFromSQL(sSQL, Nothing, 30)

            ' Multi-packages run after packages, so a code already written from either earlier
            ' step is not added again.
            sSQL = "INSERT INTO wTmp_PromoWeb_SQL" & _
                   " (Tipologia, Codice, Inizio, Scadenza, Importo, Sconto, Importo_Sconto, Vendite, Notes, Tipo_Promo, Codice_Promo, Codice_Cliente, Gruppo, Modalita) " & _
                   " SELECT 2, Codice_PacchettoM, Valido_Da_Web, Valido_A_Web, Prezzo_Web, 0, (Costo_PacchettoM-Prezzo_Web), Totale_Web, Note_Web, 0, Null, " & CChrQ(Cliente) & ", Codice_PacchettoM, 1 " & _
                   " FROM Anagrafica_Pacchetti_Multipli " & _
                   " WHERE Attivo<>0 AND Web<>0" & _
                   " AND (Valido_Da_Web Is Not Null AND Valido_Da_Web<=" & Data_SqlQ(DataValida) & ")" & _
                   " AND (Valido_A_Web Is Null OR Valido_A_Web>=" & Data_SqlQ(DataValida) & ") " & _
                   " AND Codice_PacchettoM Not In " & _
                   " (SELECT Codice FROM wTmp_PromoWeb_SQL WHERE Modalita=1 AND Codice_Cliente=" & CChrQ(Cliente) & ")"
            RunCommandFromSQL(sSQL, Nothing, 30)

            ' Articles come last and are stored with Tipologia 3. Their discount is
            ' Prezzo_Unitario minus the web price.
            sSQL = "INSERT INTO wTmp_PromoWeb_SQL" & _
                   " (Tipologia, Codice, Inizio, Scadenza, Importo, Sconto, Importo_Sconto, Vendite, Notes, Tipo_Promo, Codice_Promo, Codice_Cliente, Gruppo, Modalita) " & _
                   " SELECT 3, Codice_Articolo, Valido_Da_Web, Valido_A_Web, Prezzo_Web, 0, (Prezzo_Unitario-Prezzo_Web), Totale_Web, Note_Web, 0, Null, " & CChrQ(Cliente) & ", Codice_Articolo, 1 " & _
                   " FROM Anagrafica_Articoli " & _
                   " WHERE Attivo<>0 AND Web<>0" & _
                   " AND (Valido_Da_Web Is Not Null AND Valido_Da_Web<=" & Data_SqlQ(DataValida) & ")" & _
                   " AND (Valido_A_Web Is Null OR Valido_A_Web>=" & Data_SqlQ(DataValida) & ") " & _
                   " AND Codice_Articolo Not In " & _
                   " (SELECT Codice FROM wTmp_PromoWeb_SQL WHERE Modalita=1 AND Codice_Cliente=" & CChrQ(Cliente) & ")"
            RunCommandFromSQL(sSQL, Nothing, 30)

            ' Reached only when every statement above completed without throwing.
            Verifica_Promo = 1

        Catch ex As Exception
            ' Any failure leaves the statements already executed in place, so the work tables may
            ' hold a partial list after a 0 result. The class-level TuttoOK and MsgErrore tell the
            ' caller what happened.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            ' Inside a Catch block, Visual Basic fills the Err object from the caught exception,
            ' so Err.Number appears in the log alongside the message.
            Dim myErrore As String = "Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore
            WriteLog(myErrore)

            Verifica_Promo = 0
        Finally
            ' Readers left open by an exception thrown mid-loop are closed here. The IsNot Nothing
            ' checks cover a failure that occurs before either reader was ever assigned.
            If rsTmp IsNot Nothing AndAlso Not rsTmp.IsClosed Then rsTmp.Close()
            If rsPromo IsNot Nothing AndAlso Not rsPromo.IsClosed Then rsPromo.Close()
            rsTmp = Nothing
            rsPromo = Nothing
        End Try
    End Function

End Class
