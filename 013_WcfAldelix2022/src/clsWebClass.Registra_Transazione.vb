Imports System.ServiceModel
Imports MailKit.Net.Smtp
Imports MailKit
Imports MimeKit
Imports System.Web
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports System.Web.Script.Serialization
Imports System.Web.Security.AntiXss
Imports System.Data.SqlClient
Imports System.ComponentModel.Design

'ATTENZIONE: se si cambia il nome della classe "clsWebClass" si deve modificare anche il nome "clsWebClass" in App.config
Partial Public Class clsWebClass
    '***************************************************************************************************
    '**** FUNZIONI PER L'USO DEL SERVIZIO TOMMY *****
    '***************************************************************************************************
    Function Registra_Transazione(ByRef Cliente As String, ByRef Codice_Vendita As String, ByRef Datarif As String, ByRef Stato As String, ByRef Importo As String, ByRef Acquisti As String) As String
        'Stato Carrello:
        '0 Chiuso
        '1 Aperto In Itinere
        '2 Pagamento Ok
        '3 Pagamento Rifiutato
        '4 In Pagamento
        Dim NomeFunzione As String = "Registra_Transazione"

        '*******************************
        'creazione ID di sesione random Inizio
        ID_Sessione = Genera_Random()
        ' ID_Sessione is a class-level field, not a local, and gets a new value from Genera_Random
        ' on every call. This string is the criterion passed to DMaxQ further down, so the maximum
        ' Livello is read only from this call's wTmp_Bloccati_SQL rows.
        Dim StrTraceIDSessione As String = " ID_Sessione=" & ID_Sessione
        '*******************************
        'creazione ID di sesione random Fine
        '*******************************

        '*******************************
        'Data e ora di sistema Inizio
        Dim Data_Sistema As Object = Format(Today, "dd/MM/yyyy")
        ' The date and time are taken as formatted strings, dd/MM/yyyy and HH:mm, and go into the
        ' cart header row through Data_SqlQ and Ora_SqlQ. The check date for the items is Datarif
        ' from the caller, not this system date.
        Dim Ora_Sistema As Object = Format(Now, "HH:mm")
        '*******************************
        'Data e ora di sistema Fine
        '*******************************

        Dim SQLRead As String
        ' mrsGlob is reused for every read in the method. Each use closes it before it is opened
        ' again. The grouped availability read keeps it open while rsQry readers and commands run
        ' inside its loop.
        Dim mrsGlob As SqlDataReader

        ' Most working variables are declared As Object, so comparisons and sums such as
        ' Max_Biglietti > 0 or TotB + rsQry("TotB") are resolved at run time from whatever type
        ' the database column or parsed substring holds.
        Dim Cd_Pagamento_PayPal As Object
        Dim Contr_Doc_Associati As Object
        Dim k As Object
        Dim CdIntestazione As Object
        Dim AppCdIntestazione As Object
        Dim Cd_Iva As Object
        Dim Notes As Object
        Dim AppImporto As Object
        Dim Codice_Acquisto As Object
        Dim Pos_Inizio As Object
        Dim Pos_Fine As Object
        Dim Codice_Area As Object
        Dim Fascia_Ingresso As Object
        ' rsQry has no value until the first availability query, so the Catch block checks it
        ' against Nothing before closing it.
        Dim rsQry As SqlDataReader
        Dim TotB As Object
        Dim Max_Biglietti As Object
        Dim SQL As String
        Dim Gestione_Coda_Attesa As Object
        Dim tmpPrimo As Object

        ' Any exception from here on goes to the Catch block. That block marks the call as failed
        ' and removes the open cart header. The Finally block then always builds the XML reply and
        ' closes the shared connection.
        Try
            ' cnGlob is shared by the class. It is opened here only when it is not already open,
            ' and the Finally block closes it at the end of every call, so each call normally
            ' opens it again.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            SQLRead = "SELECT Obbligo_Doc_Associati, Cd_Pagamento_PayPal " & _
                    " FROM Impostazioni_Funzionamento"
            ' Only the first row of Impostazioni_Funzionamento is read. The Exit Do stops after
            ' one Read, and both variables keep no value when the table is empty.
            mrsGlob = GetReaderFromSQL(SQLRead, Nothing, 30)
            If mrsGlob.HasRows = True Then
                Do While mrsGlob.Read
                    Cd_Pagamento_PayPal = mrsGlob("Cd_Pagamento_PayPal")
                    Contr_Doc_Associati = mrsGlob("Obbligo_Doc_Associati")

                    Exit Do
                Loop
            End If
            ' The reader must be closed before the next GetReaderFromSQL call reuses mrsGlob.
            mrsGlob.Close()

            ' TuttoOK and MsgErrore are class-level state reset at the start of each call. TuttoOK
            ' is 1 for success and 0 for failure, and both end up in the XML built in the Finally
            ' block.
            TuttoOK = 1
            MsgErrore = Nothing
            ' The decimal point becomes a comma before the value reaches Num_SqlQ, so "12.50"
            ' becomes "12,50". Importo is ByRef, so the caller's variable is changed as well.
            Importo = Replace(Importo, ".", ",")


            If TuttoOK = 1 Then
                'Codice intestazione
                '19 Ingressi storici
                '20 Bookshop
                AppCdIntestazione = DLookUpQ("Cd_Intestazione", "Anagrafica_Intestazioni_FA", "[Default]<>0")
                If Nullo_Vuoto(AppCdIntestazione) Then AppCdIntestazione = 0
                ' The cart header is inserted with Stato 1, the open state in the list above.
                ' Every availability count below that filters on Stato=1 therefore already
                ' includes this sale's own detail rows.
                SQL = "INSERT INTO Bigliettazione_Carrello (Codice_Cliente, Data_Vendita, Ora_Vendita, Codice_Vendita, Stato, Importo) " & _
                " VALUES (" & CChrQ(Cliente) & ", " & Data_SqlQ(Data_Sistema) & ", " & Ora_SqlQ(Ora_Sistema) & ", " & CChrQ(Codice_Vendita) & ", 1, " & Num_SqlQ(Importo) & ")"
                Call RunCommandFromSQL(SQL, Nothing, 30)

                ' Acquisti is read as repeated groups of five bracketed fields: area, entry slot,
                ' purchase code, amount and note. For example "[A01][2][BI001][10.00][x]" is 25
                ' characters long; one pass leaves k at 26, and since 26 < 25 is false the loop
                ' stops. When Acquisti is empty, no detail row is written.
                k = 1
                Do While k < Len(Acquisti)
                    'Codice area(Codice_Area)
                    Pos_Inizio = InStr(k, Acquisti, "[")
                    Pos_Fine = InStr(k, Acquisti, "]")
                    Codice_Area = Mid(Acquisti, Pos_Inizio + 1, Pos_Fine - Pos_Inizio - 1)

                    'Fascia ingresso(Fascia_Ingresso)
                    k = Pos_Fine + 1
                    Pos_Inizio = InStr(k, Acquisti, "[")
                    Pos_Fine = InStr(k, Acquisti, "]")
                    Fascia_Ingresso = Mid(Acquisti, Pos_Inizio + 1, Pos_Fine - Pos_Inizio - 1)

                    'Codice art/biglietto(Codice_Acquisto)
                    k = Pos_Fine + 1
                    Pos_Inizio = InStr(k, Acquisti, "[")
                    Pos_Fine = InStr(k, Acquisti, "]")
                    Codice_Acquisto = Mid(Acquisti, Pos_Inizio + 1, Pos_Fine - Pos_Inizio - 1)

                    'Importo(AppImporto)
                    k = Pos_Fine + 1
                    Pos_Inizio = InStr(k, Acquisti, "[")
                    Pos_Fine = InStr(k, Acquisti, "]")
                    AppImporto = Mid(Acquisti, Pos_Inizio + 1, Pos_Fine - Pos_Inizio - 1)
                    ' Each item amount gets the same point-to-comma change as the header total
                    ' before it goes through Num_SqlQ.
                    AppImporto = Replace(AppImporto, ".", ",")

                    'Note(Notes)
                    k = Pos_Fine + 1
                    Pos_Inizio = InStr(k, Acquisti, "[")
                    Pos_Fine = InStr(k, Acquisti, "]")
                    Notes = Mid(Acquisti, Pos_Inizio + 1, Pos_Fine - Pos_Inizio - 1)

                    ' After the note, k points past the whole five-field group, so the next pass
                    ' of the loop starts at the following item. It also drives the loop's end
                    ' test.
                    k = Pos_Fine + 1

                    ' Both values are cleared for each item so that an item whose lookups find
                    ' nothing does not inherit the previous item's company or VAT code.
                    CdIntestazione = Nothing
                    Cd_Iva = Nothing
                    ' The first two characters of the purchase code pick the lookup. "BI" codes
                    ' use Gestione_Ragioni_Sociali with Tipologia 15 and Anagrafica_Biglietti.
                    ' "AR" codes use Tipologia 5 and Anagrafica_Articoli. Any other prefix leaves
                    ' Cd_Iva as Nothing and uses the default company.
                    Select Case Left(Codice_Acquisto, 2)
                        Case "BI"
                            'associazione Ragione Sociale
                            CdIntestazione = DLookUpQ("Cd_Intestazione", "Gestione_Ragioni_Sociali", "Tipologia=15 AND Codice=" & CChrQ(Codice_Acquisto))
                            SQLRead = "SELECT TOP 1 Cd_Iva" & _
                            " FROM Anagrafica_Biglietti " & _
                            " WHERE Codice_Biglietto=" & CChrQ(Codice_Acquisto)
                            mrsGlob = GetReaderFromSQL(SQLRead, Nothing, 30)
                            If mrsGlob.HasRows = True Then
                                Do While mrsGlob.Read
                                    ' Only the first matching row is used; TOP 1 and the Exit Do
                                    ' both limit the read to one value.
                                    Cd_Iva = mrsGlob("Cd_Iva")
                                    Exit Do
                                Loop
                            End If
                            mrsGlob.Close()

                        Case "AR"
                            'associazione Ragione Sociale
                            CdIntestazione = DLookUpQ("Cd_Intestazione", "Gestione_Ragioni_Sociali", "Tipologia=5 AND Codice=" & CChrQ(Codice_Acquisto))
                            SQLRead = "SELECT TOP 1 Cd_Iva" & _
                            " FROM Anagrafica_Articoli " & _
                            " WHERE Codice_Articolo=" & CChrQ(Codice_Acquisto)
                            mrsGlob = GetReaderFromSQL(SQLRead, Nothing, 30)
                            If mrsGlob.HasRows = True Then
                                Do While mrsGlob.Read
                                    Cd_Iva = mrsGlob("Cd_Iva")
                                    Exit Do
                                Loop
                            End If
                            mrsGlob.Close()

                    End Select

                    ' An item without its own Cd_Intestazione takes the default found before the
                    ' loop, which may itself be 0.
                    If Nullo_Vuoto(CdIntestazione) Then CdIntestazione = AppCdIntestazione

                    ' Every detail row gets Datarif as Data_Validita, whatever the item. The area
                    ' and slot stored here are what the availability check below groups on.
                    SQL = "INSERT INTO Bigliettazione_Carrello_Dett (Codice_Vendita, Codice_Acquisto, Data_Validita, Importo, Notes, Cd_Intestazione, Cd_Iva, Codice_Area, Fascia_Ingresso) " & _
                   " VALUES (" & CChrQ(Codice_Vendita) & ", " & CChrQ(Codice_Acquisto) & ", " & Data_SqlQ(Datarif) & ", " & Num_SqlQ(AppImporto) & ", " & CChrQ(Notes) & ", " & Num_SqlQ(CdIntestazione) & ", " & CChrQ(Cd_Iva) & ", " & CChrQ(Codice_Area) & ", " & Num_SqlQ(Fascia_Ingresso) & ")"
                    Call RunCommandFromSQL(SQL, Nothing, 30)
                Loop
            End If

            ' The grouped read joins the detail rows to Anagrafica_Biglietti, so only codes
            ' present there, meaning tickets, are checked. Each distinct combination of area, slot
            ' and structure maximum is checked once.
            If TuttoOK = 1 Then
                SQLRead = "SELECT Bigliettazione_Carrello_Dett.Codice_Area, Bigliettazione_Carrello_Dett.Fascia_Ingresso, Anagrafica_Strutture.Max_Biglietti " & _
                        " FROM Bigliettazione_Carrello_Dett INNER JOIN Anagrafica_Biglietti ON Bigliettazione_Carrello_Dett.Codice_Acquisto=Anagrafica_Biglietti.Codice_Biglietto" & _
                        " INNER JOIN Anagrafica_Strutture ON Anagrafica_Biglietti.Codice_Struttura=Anagrafica_Strutture.Codice_Struttura " & _
                        " WHERE Bigliettazione_Carrello_Dett.Codice_Vendita=" & CChrQ(Codice_Vendita) & _
                        " GROUP BY Bigliettazione_Carrello_Dett.Codice_Area, Bigliettazione_Carrello_Dett.Fascia_Ingresso, Anagrafica_Strutture.Max_Biglietti"
                mrsGlob = GetReaderFromSQL(SQLRead, Nothing, 30)
                If mrsGlob.HasRows = True Then
                    ' The loop ends at the first group that exceeds availability. Because the
                    ' condition uses And rather than AndAlso, Read is still called once more
                    ' before the loop exits.
                    Do While mrsGlob.Read And TuttoOK = 1
                        Codice_Area = mrsGlob("Codice_Area")
                        Fascia_Ingresso = mrsGlob("Fascia_Ingresso")
                        Max_Biglietti = mrsGlob("Max_Biglietti")

                        '************************************
                        'Verifico se online già sono stati acquistati biglietti e identifico la disponibilità residua
                        TotB = 0
                        Gestione_Coda_Attesa = 0
                        ' A maximum of 0 or less skips the whole check, so that area has no daily
                        ' limit.
                        If Max_Biglietti > 0 Then
                            ' When a slot is given, sold and pending tickets are counted for that
                            ' slot plus slot 0. Otherwise the branch below counts the day's
                            ' tickets for the area and also adds the busiest slot's total.
                            If Fascia_Ingresso > 0 Then
                                ' These are tickets already issued for Datarif and not expired.
                                ' Validita 1 counts unconditionally, while Validita 2 counts only
                                ' when Datarif lies between Valido_Da and Valido_A, with a null
                                ' Valido_A leaving the range open-ended.
                                SQLRead = "SELECT Count(Gestione_Biglietti.ID) AS TotB " &
                                " FROM Gestione_Biglietti INNER JOIN Anagrafica_Biglietti" &
                                " ON Gestione_Biglietti.Codice_Biglietto=Anagrafica_Biglietti.Codice_Biglietto" &
                                " INNER JOIN Anagrafica_Strutture" &
                                " ON Anagrafica_Biglietti.Codice_Struttura=Anagrafica_Strutture.Codice_Struttura " &
                                " WHERE ((Anagrafica_Biglietti.Validita=1)" &
                                " OR (Anagrafica_Biglietti.Validita=2 AND Anagrafica_Biglietti.Valido_Da<=" & Data_SqlQ(Datarif) &
                                " AND (Anagrafica_Biglietti.Valido_A Is Null OR Anagrafica_Biglietti.Valido_A>=" & Data_SqlQ(Datarif) & "))) " &
                                " AND Gestione_Biglietti.Data_Inizio=" & Data_SqlQ(Datarif) &
                                " AND Gestione_Biglietti.Scaduta=0"
                                'Filtro X Area
                                If Codice_Area = "000" Then
                                    ' Area code "000" stands for structures with no area, matched
                                    ' as a null or empty Codice_Area.
                                    SQLRead = SQLRead & " AND (Anagrafica_Strutture.Codice_Area Is Null OR Anagrafica_Strutture.Codice_Area='')"
                                Else
                                    SQLRead = SQLRead & " AND Anagrafica_Strutture.Codice_Area=" & CChrQ(Codice_Area)
                                End If
                                If Fascia_Ingresso > 0 Then
                                    ' Tickets with slot 0 share the capacity of every slot, so
                                    ' they are counted together with the requested slot.
                                    SQLRead = SQLRead & " AND (Anagrafica_Biglietti.Fascia_Ingresso=0 OR Anagrafica_Biglietti.Fascia_Ingresso=" & Num_SqlQ(Fascia_Ingresso) & ")"
                                End If
                                rsQry = GetReaderFromSQL(SQLRead, Nothing, 30)
                                If rsQry.HasRows = True Then
                                    Do While rsQry.Read
                                        ' A COUNT query returns exactly one row, so a single Read
                                        ' is enough. The count is added to TotB rather than
                                        ' assigned.
                                        TotB = TotB + rsQry("TotB")
                                        Exit Do
                                    Loop
                                End If
                                rsQry.Close()
                                'Verifico anche se ci sono biglietti richiesti da persone sul sito ma non ancora chiusi in cassa, quindi non presenti in Gestione_Biglietti
                                SQLRead = "SELECT Count(Bigliettazione_Carrello_Dett.ID) AS TotB " &
                                " FROM Bigliettazione_Carrello INNER JOIN Bigliettazione_Carrello_Dett" &
                                " ON Bigliettazione_Carrello.Codice_Vendita=Bigliettazione_Carrello_Dett.Codice_Vendita" &
                                " INNER JOIN Anagrafica_Biglietti" &
                                " ON Bigliettazione_Carrello_Dett.Codice_Acquisto=Anagrafica_Biglietti.Codice_Biglietto" &
                                " INNER JOIN Anagrafica_Strutture" &
                                " ON Anagrafica_Biglietti.Codice_Struttura=Anagrafica_Strutture.Codice_Struttura " &
                                " WHERE ((Anagrafica_Biglietti.Validita=1)" &
                                " OR (Anagrafica_Biglietti.Validita=2 AND Anagrafica_Biglietti.Valido_Da<=" & Data_SqlQ(Datarif) &
                                " AND (Anagrafica_Biglietti.Valido_A Is Null OR Anagrafica_Biglietti.Valido_A>=" & Data_SqlQ(Datarif) & "))) " &
                                " AND Bigliettazione_Carrello.Stato=1 AND Bigliettazione_Carrello_Dett.Data_Validita=" & Data_SqlQ(Datarif)
                                'Filtro X Area
                                If Codice_Area = "000" Then
                                    SQLRead = SQLRead & " AND (Anagrafica_Strutture.Codice_Area Is Null OR Anagrafica_Strutture.Codice_Area='')"
                                Else
                                    SQLRead = SQLRead & " AND Anagrafica_Strutture.Codice_Area=" & CChrQ(Codice_Area)
                                End If
                                If Fascia_Ingresso > 0 Then
                                    SQLRead = SQLRead & " AND (Anagrafica_Biglietti.Fascia_Ingresso=0 OR Anagrafica_Biglietti.Fascia_Ingresso=" & Num_SqlQ(Fascia_Ingresso) & ")"
                                End If
                                rsQry = GetReaderFromSQL(SQLRead, Nothing, 30)
                                If rsQry.HasRows = True Then
                                    Do While rsQry.Read
                                        TotB = TotB + rsQry("TotB")
                                        Exit Do
                                    Loop
                                End If
                                rsQry.Close()

                                ' Rows of wTmp_Bigliettazione_Carrello_SQL with Tipo 1 for the
                                ' date are added too. This count is not limited to the current
                                ' ID_Sessione.
                                SQLRead = "SELECT Count(wTmp_Bigliettazione_Carrello_SQL.IDk) AS TotB " &
                                " FROM wTmp_Bigliettazione_Carrello_SQL " &
                                " WHERE wTmp_Bigliettazione_Carrello_SQL.Tipo=1" &
                                " AND wTmp_Bigliettazione_Carrello_SQL.Data_Validita=" & Data_SqlQ(Datarif)
                                'Filtro X Area
                                If Codice_Area = "000" Then
                                    SQLRead = SQLRead & " AND (wTmp_Bigliettazione_Carrello_SQL.Codice_Area Is Null OR wTmp_Bigliettazione_Carrello_SQL.Codice_Area='')"
                                Else
                                    SQLRead = SQLRead & " AND wTmp_Bigliettazione_Carrello_SQL.Codice_Area=" & CChrQ(Codice_Area)
                                End If
                                SQLRead = SQLRead & " AND (wTmp_Bigliettazione_Carrello_SQL.Fascia_Ingresso=0 OR wTmp_Bigliettazione_Carrello_SQL.Fascia_Ingresso=" & Num_SqlQ(Fascia_Ingresso) & ")"
                                rsQry = GetReaderFromSQL(SQLRead, Nothing, 30)
                                If rsQry.HasRows = True Then
                                    Do While rsQry.Read
                                        TotB = TotB + rsQry("TotB")
                                        Exit Do
                                    Loop
                                End If
                                rsQry.Close()
                            Else
                                ' tmpPrimo records whether any Tipo 13 rows exist in
                                ' Tabella_Motivi. Their Cd_Motivo values are the codes later
                                ' matched against Fascia_Ingresso, and without them the per-slot
                                ' calculation is skipped.
                                SQLRead = "SELECT TOP 1 Cd_Motivo " &
                                    " FROM Tabella_Motivi " &
                                    " WHERE Tipo=13"
                                rsQry = GetReaderFromSQL(SQLRead, Nothing, 30)
                                If rsQry.HasRows = True Then
                                    Do While rsQry.Read
                                        tmpPrimo = 1
                                        Exit Do
                                    Loop
                                Else
                                    tmpPrimo = 0
                                End If
                                rsQry.Close()
                                ' In this branch the issued-ticket count has no slot filter of its
                                ' own, so tickets of every slot for the area and date are
                                ' included.
                                SQLRead = "SELECT Count(Gestione_Biglietti.ID) AS TotB " &
                                    " FROM Gestione_Biglietti INNER JOIN Anagrafica_Biglietti" &
                                    " ON Gestione_Biglietti.Codice_Biglietto=Anagrafica_Biglietti.Codice_Biglietto" &
                                    " INNER JOIN Anagrafica_Strutture" &
                                    " ON Anagrafica_Biglietti.Codice_Struttura=Anagrafica_Strutture.Codice_Struttura " &
                                    " WHERE ((Anagrafica_Biglietti.Validita=1)" &
                                    " OR (Anagrafica_Biglietti.Validita=2 AND Anagrafica_Biglietti.Valido_Da<=" & Data_SqlQ(Datarif) &
                                    " AND (Anagrafica_Biglietti.Valido_A Is Null OR Anagrafica_Biglietti.Valido_A>=" & Data_SqlQ(Datarif) & "))) " &
                                    " AND Gestione_Biglietti.Data_Inizio=" & Data_SqlQ(Datarif) &
                                    " AND Gestione_Biglietti.Scaduta=0"
                                'Filtro X Area
                                If Codice_Area = "000" Then
                                    SQLRead = SQLRead & " AND (Anagrafica_Strutture.Codice_Area Is Null OR Anagrafica_Strutture.Codice_Area='')"
                                Else
                                    SQLRead = SQLRead & " AND Anagrafica_Strutture.Codice_Area=" & CChrQ(Codice_Area)
                                End If
                                If Fascia_Ingresso > 0 Then
                                    SQLRead = SQLRead & " AND (Anagrafica_Biglietti.Fascia_Ingresso=0)"
                                End If
                                rsQry = GetReaderFromSQL(SQLRead, Nothing, 30)
                                If rsQry.HasRows = True Then
                                    Do While rsQry.Read
                                        TotB = TotB + rsQry("TotB")
                                        Exit Do
                                    Loop
                                End If
                                rsQry.Close()

                                ' The open-cart count here is likewise not limited by slot, and
                                ' again includes this sale's own rows.
                                SQLRead = "SELECT Count(Bigliettazione_Carrello_Dett.ID) AS TotB " &
                                    " FROM Bigliettazione_Carrello INNER JOIN Bigliettazione_Carrello_Dett" &
                                    " ON Bigliettazione_Carrello.Codice_Vendita=Bigliettazione_Carrello_Dett.Codice_Vendita" &
                                    " INNER JOIN Anagrafica_Biglietti" &
                                    " ON Bigliettazione_Carrello_Dett.Codice_Acquisto=Anagrafica_Biglietti.Codice_Biglietto" &
                                    " INNER JOIN Anagrafica_Strutture" &
                                    " ON Anagrafica_Biglietti.Codice_Struttura=Anagrafica_Strutture.Codice_Struttura " &
                                    " WHERE ((Anagrafica_Biglietti.Validita=1)" &
                                    " OR (Anagrafica_Biglietti.Validita=2 AND Anagrafica_Biglietti.Valido_Da<=" & Data_SqlQ(Datarif) &
                                    " AND (Anagrafica_Biglietti.Valido_A Is Null OR Anagrafica_Biglietti.Valido_A>=" & Data_SqlQ(Datarif) & "))) " &
                                    " AND Bigliettazione_Carrello.Stato=1 AND Bigliettazione_Carrello_Dett.Data_Validita=" & Data_SqlQ(Datarif)
                                'Filtro X Area
                                If Codice_Area = "000" Then
                                    SQLRead = SQLRead & " AND (Anagrafica_Strutture.Codice_Area Is Null OR Anagrafica_Strutture.Codice_Area='')"
                                Else
                                    SQLRead = SQLRead & " AND Anagrafica_Strutture.Codice_Area=" & CChrQ(Codice_Area)
                                End If
                                If Fascia_Ingresso > 0 Then
                                    SQLRead = SQLRead & " AND (Anagrafica_Biglietti.Fascia_Ingresso=0)"
                                End If
                                rsQry = GetReaderFromSQL(SQLRead, Nothing, 30)
                                If rsQry.HasRows = True Then
                                    Do While rsQry.Read
                                        TotB = TotB + rsQry("TotB")
                                        Exit Do
                                    Loop
                                End If
                                rsQry.Close()

                                ' From the temporary cart table, only rows with slot 0 are counted
                                ' in this branch.
                                SQLRead = "SELECT Count(wTmp_Bigliettazione_Carrello_SQL.IDk) AS TotB " &
                                    " FROM wTmp_Bigliettazione_Carrello_SQL " &
                                    " WHERE wTmp_Bigliettazione_Carrello_SQL.Tipo=1" &
                                    " AND wTmp_Bigliettazione_Carrello_SQL.Data_Validita=" & Data_SqlQ(Datarif)
                                'Filtro X Area
                                If Codice_Area = "000" Then
                                    SQLRead = SQLRead & " AND (wTmp_Bigliettazione_Carrello_SQL.Codice_Area Is Null OR wTmp_Bigliettazione_Carrello_SQL.Codice_Area='')"
                                Else
                                    SQLRead = SQLRead & " AND wTmp_Bigliettazione_Carrello_SQL.Codice_Area=" & CChrQ(Codice_Area)
                                End If
                                SQLRead = SQLRead & " AND (wTmp_Bigliettazione_Carrello_SQL.Fascia_Ingresso=0)"

                                rsQry = GetReaderFromSQL(SQLRead, Nothing, 30)
                                If rsQry.HasRows = True Then
                                    Do While rsQry.Read
                                        TotB = TotB + rsQry("TotB")
                                        Exit Do
                                    Loop
                                End If
                                rsQry.Close()

                                If tmpPrimo = 1 Then
                                    ' One wTmp_Bloccati_SQL row is created per Tipo 13 code,
                                    ' tagged with this call's ID_Sessione. The three updates below
                                    ' then add counts to Livello by matching CodiceN to each slot
                                    ' number.
                                    SQL = "INSERT INTO wTmp_Bloccati_SQL (CodiceN, ID_Sessione) " &
                                        " SELECT Cd_Motivo, " & ID_Sessione &
                                        " FROM Tabella_Motivi WHERE Tipo=13"
                                    Call RunCommandFromSQL(SQL, Nothing, 30)
                                    'Tutti i biglietti già venduti online ed in cassa DA ricalcolare
                                    SQLRead = "SELECT Anagrafica_Biglietti.Fascia_Ingresso," &
                                        " Count(Gestione_Biglietti.ID) AS TotBiglietti " &
                                        " FROM Gestione_Biglietti INNER JOIN Anagrafica_Biglietti" &
                                        " ON Gestione_Biglietti.Codice_Biglietto=Anagrafica_Biglietti.Codice_Biglietto" &
                                        " INNER JOIN Anagrafica_Strutture" &
                                        " ON Anagrafica_Biglietti.Codice_Struttura=Anagrafica_Strutture.Codice_Struttura " &
                                        " WHERE Gestione_Biglietti.Data_Inizio=" & Data_SqlQ(Datarif) &
                                        " AND Gestione_Biglietti.Scaduta=0"
                                    'Filtro X Area
                                    If Codice_Area = "000" Then
                                        SQLRead = SQLRead & " AND (Anagrafica_Strutture.Codice_Area Is Null OR Anagrafica_Strutture.Codice_Area='')"
                                    Else
                                        SQLRead = SQLRead & " AND Anagrafica_Strutture.Codice_Area=" & CChrQ(Codice_Area)
                                    End If
                                    SQLRead = SQLRead & " AND (Anagrafica_Biglietti.Fascia_Ingresso>0) " &
                                        " GROUP BY Anagrafica_Biglietti.Fascia_Ingresso"
                                    rsQry = GetReaderFromSQL(SQLRead, Nothing, 30)
                                    If rsQry.HasRows = True Then
                                        Do While rsQry.Read
                                            ' Each slot's count is added to the Livello of the row
                                            ' whose CodiceN equals that slot. A slot with no
                                            ' matching Tipo 13 code changes no row.
                                            SQL = "UPDATE wTmp_Bloccati_SQL " &
                                " SET Livello=Livello+" & Num_SqlQ(rsQry("TotBiglietti")) &
                                " WHERE CodiceN=" & Num_SqlQ(rsQry("Fascia_Ingresso")) &
                                " AND ID_Sessione=" & ID_Sessione

                                            Call RunCommandFromSQL(SQL, Nothing, 30)
                                        Loop
                                    End If
                                    rsQry.Close()
                                    'Tutti i biglietti già venduti in carrello DA ricalcolare
                                    SQLRead = "SELECT Anagrafica_Biglietti.Fascia_Ingresso," &
                                        " Count(Bigliettazione_Carrello_Dett.ID) AS TotBiglietti " &
                                        " FROM Bigliettazione_Carrello INNER JOIN Bigliettazione_Carrello_Dett" &
                                        " ON Bigliettazione_Carrello.Codice_Vendita=Bigliettazione_Carrello_Dett.Codice_Vendita" &
                                        " INNER JOIN Anagrafica_Biglietti" &
                                        " ON Bigliettazione_Carrello_Dett.Codice_Acquisto=Anagrafica_Biglietti.Codice_Biglietto" &
                                        " INNER JOIN Anagrafica_Strutture" &
                                        " ON Anagrafica_Biglietti.Codice_Struttura=Anagrafica_Strutture.Codice_Struttura " &
                                        " WHERE Bigliettazione_Carrello.Stato=1" &
                                        " AND Bigliettazione_Carrello_Dett.Data_Validita=" & Data_SqlQ(Datarif)
                                    'Filtro X Area
                                    If Codice_Area = "000" Then
                                        SQLRead = SQLRead & " AND (Anagrafica_Strutture.Codice_Area Is Null OR Anagrafica_Strutture.Codice_Area='')"
                                    Else
                                        SQLRead = SQLRead & " AND Anagrafica_Strutture.Codice_Area=" & CChrQ(Codice_Area)
                                    End If
                                    SQLRead = SQLRead & " AND (Anagrafica_Biglietti.Fascia_Ingresso>0) " &
                                        " GROUP BY Anagrafica_Biglietti.Fascia_Ingresso"
                                    rsQry = GetReaderFromSQL(SQLRead, Nothing, 30)
                                    If rsQry.HasRows = True Then
                                        Do While rsQry.Read
                                            SQL = "UPDATE wTmp_Bloccati_SQL " &
                                " SET Livello=Livello+" & Num_SqlQ(rsQry("TotBiglietti")) &
                                " WHERE CodiceN=" & Num_SqlQ(rsQry("Fascia_Ingresso")) &
                                " AND ID_Sessione=" & ID_Sessione

                                            Call RunCommandFromSQL(SQL, Nothing, 30)
                                        Loop
                                    End If
                                    rsQry.Close()
                                    'Tutti i biglietti già venduti nella sessione corrente (escluso nelle currofferte) DA ricalcolare
                                    SQLRead = "SELECT wTmp_Bigliettazione_Carrello_SQL.Fascia_Ingresso," &
                                        " Count(wTmp_Bigliettazione_Carrello_SQL.IDk) AS TotBiglietti " &
                                        " FROM wTmp_Bigliettazione_Carrello_SQL " &
                                        " WHERE wTmp_Bigliettazione_Carrello_SQL.Tipo=1" &
                                        " AND wTmp_Bigliettazione_Carrello_SQL.Data_Validita=" & Data_SqlQ(Datarif)
                                    'Filtro X Area
                                    If Codice_Area = "000" Then
                                        SQLRead = SQLRead & " AND (wTmp_Bigliettazione_Carrello_SQL.Codice_Area Is Null OR wTmp_Bigliettazione_Carrello_SQL.Codice_Area='')"
                                    Else
                                        SQLRead = SQLRead & " AND wTmp_Bigliettazione_Carrello_SQL.Codice_Area=" & CChrQ(Codice_Area)
                                    End If
                                    SQLRead = SQLRead & " AND (wTmp_Bigliettazione_Carrello_SQL.Fascia_Ingresso>0) " &
                                        " GROUP BY wTmp_Bigliettazione_Carrello_SQL.Fascia_Ingresso"
                                    rsQry = GetReaderFromSQL(SQLRead, Nothing, 30)
                                    If rsQry.HasRows = True Then
                                        Do While rsQry.Read()
                                            SQL = "UPDATE wTmp_Bloccati_SQL " &
                                        " SET Livello=Livello+" & Num_SqlQ(rsQry("TotBiglietti")) &
                                        " WHERE CodiceN=" & Num_SqlQ(rsQry("Fascia_Ingresso")) &
                                        " AND ID_Sessione=" & ID_Sessione

                                            Call RunCommandFromSQL(SQL, Nothing, 30)
                                        Loop
                                    End If
                                    rsQry.Close()
                                    ' The largest per-slot Livello for this session becomes
                                    ' Gestione_Coda_Attesa. For example, slot 1 at 30 and slot 2
                                    ' at 45 give 45. ZeroSeNullo wraps the DMaxQ result.
                                    Gestione_Coda_Attesa = ZeroSeNullo(DMaxQ("Livello", "wTmp_Bloccati_SQL", StrTraceIDSessione))
                                End If
                            End If

                            ' With a maximum of 100, TotB of 100 passes because 100 - 100 - 0 is
                            ' 0. TotB of 101 gives -1 and fails. The message is returned to the
                            ' caller inside ERRMSG.
                            If (Max_Biglietti - TotB - Gestione_Coda_Attesa) < 0 Then
                                TuttoOK = 0
                                MsgErrore = "ATTENZIONE! La richiesta supera la disponibilità giornaliera dei biglietti selezionati. Operazione annullata."
                            End If
                        End If

                        ' The session's wTmp_Bloccati_SQL rows are deleted after every group.
                        ' Without this, the next group's INSERT would add a second row per code
                        ' and both rows would be incremented.
                        SQL = "DELETE FROM wTmp_Bloccati_SQL " & _
                        " WHERE ID_Sessione=" & ID_Sessione
                        Call RunCommandFromSQL(SQL, Nothing, 30)
                    Loop
                End If
                ' The grouped reader is closed once all groups are checked or the first failure
                ' ends the loop.
                mrsGlob.Close()
            End If

            ' When availability fails, the header inserted above is removed by client, sale code
            ' and Stato 1. Only the header row is deleted by this statement.
            If TuttoOK = 0 Then
                SQL = "DELETE FROM Bigliettazione_Carrello " & _
                " WHERE Codice_Cliente=" & CChrQ(Cliente) & _
                " AND Stato=1" & _
                " AND Codice_Vendita=" & CChrQ(Codice_Vendita)
                Call RunCommandFromSQL(SQL, Nothing, 30)
            End If

        Catch ex As Exception
            ' Any exception sets the failure state and logs the message. TuttoOK and MsgErrore set
            ' here are what the Finally block returns.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            Call WriteLog("Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
            Try
                ' Both readers are closed first so that the delete below can run on the shared
                ' connection.
                If mrsGlob IsNot Nothing AndAlso Not mrsGlob.IsClosed Then mrsGlob.Close()
                If rsQry IsNot Nothing AndAlso Not rsQry.IsClosed Then rsQry.Close()
                ' The header is removed only while the connection is still open. A failure here is
                ' only logged, and the reply is still built in Finally.
                If cnGlob.State = ConnectionState.Open Then
                    SQL = "DELETE FROM Bigliettazione_Carrello " & _
                    " WHERE Codice_Cliente=" & CChrQ(Cliente) & _
                    " AND Stato=1" & _
                    " AND Codice_Vendita=" & CChrQ(Codice_Vendita)
                    Call RunCommandFromSQL(SQL, Nothing, 30)
                End If
            Catch ex2 As Exception
                Call WriteLog("Funzione: " & NomeFunzione & " Messaggio errore: " & ex2.Message.ToString)
            End Try
        Finally
            ' The reply has the form
            ' <TRANSAZIONE><ESITO>1</ESITO><ERRMSG><![CDATA[]]></ERRMSG></TRANSAZIONE> on success.
            ' When MsgErrore is Nothing, the & operator gives an empty CDATA section.
            Registra_Transazione = "<TRANSAZIONE>" & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>" & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>" & "</TRANSAZIONE>"
            mrsGlob = Nothing
            rsQry = Nothing
            ' The shared connection is closed at the end of every call, so the next call reopens
            ' it at the start of the Try block.
            If cnGlob.State = ConnectionState.Open Then cnGlob.Close()
        End Try
    End Function

End Class
