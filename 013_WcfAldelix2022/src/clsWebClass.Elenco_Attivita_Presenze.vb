#Region "Import"
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports MimeKit
Imports MailKit
Imports System.Web.Script.Serialization
Imports System.Data.SqlClient
Imports WcfAldelix2022.modCommonFun
#End Region
Partial Public Class clsWebClass
    ''' <summary>
    ''' Returns one XML document for a staff code and a date: an ELENCO root with one ATTIVITA per
    ''' scheduled or booked entry, ordered by start time and description. ESITO (1 ok, 0 failed) and
    ''' ERRMSG follow the entries.
    ''' </summary>
    Public Function Elenco_Attivita_Presenze(ByRef Addetto As String, ByRef Datarif As String) As String
        ' Funzione only labels the log entry written in the Catch block, so a logged failure names
        ' the method it came from.
        Dim Funzione = "Elenco_Attivita_Presenze"
        ' Param collects the whole XML reply by string concatenation. ELENCO is opened before the
        ' Try and closed in Finally, so every path returns one root element whose last two
        ' children are ESITO and ERRMSG.
        Dim Param As String
        ' Struttura holds the room description of the entry being built. It is set to Nothing
        ' before each entry's room lookup, so a room found for an earlier row never appears on a
        ' later one.
        Dim Struttura As Object
        ' Presenze is the attendance figure of the current entry. It is the sum of one count
        ' query, or of two for a Tipo 1 entry with APrenotazione 0, and it is written to PRESENZE.
        Dim Presenze As Object
        ' rec__tmp serves two queries in turn, first the settings row and then the main UNION. It
        ' is closed between them so the variable can be reused for the second reader.
        Dim rec__tmp As SqlDataReader
        ' rec1__tmp is opened and closed many times within each iteration, for the name, room and
        ' attendance lookups, while rec__tmp still sits on the current main row. Each inner reader
        ' is closed before the next one is assigned to it.
        Dim rec1__tmp As SqlDataReader
        ' Because the root is opened before the Try, even a failure while opening the connection
        ' yields an ELENCO element with ESITO 0 rather than a bare fragment.
        Param = "<ELENCO>"
        Try
            ' ch_tmp takes AnticipoPren from the settings table and serves as the fallback
            ' tolerance for entries whose own Tolleranza is 0. If the settings table returns no
            ' rows, it stays Nothing.
            Dim ch_tmp As Object
            ' cnGlob is not declared in this method, so it may already be open from elsewhere. The
            ' connection string is assigned and Open is called only when the state is not Open.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                ' Every later reader in this method runs on this connection, which the Finally
                ' block closes again.
                cnGlob.Open()
            End If
            ' Monday counts as 1 and Sunday as 7, to match GiornoSettimana; for example, a
            ' Wednesday gives 3. CDate parses Datarif with the current culture, and a date it
            ' cannot read ends in the Catch.
            Dim Giorno = Weekday(CDate(Datarif), FirstDayOfWeek.Monday)

            ' MsgErrore is not declared in this method, so it keeps its value between calls.
            ' Clearing it here keeps a message from an earlier call out of this reply's ERRMSG.
            MsgErrore = Nothing
            ' TuttoOK starts at 1 and is set to 0 only by an unknown prefix or an exception.
            TuttoOK = 1

            ' The three names set in the Select Case are joined into the SQL text as table and
            ' column identifiers, not passed as values, so each one has to match the schema
            ' exactly.
            Dim Tipo As String, TipoAgenda As String, AgendaTable As String, CodAddetto As String, AddettoTable As String
            ' The two-letter prefix of the staff code picks the agenda table, its code column and
            ' the registry table that are spliced into the SQL. An unknown prefix leaves these
            ' unset and clears TuttoOK.
            Select Case Strings.Left(Addetto, 2)
                ' For example, a code such as "IS0012" makes every part of the main query read
                ' Agenda_Istruttore, joined to Anagrafica_Istruttori on Codice_Istruttore. A code
                ' shorter than two characters cannot match any case and ends in Case Else.
                Case "IS"
                    Tipo = "2"
                    ' CodAddetto names a column that exists under the same name in both the agenda
                    ' table and the registry table, because the join compares
                    ' TipoAgenda.CodAddetto with AddettoTable.CodAddetto.
                    CodAddetto = "Codice_Istruttore"
                    TipoAgenda = "Agenda_Istruttore"
                    AddettoTable = "Anagrafica_Istruttori"
                ' Each case sets all three names together. A case that set only some of them would
                ' leave an identifier unset in a query that joins all three.
                Case "ME"
                    Tipo = "3"
                    CodAddetto = "Codice_Medico"
                    TipoAgenda = "Agenda_Medico"
                    AddettoTable = "Anagrafica_Medici"
                ' Whatever the requested prefix, the name lookup later searches
                ' Agenda_Fisioterapista as one of its four agendas.
                Case "FI"
                    Tipo = "4"
                    CodAddetto = "Codice_Fisioterapista"
                    TipoAgenda = "Agenda_Fisioterapista"
                    AddettoTable = "Anagrafica_Fisioterapisti"
                ' The later name lookup searches the agendas in a fixed order of its own, which
                ' does not follow the order of these cases.
                Case "ET"
                    Tipo = "5"
                    CodAddetto = "Codice_Estetista"
                    TipoAgenda = "Agenda_Estetista"
                    AddettoTable = "Anagrafica_Estetisti"
                ' With an unknown prefix the settings query still runs, the activity query is
                ' skipped, and the reply is an ELENCO with no ATTIVITA, ESITO 0 and this message.
                Case Else
                    MsgErrore = "Funzionalità non disponibile."
                    TuttoOK = 0
            End Select

            ' SQL is reused for every query in the method. Each plain assignment replaces the
            ' earlier text, while the area branch builds the main query in several appended
            ' pieces.
            Dim SQL As String
            SQL = "SELECT AnticipoPren " _
                & " FROM Impostazioni_Funzionamento"
            ' Every reader in this method comes from GetReaderFromSQL, called with Nothing and 30
            ' as its last two arguments.
            rec__tmp = GetReaderFromSQL(SQL, Nothing, 30)
            ' Only the first row is read, because Exit Do leaves the loop after one Read. If the
            ' settings table held several rows, the first one returned would set ch_tmp.
            If rec__tmp.HasRows Then
                Do While rec__tmp.Read()
                    ' ch_tmp stays an Object, so whatever type the column holds is kept as it is
                    ' until it replaces a zero Tolleranza.
                    ch_tmp = rec__tmp("AnticipoPren")
                    Exit Do
                Loop
            End If
            ' Closing here frees rec__tmp for the main activity query opened further down.
            rec__tmp.Close()

            ' The query is skipped for an unknown prefix, so the table names left unset above are
            ' never concatenated.
            If TuttoOK Then
                ' If the staff member has no rows in Personale_Aree, only entries in their own
                ' agenda are listed. If they do have areas, activities of those areas are listed
                ' too, including ones with no agenda row.
                If DCountQ("*", "Personale_Aree", "Codice_Personale=" & CChrQ(Addetto), 0) = 0 Then
                    ' There are five UNION parts, each tagged by its literal Tipo: 1 is course
                    ' timetable slots (agenda Tipologia 2), 2 is service timetable slots
                    ' (Tipologia 3), 3 is booked courses with APrenotazione -1, 4 is booked
                    ' services and 5 is booked structures. Every part must keep the same nine
                    ' columns in the same order. ORDER BY relies on the DaOre and Descrizione
                    ' aliases. Agenda rows with Sostituto other than 0 are left out.
                    SQL = "SELECT DISTINCT 1 AS Tipo, Orario_Istruttori_Corsi.Codice_Corso AS Codice, Orario_Istruttori_Corsi.ID, Anagrafica_Corsi.Descrizione AS Descrizione, Anagrafica_Corsi.APrenotazione, Anagrafica_Corsi.Tolleranza, Orario_Istruttori_Corsi.DaOre AS DaOre, Orario_Istruttori_Corsi.AOre, " & AddettoTable & ".Cognome+' '+" & AddettoTable & ".Nome AS Addetto " _
                    & " FROM Orario_Istruttori_Corsi INNER JOIN Anagrafica_Corsi ON Orario_Istruttori_Corsi.Codice_Corso=Anagrafica_Corsi.Codice_Corso INNER JOIN " & TipoAgenda & " ON Orario_Istruttori_Corsi.ID=" & TipoAgenda & ".IDProv INNER JOIN " & AddettoTable & " ON " & TipoAgenda & "." & CodAddetto & "=" & AddettoTable & "." & CodAddetto _
                    & " WHERE Anagrafica_Corsi.APrenotazione In (-1,0,1) AND Orario_Istruttori_Corsi.GiornoSettimana=" & Giorno _
                    & " AND Orario_Istruttori_Corsi.DaData<=" & Data_SqlQ(Datarif) & " AND Orario_Istruttori_Corsi.AData>=" & Data_SqlQ(Datarif) _
                    & " AND " & TipoAgenda & "." & CodAddetto & "=" & CChrQ(Addetto) _
                    & " AND " & TipoAgenda & ".Tipologia=2 AND " & TipoAgenda & ".Sostituto=0 AND " & TipoAgenda & ".Data_Appuntamento=" & Data_SqlQ(Datarif) _
                        & " UNION SELECT DISTINCT 2 AS Tipo, Orario_Servizi.Codice_Servizio AS Codice, Orario_Servizi.ID, Anagrafica_Servizi.Descrizione AS Descrizione, -1 AS APrenotazione, Anagrafica_Servizi.Tolleranza, Orario_Servizi.DaOre AS DaOre, Orario_Servizi.AOre, " & AddettoTable & ".Cognome+' '+" & AddettoTable & ".Nome AS Addetto " _
                        & " FROM Orario_Servizi INNER JOIN Anagrafica_Servizi ON Orario_Servizi.Codice_Servizio=Anagrafica_Servizi.Codice_Servizio INNER JOIN " & TipoAgenda & " ON Orario_Servizi.ID=" & TipoAgenda & ".IDProv INNER JOIN " & AddettoTable & " ON " & TipoAgenda & "." & CodAddetto & "=" & AddettoTable & "." & CodAddetto _
                        & " WHERE Orario_Servizi.GiornoSettimana=" & Giorno _
                        & " AND Orario_Servizi.DaData<=" & Data_SqlQ(Datarif) & " AND Orario_Servizi.AData>=" & Data_SqlQ(Datarif) _
                        & " AND " & TipoAgenda & "." & CodAddetto & "=" & CChrQ(Addetto) _
                        & " AND " & TipoAgenda & ".Tipologia=3 AND " & TipoAgenda & ".Sostituto=0 AND " & TipoAgenda & ".Data_Appuntamento=" & Data_SqlQ(Datarif) _
                        & " UNION SELECT DISTINCT 3 AS Tipo, Gestione_Prenotazioni.Codice2 AS Codice, Gestione_Prenotazioni.ID, Anagrafica_Corsi.Descrizione AS Descrizione, -1 AS APrenotazione, Anagrafica_Corsi.Tolleranza, Gestione_Prenotazioni.DaOre AS DaOre, Gestione_Prenotazioni.AOre, " & AddettoTable & ".Cognome+' '+" & AddettoTable & ".Nome AS Addetto " _
                        & " FROM Gestione_Prenotazioni INNER JOIN " & TipoAgenda & " ON Gestione_Prenotazioni.ID=" & TipoAgenda & ".ID_PivotPrenotazione INNER JOIN Anagrafica_Corsi ON Gestione_Prenotazioni.Codice2=Anagrafica_Corsi.Codice_Corso INNER JOIN " & AddettoTable & " ON " & TipoAgenda & "." & CodAddetto & "=" & AddettoTable & "." & CodAddetto _
                        & " WHERE Anagrafica_Corsi.APrenotazione=-1 AND Gestione_Prenotazioni.Data_Prenotazione=" & Data_SqlQ(Datarif) _
                        & " AND " & TipoAgenda & "." & CodAddetto & "=" & CChrQ(Addetto) _
                        & " AND " & TipoAgenda & ".Sostituto=0 " _
                        & " UNION SELECT DISTINCT 4 AS Tipo, Gestione_Prenotazioni.Codice2 AS Codice, Gestione_Prenotazioni.ID, Anagrafica_Servizi.Descrizione AS Descrizione, -1 AS APrenotazione, Anagrafica_Servizi.Tolleranza, Gestione_Prenotazioni.DaOre AS DaOre, Gestione_Prenotazioni.AOre, " & AddettoTable & ".Cognome+' '+" & AddettoTable & ".Nome AS Addetto " _
                        & " FROM Gestione_Prenotazioni INNER JOIN " & TipoAgenda & " ON Gestione_Prenotazioni.ID=" & TipoAgenda & ".ID_PivotPrenotazione INNER JOIN Anagrafica_Servizi ON Gestione_Prenotazioni.Codice2=Anagrafica_Servizi.Codice_Servizio INNER JOIN " & AddettoTable & " ON " & TipoAgenda & "." & CodAddetto & "=" & AddettoTable & "." & CodAddetto _
                        & " WHERE Gestione_Prenotazioni.Data_Prenotazione=" & Data_SqlQ(Datarif) _
                        & " AND " & TipoAgenda & "." & CodAddetto & "=" & CChrQ(Addetto) _
                        & " AND " & TipoAgenda & ".Sostituto=0 " _
                        & " UNION SELECT DISTINCT 5 AS Tipo, Gestione_Prenotazioni.Codice2 AS Codice, Gestione_Prenotazioni.ID, Anagrafica_Strutture.Descrizione AS Descrizione, Anagrafica_Strutture.APrenotazione, Anagrafica_Strutture.Tolleranza, Gestione_Prenotazioni.DaOre AS DaOre, Gestione_Prenotazioni.AOre, " & AddettoTable & ".Cognome+' '+" & AddettoTable & ".Nome AS Addetto " _
                        & " FROM Gestione_Prenotazioni INNER JOIN " & TipoAgenda & " ON Gestione_Prenotazioni.ID=" & TipoAgenda & ".ID_PivotPrenotazione INNER JOIN Anagrafica_Strutture ON Gestione_Prenotazioni.Codice2=Anagrafica_Strutture.Codice_Struttura INNER JOIN " & AddettoTable & " ON " & TipoAgenda & "." & CodAddetto & "=" & AddettoTable & "." & CodAddetto _
                        & " WHERE Gestione_Prenotazioni.Data_Prenotazione=" & Data_SqlQ(Datarif) _
                        & " AND " & TipoAgenda & "." & CodAddetto & "=" & CChrQ(Addetto) _
                        & " AND " & TipoAgenda & ".Sostituto=0 " _
                        & " ORDER BY DaOre, Descrizione"
                Else
                    ' Course slots in the staff member's areas that have no agenda row on the date
                    ' come back with an empty Addetto. The name is filled by the lookup in the reading loop.
                    SQL = "SELECT DISTINCT 1 AS Tipo, Orario_Istruttori_Corsi.Codice_Corso AS Codice, Orario_Istruttori_Corsi.ID, Anagrafica_Corsi.Descrizione AS Descrizione, Anagrafica_Corsi.APrenotazione, Anagrafica_Corsi.Tolleranza, Orario_Istruttori_Corsi.DaOre AS DaOre, Orario_Istruttori_Corsi.AOre, '' AS Addetto " _
                    & " FROM Orario_Istruttori_Corsi INNER JOIN Anagrafica_Corsi ON Orario_Istruttori_Corsi.Codice_Corso=Anagrafica_Corsi.Codice_Corso LEFT JOIN " & TipoAgenda & " ON Orario_Istruttori_Corsi.ID=" & TipoAgenda & ".IDProv AND " & TipoAgenda & ".Data_Appuntamento=" & Data_SqlQ(Datarif) & " " _
                    & " WHERE Anagrafica_Corsi.APrenotazione In (-1,0,1) AND Anagrafica_Corsi.Codice_Area In (SELECT Codice_Area FROM Personale_Aree WHERE Codice_Personale=" & CChrQ(Addetto) & ") AND Orario_Istruttori_Corsi.GiornoSettimana=" & Giorno _
                    & " AND Orario_Istruttori_Corsi.DaData<=" & Data_SqlQ(Datarif) & " AND Orario_Istruttori_Corsi.AData>=" & Data_SqlQ(Datarif) _
                    & " AND " & TipoAgenda & ".IDProv Is Null "
                    ' Course slots with an agenda row on the date are listed with the assigned
                    ' person's name. A row qualifies if its area matches or if the agenda row
                    ' belongs to this staff member.
                    SQL = SQL _
                        & " UNION SELECT DISTINCT 1 AS Tipo, Orario_Istruttori_Corsi.Codice_Corso AS Codice, Orario_Istruttori_Corsi.ID, Anagrafica_Corsi.Descrizione AS Descrizione, Anagrafica_Corsi.APrenotazione, Anagrafica_Corsi.Tolleranza, Orario_Istruttori_Corsi.DaOre AS DaOre, Orario_Istruttori_Corsi.AOre, " & AddettoTable & ".Cognome+' '+" & AddettoTable & ".Nome AS Addetto " _
                        & " FROM Orario_Istruttori_Corsi INNER JOIN Anagrafica_Corsi ON Orario_Istruttori_Corsi.Codice_Corso=Anagrafica_Corsi.Codice_Corso INNER JOIN " & TipoAgenda & " ON Orario_Istruttori_Corsi.ID=" & TipoAgenda & ".IDProv INNER JOIN " & AddettoTable & " ON " & TipoAgenda & "." & CodAddetto & "=" & AddettoTable & "." & CodAddetto _
                        & " WHERE Anagrafica_Corsi.APrenotazione In (-1,0,1) AND (Anagrafica_Corsi.Codice_Area In (SELECT Codice_Area FROM Personale_Aree WHERE Codice_Personale=" & CChrQ(Addetto) & ") OR " & TipoAgenda & "." & CodAddetto & "=" & CChrQ(Addetto) & ") AND Orario_Istruttori_Corsi.GiornoSettimana=" & Giorno _
                        & " AND Orario_Istruttori_Corsi.DaData<=" & Data_SqlQ(Datarif) & " AND Orario_Istruttori_Corsi.AData>=" & Data_SqlQ(Datarif) _
                        & " AND " & TipoAgenda & ".Tipologia=2 AND " & TipoAgenda & ".Sostituto=0 AND " & TipoAgenda & ".Data_Appuntamento=" & Data_SqlQ(Datarif) _
                        & " UNION SELECT DISTINCT 2 AS Tipo, Orario_Servizi.Codice_Servizio AS Codice, Orario_Servizi.ID, Anagrafica_Servizi.Descrizione AS Descrizione, -1 AS APrenotazione, Anagrafica_Servizi.Tolleranza, Orario_Servizi.DaOre AS DaOre, Orario_Servizi.AOre, '' AS Addetto " _
                        & " FROM Orario_Servizi INNER JOIN Anagrafica_Servizi ON Orario_Servizi.Codice_Servizio=Anagrafica_Servizi.Codice_Servizio LEFT JOIN " & TipoAgenda & " ON Orario_Servizi.ID=" & TipoAgenda & ".IDProv AND " & TipoAgenda & ".Data_Appuntamento=" & Data_SqlQ(Datarif) & " " _
                        & " WHERE Anagrafica_Servizi.Codice_Area In (SELECT Codice_Area FROM Personale_Aree WHERE Codice_Personale=" & CChrQ(Addetto) & ") AND Orario_Servizi.GiornoSettimana=" & Giorno _
                        & " AND Orario_Servizi.DaData<=" & Data_SqlQ(Datarif) & " AND Orario_Servizi.AData>=" & Data_SqlQ(Datarif) _
                        & " AND " & TipoAgenda & ".IDProv Is Null "
                    ' This repeats the same split for services, then adds the bookings. Structure
                    ' bookings (Tipo 5) here match on area only, with no agenda join, so their
                    ' name is also looked up later.
                    SQL = SQL _
                        & " UNION SELECT DISTINCT 2 AS Tipo, Orario_Servizi.Codice_Servizio AS Codice, Orario_Servizi.ID, Anagrafica_Servizi.Descrizione AS Descrizione, -1 AS APrenotazione, Anagrafica_Servizi.Tolleranza, Orario_Servizi.DaOre AS DaOre, Orario_Servizi.AOre, " & AddettoTable & ".Cognome+' '+" & AddettoTable & ".Nome AS Addetto " _
                        & " FROM Orario_Servizi INNER JOIN Anagrafica_Servizi ON Orario_Servizi.Codice_Servizio=Anagrafica_Servizi.Codice_Servizio INNER JOIN " & TipoAgenda & " ON Orario_Servizi.ID=" & TipoAgenda & ".IDProv INNER JOIN " & AddettoTable & " ON " & TipoAgenda & "." & CodAddetto & "=" & AddettoTable & "." & CodAddetto _
                        & " WHERE (Anagrafica_Servizi.Codice_Area In (SELECT Codice_Area FROM Personale_Aree WHERE Codice_Personale=" & CChrQ(Addetto) & ") OR " & TipoAgenda & "." & CodAddetto & "=" & CChrQ(Addetto) & ") AND Orario_Servizi.GiornoSettimana=" & Giorno _
                        & " AND Orario_Servizi.DaData<=" & Data_SqlQ(Datarif) & " AND Orario_Servizi.AData>=" & Data_SqlQ(Datarif) _
                        & " AND " & TipoAgenda & ".Tipologia=3 AND " & TipoAgenda & ".Sostituto=0 AND " & TipoAgenda & ".Data_Appuntamento=" & Data_SqlQ(Datarif) _
                        & " UNION SELECT DISTINCT 3 AS Tipo, Gestione_Prenotazioni.Codice2 AS Codice, Gestione_Prenotazioni.ID, Anagrafica_Corsi.Descrizione AS Descrizione, -1 AS APrenotazione, Anagrafica_Corsi.Tolleranza, Gestione_Prenotazioni.DaOre AS DaOre, Gestione_Prenotazioni.AOre, " & AddettoTable & ".Cognome+' '+" & AddettoTable & ".Nome AS Addetto " _
                        & " FROM Gestione_Prenotazioni INNER JOIN Anagrafica_Corsi ON Gestione_Prenotazioni.Codice2=Anagrafica_Corsi.Codice_Corso INNER JOIN " & TipoAgenda & " ON Gestione_Prenotazioni.ID=" & TipoAgenda & ".ID_PivotPrenotazione INNER JOIN " & AddettoTable & " ON " & TipoAgenda & "." & CodAddetto & "=" & AddettoTable & "." & CodAddetto _
                        & " WHERE (Anagrafica_Corsi.Codice_Area In (SELECT Codice_Area FROM Personale_Aree WHERE Codice_Personale=" & CChrQ(Addetto) & ") OR " & TipoAgenda & "." & CodAddetto & "=" & CChrQ(Addetto) & ") AND Anagrafica_Corsi.APrenotazione=-1 AND Gestione_Prenotazioni.Data_Prenotazione=" & Data_SqlQ(Datarif) _
                        & " AND " & TipoAgenda & ".Sostituto=0 " _
                        & " UNION SELECT DISTINCT 4 AS Tipo, Gestione_Prenotazioni.Codice2 AS Codice, Gestione_Prenotazioni.ID, Anagrafica_Servizi.Descrizione AS Descrizione, -1 AS APrenotazione, Anagrafica_Servizi.Tolleranza, Gestione_Prenotazioni.DaOre AS DaOre, Gestione_Prenotazioni.AOre, " & AddettoTable & ".Cognome+' '+" & AddettoTable & ".Nome AS Addetto " _
                        & " FROM Gestione_Prenotazioni INNER JOIN Anagrafica_Servizi ON Gestione_Prenotazioni.Codice2=Anagrafica_Servizi.Codice_Servizio INNER JOIN " & TipoAgenda & " ON Gestione_Prenotazioni.ID=" & TipoAgenda & ".ID_PivotPrenotazione INNER JOIN " & AddettoTable & " ON " & TipoAgenda & "." & CodAddetto & "=" & AddettoTable & "." & CodAddetto _
                        & " WHERE (Anagrafica_Servizi.Codice_Area In (SELECT Codice_Area FROM Personale_Aree WHERE Codice_Personale=" & CChrQ(Addetto) & ") OR " & TipoAgenda & "." & CodAddetto & "=" & CChrQ(Addetto) & ") AND Gestione_Prenotazioni.Data_Prenotazione=" & Data_SqlQ(Datarif) _
                        & " AND " & TipoAgenda & ".Sostituto=0 " _
                        & " UNION SELECT DISTINCT 5 AS Tipo, Gestione_Prenotazioni.Codice2 AS Codice, Gestione_Prenotazioni.ID, Anagrafica_Strutture.Descrizione AS Descrizione, -1 AS APrenotazione, Anagrafica_Strutture.Tolleranza, Gestione_Prenotazioni.DaOre AS DaOre, Gestione_Prenotazioni.AOre, '' AS Addetto " _
                        & " FROM Gestione_Prenotazioni INNER JOIN Anagrafica_Strutture ON Gestione_Prenotazioni.Codice2=Anagrafica_Strutture.Codice_Struttura " _
                        & " WHERE Anagrafica_Strutture.Codice_Area In (SELECT Codice_Area FROM Personale_Aree WHERE Codice_Personale=" & CChrQ(Addetto) & ") AND Anagrafica_Strutture.APrenotazione=-1 AND Gestione_Prenotazioni.Data_Prenotazione=" & Data_SqlQ(Datarif) _
                        & " ORDER BY DaOre, Descrizione"
                End If

                'ATTIVITA PRENOTATE
                rec__tmp = GetReaderFromSQL(SQL, Nothing, 30)
                ' An empty result adds no ATTIVITA, leaving ELENCO with only ESITO and ERRMSG.
                If rec__tmp.HasRows Then
                    ' The rows arrive already sorted by DaOre and then Descrizione, so the
                    ' ATTIVITA elements come out in that order. For each row, the name, room and
                    ' attendance lookups finish before its element is appended.
                    Do While rec__tmp.Read()
                        ' VerAddetto acts as a found flag for the name chain. It is 0 until one
                        ' agenda query returns a row and then 1, which skips the remaining
                        ' agendas.
                        Dim VerAddetto As Integer
                        ' Tipo now carries the row's literal 1 to 5 from the UNION, replacing the
                        ' value set from the prefix.
                        Tipo = rec__tmp("Tipo")
                        ' Codice is Codice_Corso, Codice_Servizio or
                        ' Gestione_Prenotazioni.Codice2, depending on the UNION part. It is
                        ' matched against Codice2 in the agenda lookups and against the course,
                        ' service or booking code in the attendance counts.
                        Dim Codice As Object = rec__tmp("Codice")
                        ' Descrizione comes from the course, service or structure registry of the
                        ' row's part, and it is also the second sort key of the main query.
                        Dim Descrizione As Object = rec__tmp("Descrizione")
                        ' The ID is kept as a string and spliced unquoted into the room and
                        ' attendance queries as a number.
                        Dim ID As String = rec__tmp("ID")
                        ' The query forces APrenotazione to -1 for Tipo 2, 3 and 4, and for Tipo 5
                        ' in the area branch. Tipo 1 carries the course's own value of -1, 0 or 1.
                        ' Only Tipo 1 uses it to choose how attendance is counted, and every entry
                        ' echoes it in TIPOPREN.
                        Dim APrenotazione As Object = rec__tmp("APrenotazione")
                        ' Times are written in 24-hour form, so 2:05 pm becomes "14:05".
                        Dim DaOre As String = Format(rec__tmp("DaOre"), "HH:mm")
                        ' The end time uses the same pattern, so an end at 6 pm is written as
                        ' "18:00".
                        Dim AOre As String = Format(rec__tmp("AOre"), "HH:mm")
                        ' From here on, Addetto holds the row's display name, not the requested
                        ' staff code. The SQL text already built keeps the code. Being ByRef, the
                        ' caller's variable ends with the last row's name.
                        Addetto = rec__tmp("Addetto")
                        ' Rows from the area parts of the query carry an empty name. The staff
                        ' member is looked up in four agendas in a fixed order: instructor,
                        ' physiotherapist, beautician, doctor. The first hit wins, and if none
                        ' matches the name stays empty.
                        If Nullo_Vuoto(Addetto) Then
                            ' The flag is cleared before each chain because VerAddetto is declared
                            ' inside the loop body without an initializer. Visual Basic keeps such
                            ' a local's value from the previous iteration.
                            VerAddetto = 0
                            ' Tipo is a String holding the part number, for example "3", and it is
                            ' compared with the numeric cases by conversion. Both branches run the
                            ' same four agenda queries and differ only in the agenda column the
                            ' row's ID is matched against.
                            Select Case Tipo
                                ' Timetable rows (Tipo 1 and 2) link to an agenda through IDProv,
                                ' the timetable ID, together with the date and the activity code.
                                Case 1, 2
                                    ' The first query searches the instructor agenda for a row on
                                    ' the date whose Codice2 equals the entry code, whose IDProv
                                    ' equals the entry ID and whose Sostituto is 0. The join to
                                    ' the instructor registry supplies the display name.
                                    SQL = "SELECT TOP 1 Anagrafica_Istruttori.Cognome+' '+Anagrafica_Istruttori.Nome AS Addetto " _
                                        & " FROM Agenda_Istruttore INNER JOIN Anagrafica_Istruttori ON Agenda_Istruttore.Codice_Istruttore=Anagrafica_Istruttori.Codice_Istruttore " _
                                        & " WHERE Agenda_Istruttore.Data_Appuntamento=" & Data_SqlQ(Datarif) _
                                        & " AND Agenda_Istruttore.Codice2=" & CChrQ(Codice) _
                                        & " AND Agenda_Istruttore.IDProv=" & Num_SqlQ(rec__tmp("ID")) _
                                        & " AND Agenda_Istruttore.Sostituto=0"
                                    rec1__tmp = GetReaderFromSQL(SQL, Nothing, 30)
                                    ' TOP 1 together with Exit Do means at most one name is read.
                                    If rec1__tmp.HasRows Then
                                        ' TOP 1 returns one row without an ORDER BY, so if several
                                        ' agenda rows qualify, it is not defined which name is
                                        ' taken.
                                        Do While rec1__tmp.Read()
                                            VerAddetto = 1
                                            ' The found name overwrites the empty Addetto and is
                                            ' later written to ADDETTO.
                                            Addetto = rec1__tmp("Addetto")
                                            Exit Do
                                        Loop
                                    End If
                                    ' The reader is closed before the next agenda query assigns a
                                    ' new reader to rec1__tmp.
                                    rec1__tmp.Close()
                                    ' This runs only when the previous agenda gave no match.
                                    If VerAddetto = 0 Then
                                        ' The physiotherapist agenda is tried second, with the
                                        ' same date, code, IDProv and Sostituto conditions.
                                        SQL = "SELECT TOP 1 Anagrafica_Fisioterapisti.Cognome+' '+Anagrafica_Fisioterapisti.Nome AS Addetto " _
                                            & " FROM Agenda_Fisioterapista INNER JOIN Anagrafica_Fisioterapisti ON Agenda_Fisioterapista.Codice_Fisioterapista=Anagrafica_Fisioterapisti.Codice_Fisioterapista " _
                                            & " WHERE Agenda_Fisioterapista.Data_Appuntamento=" & Data_SqlQ(Datarif) _
                                            & " AND Agenda_Fisioterapista.Codice2=" & CChrQ(Codice) _
                                            & " AND Agenda_Fisioterapista.IDProv=" & Num_SqlQ(rec__tmp("ID")) _
                                            & " AND Agenda_Fisioterapista.Sostituto=0"
                                        ' This query runs only when the instructor agenda gave no
                                        ' row for this entry.
                                        rec1__tmp = GetReaderFromSQL(SQL, Nothing, 30)
                                        If rec1__tmp.HasRows Then
                                            Do While rec1__tmp.Read()
                                                VerAddetto = 1
                                                Addetto = rec1__tmp("Addetto")
                                                Exit Do
                                            Loop
                                        End If
                                        rec1__tmp.Close()
                                    End If
                                    If VerAddetto = 0 Then
                                        ' The beautician agenda is tried third, under the same
                                        ' conditions.
                                        SQL = "SELECT TOP 1 Anagrafica_Estetisti.Cognome+' '+Anagrafica_Estetisti.Nome AS Addetto " _
                                            & " FROM Agenda_Estetista INNER JOIN Anagrafica_Estetisti ON Agenda_Estetista.Codice_Estetista=Anagrafica_Estetisti.Codice_Estetista " _
                                            & " WHERE Agenda_Estetista.Data_Appuntamento=" & Data_SqlQ(Datarif) _
                                            & " AND Agenda_Estetista.Codice2=" & CChrQ(Codice) _
                                            & " AND Agenda_Estetista.IDProv=" & Num_SqlQ(rec__tmp("ID")) _
                                            & " AND Agenda_Estetista.Sostituto=0"
                                        ' If this finds a row, VerAddetto becomes 1 and the doctor
                                        ' agenda is not queried.
                                        rec1__tmp = GetReaderFromSQL(SQL, Nothing, 30)
                                        If rec1__tmp.HasRows Then
                                            Do While rec1__tmp.Read()
                                                VerAddetto = 1
                                                Addetto = rec1__tmp("Addetto")
                                                Exit Do
                                            Loop
                                        End If
                                        rec1__tmp.Close()
                                    End If
                                    If VerAddetto = 0 Then
                                        ' The doctor agenda is tried last. If it also returns no
                                        ' row, Addetto keeps the empty value from the main query,
                                        ' and ADDETTO is written from it through
                                        ' StringaZeroSeNullo.
                                        SQL = "SELECT TOP 1 Anagrafica_Medici.Cognome+' '+Anagrafica_Medici.Nome AS Addetto " _
                                            & " FROM Agenda_Medico INNER JOIN Anagrafica_Medici ON Agenda_Medico.Codice_Medico=Anagrafica_Medici.Codice_Medico " _
                                            & " WHERE Agenda_Medico.Data_Appuntamento=" & Data_SqlQ(Datarif) _
                                            & " AND Agenda_Medico.Codice2=" & CChrQ(Codice) _
                                            & " AND Agenda_Medico.IDProv=" & Num_SqlQ(rec__tmp("ID")) _
                                            & " AND Agenda_Medico.Sostituto=0"
                                        ' This reader is the last one opened in the timetable
                                        ' branch of the name chain.
                                        rec1__tmp = GetReaderFromSQL(SQL, Nothing, 30)
                                        If rec1__tmp.HasRows Then
                                            Do While rec1__tmp.Read()
                                                VerAddetto = 1
                                                Addetto = rec1__tmp("Addetto")
                                                Exit Do
                                            Loop
                                        End If
                                        rec1__tmp.Close()
                                    End If
                                ' Booking rows (Tipo 3 to 5) link to an agenda through
                                ' ID_PivotPrenotazione, the booking ID, instead of IDProv.
                                Case 3, 4, 5
                                    ' For bookings the chain is the same, except that the row's
                                    ' booking ID is matched against ID_PivotPrenotazione. For
                                    ' example, if a structure booking has an agenda row in
                                    ' Agenda_Fisioterapista but none in Agenda_Istruttore, it
                                    ' receives the physiotherapist's name, and the beautician and
                                    ' doctor agendas are never queried.
                                    SQL = "SELECT TOP 1 Anagrafica_Istruttori.Cognome+' '+Anagrafica_Istruttori.Nome AS Addetto " _
                                        & " FROM Agenda_Istruttore INNER JOIN Anagrafica_Istruttori ON Agenda_Istruttore.Codice_Istruttore=Anagrafica_Istruttori.Codice_Istruttore " _
                                        & " WHERE Agenda_Istruttore.Data_Appuntamento=" & Data_SqlQ(Datarif) _
                                        & " AND Agenda_Istruttore.Codice2=" & CChrQ(Codice) _
                                        & " AND Agenda_Istruttore.ID_PivotPrenotazione=" & Num_SqlQ(rec__tmp("ID")) _
                                        & " AND Agenda_Istruttore.Sostituto=0"
                                    ' This query runs for Tipo 5 rows from the area branch, which
                                    ' carry an empty name. It also runs for any other booking row
                                    ' whose joined name came back null or empty, whichever
                                    ' Nullo_Vuoto treats as missing.
                                    rec1__tmp = GetReaderFromSQL(SQL, Nothing, 30)
                                    If rec1__tmp.HasRows Then
                                        Do While rec1__tmp.Read()
                                            VerAddetto = 1
                                            Addetto = rec1__tmp("Addetto")
                                            Exit Do
                                        Loop
                                    End If
                                    rec1__tmp.Close()
                                    ' This query runs only if the instructor agenda had no row for
                                    ' this booking.
                                    If VerAddetto = 0 Then
                                        SQL = "SELECT TOP 1 Anagrafica_Fisioterapisti.Cognome+' '+Anagrafica_Fisioterapisti.Nome AS Addetto " _
                                            & " FROM Agenda_Fisioterapista INNER JOIN Anagrafica_Fisioterapisti ON Agenda_Fisioterapista.Codice_Fisioterapista=Anagrafica_Fisioterapisti.Codice_Fisioterapista " _
                                            & " WHERE Agenda_Fisioterapista.Data_Appuntamento=" & Data_SqlQ(Datarif) _
                                            & " AND Agenda_Fisioterapista.Codice2=" & CChrQ(Codice) _
                                            & " AND Agenda_Fisioterapista.ID_PivotPrenotazione=" & Num_SqlQ(rec__tmp("ID")) _
                                            & " AND Agenda_Fisioterapista.Sostituto=0"
                                        ' At most one row is read, and reading it ends the chain
                                        ' for this entry.
                                        rec1__tmp = GetReaderFromSQL(SQL, Nothing, 30)
                                        If rec1__tmp.HasRows Then
                                            Do While rec1__tmp.Read()
                                                VerAddetto = 1
                                                Addetto = rec1__tmp("Addetto")
                                                Exit Do
                                            Loop
                                        End If
                                        rec1__tmp.Close()
                                    End If
                                    ' The beautician agenda is tried next, still matching on
                                    ' ID_PivotPrenotazione.
                                    If VerAddetto = 0 Then
                                        SQL = "SELECT TOP 1 Anagrafica_Estetisti.Cognome+' '+Anagrafica_Estetisti.Nome AS Addetto " _
                                            & " FROM Agenda_Estetista INNER JOIN Anagrafica_Estetisti ON Agenda_Estetista.Codice_Estetista=Anagrafica_Estetisti.Codice_Estetista " _
                                            & " WHERE Agenda_Estetista.Data_Appuntamento=" & Data_SqlQ(Datarif) _
                                            & " AND Agenda_Estetista.Codice2=" & CChrQ(Codice) _
                                            & " AND Agenda_Estetista.ID_PivotPrenotazione=" & Num_SqlQ(rec__tmp("ID")) _
                                            & " AND Agenda_Estetista.Sostituto=0"
                                        ' This reader is opened only while VerAddetto is still 0.
                                        rec1__tmp = GetReaderFromSQL(SQL, Nothing, 30)
                                        If rec1__tmp.HasRows Then
                                            Do While rec1__tmp.Read()
                                                VerAddetto = 1
                                                Addetto = rec1__tmp("Addetto")
                                                Exit Do
                                            Loop
                                        End If
                                        rec1__tmp.Close()
                                    End If
                                    ' The doctor agenda is tried last, and no match here leaves
                                    ' the name empty.
                                    If VerAddetto = 0 Then
                                        SQL = "SELECT TOP 1 Anagrafica_Medici.Cognome+' '+Anagrafica_Medici.Nome AS Addetto " _
                                            & " FROM Agenda_Medico INNER JOIN Anagrafica_Medici ON Agenda_Medico.Codice_Medico=Anagrafica_Medici.Codice_Medico " _
                                            & " WHERE Agenda_Medico.Data_Appuntamento=" & Data_SqlQ(Datarif) _
                                            & " AND Agenda_Medico.Codice2=" & CChrQ(Codice) _
                                            & " AND Agenda_Medico.ID_PivotPrenotazione=" & Num_SqlQ(rec__tmp("ID")) _
                                            & " AND Agenda_Medico.Sostituto=0"
                                        ' After this reader is closed, the room and attendance
                                        ' lookups below reuse rec1__tmp.
                                        rec1__tmp = GetReaderFromSQL(SQL, Nothing, 30)
                                        If rec1__tmp.HasRows Then
                                            Do While rec1__tmp.Read()
                                                VerAddetto = 1
                                                Addetto = rec1__tmp("Addetto")
                                                Exit Do
                                            Loop
                                        End If
                                        rec1__tmp.Close()
                                    End If
                            End Select
                        End If

                        ' Tolleranza is a number of minutes, as the DateAdd "n" calls below use
                        ' it.
                        Dim Tolleranza As Object = rec__tmp("Tolleranza")
                        ' A zero tolerance falls back to the AnticipoPren setting. For example,
                        ' Tolleranza 0 with AnticipoPren 15 gives 15, while Tolleranza 10 stays
                        ' 10.
                        If Tolleranza = 0 Then Tolleranza = ch_tmp
                        ' If the entry's room query returns no row, Struttura stays Nothing, and
                        ' STRUTTURA is then written from it through StringaZeroSeNullo.
                        Struttura = Nothing
                        ' Tipo selects both the table the room is read from and the way attendance
                        ' is counted: 1 for course slots, 2 for service slots, and 3 to 5 for
                        ' bookings.
                        Select Case Tipo
                            Case 1
                                ' The course room comes from Corsi_Strutture on the timetable ID.
                                ' Only one room is shown per entry.
                                SQL = "SELECT TOP 1 Anagrafica_SubStrutture.Descrizione " _
                                    & " FROM Corsi_Strutture INNER JOIN Anagrafica_SubStrutture ON Corsi_Strutture.Cd_SubStruttura=Anagrafica_SubStrutture.Cd_SubStruttura " _
                                    & " WHERE Corsi_Strutture.ID_Corso=" & ID
                                ' The name lookups pass the row's ID through Num_SqlQ, but this
                                ' query joins the ID string directly into the WHERE clause.
                                rec1__tmp = GetReaderFromSQL(SQL, Nothing, 30)
                                ' When the course slot has no row in Corsi_Strutture, the loop is
                                ' skipped and Struttura remains Nothing.
                                If rec1__tmp.HasRows Then
                                    Do While rec1__tmp.Read()
                                        Struttura = rec1__tmp("Descrizione")
                                        Exit Do
                                    Loop
                                End If
                                rec1__tmp.Close()

                                ' PrecArrivo is DaOre moved back by the tolerance in minutes. For
                                ' example, DaOre "09:30" with a tolerance of 15 gives 09:15.
                                Dim PrecArrivo As Object = DateAdd("n", -Tolleranza, DaOre)
                                ' Presenze is reset per entry so counts never carry over from the
                                ' previous row.
                                Presenze = 0
                                ' APrenotazione decides how attendance is counted. A value of -1
                                ' counts that day's booking rows for this slot, 0 counts standing
                                ' enrolments plus make-up entries, and any other value leaves
                                ' Presenze at 0.
                                Select Case APrenotazione
                                    Case -1
                                        ' This counts booking rows rather than distinct clients,
                                        ' and only those with Enroll not 0.
                                        SQL = "SELECT Count(e.Codice_Cliente) AS TotPresenze " _
                                            & " FROM Gestione_Prenotazioni_Corsi e " _
                                            & " WHERE e.Codice_Corso=" & CChrQ(Codice) _
                                            & " AND e.Data_Prenotazione=" & Data_SqlQ(Datarif) _
                                            & " AND e.Enroll<>0 AND e.ID_Corso=" & ID
                                        ' A Count query with no GROUP BY returns exactly one row,
                                        ' so the HasRows check always passes here, and ZeroSeNullo
                                        ' handles the column's value before the addition.
                                        rec1__tmp = GetReaderFromSQL(SQL, Nothing, 30)
                                        If rec1__tmp.HasRows Then
                                            Do While rec1__tmp.Read()
                                                ' Presenze starts at 0 for this entry, so after this
                                                ' line it equals the single count.
                                                Presenze = Presenze + ZeroSeNullo(rec1__tmp("TotPresenze"))
                                                Exit Do
                                            Loop
                                        End If
                                        ' For APrenotazione -1, the booking count is the only
                                        ' source of the attendance figure.
                                        rec1__tmp.Close()
                                    Case 0
                                        ' This counts distinct clients enrolled on this slot whose
                                        ' enrolment has started by the date (or has no Data_Reg)
                                        ' and is either in use or not yet expired on the date.
                                        SQL = "SELECT Count(DISTINCT a.Codice_Cliente) AS TotPresenze " _
                                            & " FROM Anagrafica_Corsi b INNER JOIN Orario_Istruttori_Corsi c ON b.Codice_Corso=c.Codice_Corso INNER JOIN Clienti_Frequenze_Corsi e ON e.ID_Corso=c.ID INNER JOIN Anagrafica_Clienti a ON a.Codice_Cliente=e.Codice_Cliente " _
                                            & " WHERE e.Codice_Corso=" & CChrQ(Codice) _
                                            & " AND c.DaData<=" & Data_SqlQ(Datarif) & " AND c.AData>=" & Data_SqlQ(Datarif) _
                                            & " AND e.ID_Corso=" & ID _
                                            & " AND e.Enroll<>0 AND (e.Data_Reg Is Null OR e.Data_Reg<=" & Data_SqlQ(Datarif) & ") AND (e.InUso<>0 OR e.Data_Scadenza>=" & Data_SqlQ(Datarif) & ")"
                                        ' The enrolment count runs first, while Presenze is still
                                        ' 0.
                                        rec1__tmp = GetReaderFromSQL(SQL, Nothing, 30)
                                        If rec1__tmp.HasRows Then
                                            Do While rec1__tmp.Read()
                                                Presenze = Presenze + ZeroSeNullo(rec1__tmp("TotPresenze"))
                                                Exit Do
                                            Loop
                                        End If
                                        ' The reader is closed before the make-up query reuses
                                        ' rec1__tmp. Presenze keeps the enrolment count.
                                        rec1__tmp.Close()

                                        ' Make-up entries whose Data_Inizio..Data_Fine window
                                        ' covers the date are added to the enrolment count. For
                                        ' example, 12 enrolled plus 2 make-ups gives 14. A client
                                        ' found by both queries is counted once in each.
                                        SQL = "SELECT Count(DISTINCT a.Codice_Cliente) AS TotPresenze " _
                                            & " FROM Anagrafica_Corsi b INNER JOIN Orario_Istruttori_Corsi c ON b.Codice_Corso=c.Codice_Corso INNER JOIN Clienti_Recuperi_Corsi e ON e.ID_Corso=c.ID INNER JOIN Anagrafica_Clienti a ON a.Codice_Cliente=e.Codice_Cliente " _
                                            & " WHERE e.Codice_Corso=" & CChrQ(Codice) _
                                            & " AND c.DaData<=" & Data_SqlQ(Datarif) & " AND c.AData>=" & Data_SqlQ(Datarif) _
                                            & " AND e.ID_Corso=" & ID _
                                            & " AND e.Data_Inizio<=" & Data_SqlQ(Datarif) & " AND e.Data_Fine>=" & Data_SqlQ(Datarif)
                                        ' The make-up count is added on top of the enrolment count
                                        ' already held in Presenze.
                                        rec1__tmp = GetReaderFromSQL(SQL, Nothing, 30)
                                        If rec1__tmp.HasRows Then
                                            Do While rec1__tmp.Read()
                                                Presenze = Presenze + ZeroSeNullo(rec1__tmp("TotPresenze"))
                                                Exit Do
                                            Loop
                                        End If
                                        ' At this point Presenze holds enrolments plus make-ups
                                        ' for the slot on the date.
                                        rec1__tmp.Close()
                                End Select
                            Case 2
                                ' The service room comes from Servizi_Strutture_Righe on the
                                ' timetable ID.
                                SQL = "SELECT TOP 1 Anagrafica_SubStrutture.Descrizione " _
                                    & " FROM Servizi_Strutture_Righe INNER JOIN Anagrafica_SubStrutture ON Servizi_Strutture_Righe.Cd_SubStruttura=Anagrafica_SubStrutture.Cd_SubStruttura " _
                                    & " WHERE Servizi_Strutture_Righe.ID_Servizio=" & ID
                                ' The ID is joined into the text in the same way as for course
                                ' rooms. A service slot with no Servizi_Strutture_Righe row leaves
                                ' Struttura as Nothing.
                                rec1__tmp = GetReaderFromSQL(SQL, Nothing, 30)
                                If rec1__tmp.HasRows Then
                                    Do While rec1__tmp.Read()
                                        ' The loop exits after the first Read, so even without TOP
                                        ' 1 only one room would be taken.
                                        Struttura = rec1__tmp("Descrizione")
                                        Exit Do
                                    Loop
                                End If
                                rec1__tmp.Close()

                                ' PrecArrivo is derived the same way as for courses, using this
                                ' service's tolerance or the fallback.
                                Dim PrecArrivo As Object = DateAdd("n", -Tolleranza, DaOre)
                                ' The reset makes the service count start from 0 rather than from
                                ' the previous entry's value.
                                Presenze = 0
                                ' Service attendance counts that day's booking rows for this slot
                                ' with Enroll not 0.
                                SQL = "SELECT Count(e.Codice_Cliente) AS TotPresenze " _
                                    & " FROM Gestione_Prenotazioni_Servizi e " _
                                    & " WHERE e.Codice_Servizio=" & CChrQ(Codice) _
                                    & " AND e.Data_Prenotazione=" & Data_SqlQ(Datarif) _
                                    & " AND e.Enroll<>0 AND e.ID_Servizio=" & ID
                                rec1__tmp = GetReaderFromSQL(SQL, Nothing, 30)
                                If rec1__tmp.HasRows Then
                                    Do While rec1__tmp.Read()
                                        ' With a single count query, the service entry's Presenze
                                        ' is exactly this count.
                                        Presenze = Presenze + ZeroSeNullo(rec1__tmp("TotPresenze"))
                                        Exit Do
                                    Loop
                                End If
                                ' This closes the last reader opened for a service entry.
                                rec1__tmp.Close()

                            Case 3, 4, 5
                                ' For bookings, the room comes from Agenda_Struttura on the
                                ' booking ID.
                                SQL = "SELECT TOP 1 Anagrafica_SubStrutture.Descrizione " _
                                    & " FROM Agenda_Struttura INNER JOIN Anagrafica_SubStrutture ON Agenda_Struttura.Cd_SubStruttura=Anagrafica_SubStrutture.Cd_SubStruttura " _
                                    & " WHERE Agenda_Struttura.ID_PivotPrenotazione=" & ID
                                ' The booking ID links the booking to its Agenda_Struttura row. If
                                ' no such row exists, Struttura stays Nothing.
                                rec1__tmp = GetReaderFromSQL(SQL, Nothing, 30)
                                If rec1__tmp.HasRows Then
                                    Do While rec1__tmp.Read()
                                        Struttura = rec1__tmp("Descrizione")
                                        Exit Do
                                    Loop
                                End If
                                rec1__tmp.Close()

                                ' PrecArrivo is computed here exactly as in the other branches.
                                Dim PrecArrivo As Object = DateAdd("n", -Tolleranza, DaOre)
                                ' Booking entries get their figure from the single Booking_Clienti
                                ' count below.
                                Presenze = 0
                                ' Booking attendance counts every Booking_Clienti row of this
                                ' booking, with no Enroll filter.
                                SQL = "SELECT Count(Booking_Clienti.Codice_Cliente) AS TotPresenze " _
                                    & " FROM Gestione_Prenotazioni INNER JOIN Booking_Clienti ON Gestione_Prenotazioni.ID=Booking_Clienti.ID_PivotPrenotazione " _
                                    & " WHERE Gestione_Prenotazioni.Data_Prenotazione=" & Data_SqlQ(Datarif) _
                                    & " AND Gestione_Prenotazioni.Codice2=" & CChrQ(Codice) _
                                    & " AND Gestione_Prenotazioni.ID=" & ID
                                ' The count runs over the join, so a booking with three
                                ' Booking_Clienti rows gives 3 and a booking with none gives 0.
                                ' The date and Codice2 conditions repeat what the booking ID
                                ' already fixes.
                                rec1__tmp = GetReaderFromSQL(SQL, Nothing, 30)
                                If rec1__tmp.HasRows Then
                                    Do While rec1__tmp.Read()
                                        ' ZeroSeNullo is applied to the count value before it is
                                        ' added.
                                        Presenze = Presenze + ZeroSeNullo(rec1__tmp("TotPresenze"))
                                        Exit Do
                                    Loop
                                End If
                                ' This is the last inner reader for a booking entry; the row's XML
                                ' is appended next.
                                rec1__tmp.Close()

                        End Select

                        ' Free text (description, staff name, room) goes inside CDATA. Codes, IDs,
                        ' times and counts are written as plain text.
                        Param = Param & "<ATTIVITA>"
                        ' TIPO holds the UNION part number, 1 to 5, not the value chosen from the
                        ' staff prefix.
                        Param = Param & "<TIPO>" & BW_CStr(Tipo) & "</TIPO>"
                        ' Codice is an Object joined with +, so the CODICE text comes from its
                        ' runtime value, with no CDATA wrapper.
                        Param = Param + "<CODICE>" + Codice + "</CODICE>"
                        Param = Param & "<DESCRIZIONE><![CDATA[" & StringaZeroSeNullo(Descrizione) & "]]></DESCRIZIONE>"
                        ' IDORARIO carries the timetable ID for Tipo 1 and 2 and the booking ID
                        ' for Tipo 3 to 5, so a reader of the reply has to interpret it together
                        ' with TIPO.
                        Param = Param & "<IDORARIO>" & BW_CStr(ID) & "</IDORARIO>"
                        ' TIPOPREN echoes APrenotazione, which is -1 for every part except Tipo 1
                        ' and the Tipo 5 part of the first branch.
                        Param = Param & "<TIPOPREN>" & BW_CStr(APrenotazione) & "</TIPOPREN>"
                        ' The date is echoed exactly as received, not reformatted.
                        Param = Param & "<DATA>" & Datarif & "</DATA>"
                        ' ORAINIZIO and ORAFINE are the HH:mm strings built at the top of the
                        ' loop, not raw database values.
                        Param = Param & "<ORAINIZIO>" & DaOre & "</ORAINIZIO>"
                        Param = Param & "<ORAFINE>" & AOre & "</ORAFINE>"
                        ' ADDETTO holds the name from the main query, or from the agenda lookup
                        ' when that name was empty. It may still be empty when no agenda matched.
                        Param = Param & "<ADDETTO><![CDATA[" & StringaZeroSeNullo(Addetto) & "]]></ADDETTO>"
                        ' STRUTTURA is the first room found for the entry, or whatever
                        ' StringaZeroSeNullo gives for Nothing.
                        Param = Param & "<STRUTTURA><![CDATA[" & StringaZeroSeNullo(Struttura) & "]]></STRUTTURA>"
                        ' PRESENZE is 0 for a Tipo 1 course whose APrenotazione is 1, because no
                        ' count query runs for it.
                        Param = Param & "<PRESENZE>" & BW_CStr(Presenze) & "</PRESENZE>"
                        ' Each ATTIVITA element is complete before the next row is read, so a
                        ' failure on a later row leaves only whole elements in Param.
                        Param = Param & "</ATTIVITA>"
                    Loop
                End If
                ' The outer reader is closed after the last row. Each inner reader was already
                ' closed within its own iteration.
                rec__tmp.Close()

            End If
        Catch ex As Exception
            ' Entries already appended stay in Param, so a failure partway through returns a
            ' partial list with ESITO 0 and the message.
            TuttoOK = 0
            ' The exception text goes to ERRMSG through MsgErrore, and it is also written to the
            ' log together with Err.Number.
            MsgErrore = ex.Message.ToString
            ' The log line combines the method label, the error number and the message in a single
            ' call.
            WriteLog("Funzione: " & Funzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
        Finally
            ' These closing tags are added on every path. ESITO 1 means the whole list was built
            ' without an exception.
            Param = Param & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            ' The & operator treats Nothing as an empty string, so a successful call, which leaves
            ' MsgErrore as Nothing, produces an empty CDATA section.
            Param = Param & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
            Param = Param & "</ELENCO>"
            ' Assigning to the function name sets the return value. Because this runs in Finally,
            ' the returned text always includes ESITO, ERRMSG and the closing root tag.
            Elenco_Attivita_Presenze = Param
            ' Only the outer reader reference is released here.
            rec__tmp = Nothing
            ' The inner reader reference is released the same way.
            rec1__tmp = Nothing
            ' The shared connection opened at the start is closed here on every path.
            If cnGlob.State = ConnectionState.Open Then
                ' The shared connection is left closed, so the next call passes the state check at
                ' the top and opens it again.
                cnGlob.Close()
            End If
        End Try
    End Function

End Class
