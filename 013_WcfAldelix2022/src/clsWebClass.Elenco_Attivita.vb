' Builds an XML list of bookable activities for a web client and returns it as a string: a root
' CORSI element holding one CORSO per activity, then ESITO and ERRMSG status elements. The op
' argument picks one of three SQL selections of structures, courses and services. Each resulting
' row then goes through a group lookup and a group filter, and gets a nested VOCI list of staff,
' substructures or the activity itself. The method opens the shared connection cnGlob if needed
' and closes it in Finally. It also resets and sets the shared MsgErrore and TuttoOK fields that
' end up in the XML.
Imports System.Data.SqlClient

Partial Public Class clsWebClass
    ''' <summary>
    ''' op "1", "2" or "3" chooses both the main query and how VOCI is built. Cliente is read only
    ''' when op is "3", where it is the staff code that activities must be linked to in
    ''' Attivita_Personale. IDGruppo filters by web group, with empty or "0" meaning no filter.
    ''' SeekStr is a substring filter on the description. IDCentro restricts to one web centre. None
    ''' of the parameters is assigned inside the method.
    ''' </summary>
    Public Function Elenco_Attivita(ByRef op As String, ByRef Cliente As String, ByRef IDGruppo As String, ByRef SeekStr As String, ByRef IDCentro As String) As String
        ' Cs is the inner reader, reused in turn for the group lookup and the VOCI query of each
        ' main row and closed after each use. Rs is the main activity reader and stays open for
        ' the whole loop.
        Dim Cs As SqlDataReader
        Dim Rs As SqlDataReader
        Dim Risp As String
        Dim Appopx As String
        Dim Appopx1 As String
        ' Voci holds the VOCI XML fragment for the current activity as a string. It is rebuilt for
        ' every row that passes the group filter and then appended to that row's CORSO element.
        Dim Voci As Object
        ' Used only to tag the log line written in the Catch block.
        Const NomeFunzione As String = "Elenco_Attivita"
        Dim Oggi As String
        Dim AttPren As Short
        Dim SeDisp As Short
        ' IDGruppoMod and DescGruppo hold the web group found for the current row, or Nothing when
        ' it has none. IDGruppoNew and DescGruppoNew are the fixed "0" / " ELENCO COMPLETO"
        ' pseudo-group used for the full list.
        Dim IDGruppoMod As Object
        Dim DescGruppo As Object
        Dim IDGruppoNew As Object
        Dim DescGruppoNew As Object
        ' NomeTabella and NomeCampo are set from the two-letter prefix of Cliente in op "3". They
        ' are spliced into the staff join as the table name and its key column.
        Dim NomeTabella As String
        Dim NomeCampo As String
        Dim MsgModPren As String

        ' Today's date as dd/MM/yyyy is passed through Data_SqlQ into the Data_Fine filters. With
        ' Data_Fine>=today, an activity whose end date is today is still listed.
        Oggi = Format(Today, "dd/MM/yyyy")


        ' Risp gathers the whole reply. Everything appended inside Try stays in it even after an
        ' exception, because the Finally block only appends the status elements and the closing
        ' tag.
        Risp = "<CORSI>"
        Try
            ' cnGlob is shared by the class, so it is opened only when not already open. The
            ' Finally block closes it again.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' MsgErrore and TuttoOK are shared fields. Resetting them here means ESITO and ERRMSG
            ' describe only this call: 1 and empty on success, set by the Catch block on failure.
            MsgErrore = Nothing
            TuttoOK = 1
            ' The pseudo-group that every activity is listed under when no specific group is
            ' requested. The leading space in the description is emitted as is.
            IDGruppoNew = "0"
            DescGruppoNew = " ELENCO COMPLETO"
            ' Every op branch must produce the columns Attivita, Descrizione, MsgModPren, SitoWeb
            ' and VideoLink, because those are the ones the loop below reads from Rs.
            Select Case op
                Case "1"
                    ' op "1": structures that are active, bookable (APrenotazione=-1) and
                    ' web-listed. APren is the constant -1 for every branch of this union.
                    Appopx = "SELECT DISTINCT Anagrafica_Strutture.Codice_Struttura AS Attivita, Anagrafica_Strutture.Descrizione, Anagrafica_Strutture.Msg1_Web AS MsgModPren, -1 AS APren, Anagrafica_Strutture.Mod_Scalo, Anagrafica_Strutture.Gratuito, Anagrafica_Strutture.Codice_Area, Anagrafica_Strutture.SitoWeb, Anagrafica_Strutture.VideoLink, Anagrafica_Strutture.Pren_ADebito_Web " &
                             " FROM Anagrafica_Strutture " &
                             " WHERE Anagrafica_Strutture.Attivo<>0 AND Anagrafica_Strutture.APrenotazione=-1 AND Anagrafica_Strutture.Web_List<>0"

                    ' Substring match on the description. Single quotes in SeekStr are doubled so
                    ' the text stays inside the LIKE literal. For example, SeekStr "d'acqua"
                    ' becomes '%d''acqua%'.
                    If Not Nullo_Vuoto(SeekStr) Then
                        Appopx = Appopx & " AND Anagrafica_Strutture.Descrizione Like '%" & Replace(SeekStr, "'", "''") & "%'"
                    End If

                    ' A centre filter keeps rows with Codice_Centro_Web=0 as well as those of the
                    ' requested centre. IDCentro "0" or empty therefore means every centre.
                    If Not Nullo_Vuoto(IDCentro) And IDCentro <> "0" Then
                        Appopx = Appopx & " AND (Anagrafica_Strutture.Codice_Centro_Web=0 OR Anagrafica_Strutture.Codice_Centro_Web=" & Num_SqlQ(IDCentro) & ")"
                    End If

                    ' The course branch of the op "1" union. The INNER JOIN with
                    ' Attivita_Strutture keeps only courses tied to a structure, and courses whose
                    ' Data_Fine has passed are dropped. UNION needs the same column count and
                    ' order in all three SELECTs, so a column added to one must be added to the
                    ' others.
                    Appopx = Appopx & " UNION SELECT DISTINCT Anagrafica_Corsi.Codice_Corso AS Attivita, Anagrafica_Corsi.Descrizione, Anagrafica_Corsi.Msg1_Web AS MsgModPren, -1 AS APren, Anagrafica_Corsi.Mod_Scalo, Anagrafica_Corsi.Gratuito, Anagrafica_Corsi.Codice_Area, Anagrafica_Corsi.SitoWeb, Anagrafica_Corsi.VideoLink, Anagrafica_Corsi.Pren_ADebito_Web " &
                                " FROM Anagrafica_Corsi INNER JOIN Attivita_Strutture ON Anagrafica_Corsi.Codice_Corso=Attivita_Strutture.Codice " &
                                " WHERE Anagrafica_Corsi.Attivo<>0 AND Anagrafica_Corsi.APrenotazione=-1 AND Anagrafica_Corsi.Web_List<>0 AND (Anagrafica_Corsi.Data_Fine Is Null OR Anagrafica_Corsi.Data_Fine>=" & Data_SqlQ(Oggi) & ")"

                    If Not Nullo_Vuoto(SeekStr) Then
                        Appopx = Appopx & " AND Anagrafica_Corsi.Descrizione Like '%" & Replace(SeekStr, "'", "''") & "%'"
                    End If

                    If Not Nullo_Vuoto(IDCentro) And IDCentro <> "0" Then
                        Appopx = Appopx & " AND (Anagrafica_Corsi.Codice_Centro_Web=0 OR Anagrafica_Corsi.Codice_Centro_Web=" & Num_SqlQ(IDCentro) & ")"
                    End If

                    ' The service branch. Unlike structures and courses, it has no APrenotazione
                    ' condition; it needs only Attivo, Web_List, the Attivita_Strutture join and a
                    ' current Data_Fine.
                    Appopx = Appopx & " UNION SELECT DISTINCT Anagrafica_Servizi.Codice_Servizio AS Attivita, Anagrafica_Servizi.Descrizione, Anagrafica_Servizi.Msg1_Web AS MsgModPren, -1 AS APren, Anagrafica_Servizi.Mod_Scalo, Anagrafica_Servizi.Gratuito, Anagrafica_Servizi.Codice_Area, Anagrafica_Servizi.SitoWeb, Anagrafica_Servizi.VideoLink, Anagrafica_Servizi.Pren_ADebito_Web " &
                                " FROM Anagrafica_Servizi INNER JOIN Attivita_Strutture ON Anagrafica_Servizi.Codice_Servizio=Attivita_Strutture.Codice " &
                                " WHERE Anagrafica_Servizi.Attivo<>0 AND Anagrafica_Servizi.Web_List<>0 AND (Anagrafica_Servizi.Data_Fine Is Null OR Anagrafica_Servizi.Data_Fine>=" & Data_SqlQ(Oggi) & ")"

                    If Not Nullo_Vuoto(SeekStr) Then
                        Appopx = Appopx & " AND Anagrafica_Servizi.Descrizione Like '%" & Replace(SeekStr, "'", "''") & "%'"
                    End If

                    If Not Nullo_Vuoto(IDCentro) And IDCentro <> "0" Then
                        Appopx = Appopx & " AND (Anagrafica_Servizi.Codice_Centro_Web=0 OR Anagrafica_Servizi.Codice_Centro_Web=" & Num_SqlQ(IDCentro) & ")"
                    End If

                    ' In a UNION, ORDER BY applies to the combined result and must use the output
                    ' column name. That is why Descrizione is not table-qualified here.
                    Appopx = Appopx & " ORDER BY Descrizione"
                Case "2"
                    ' op "2": courses only, with APrenotazione 0 or 1, which is taken from the
                    ' table as APren. The join with Orario_Istruttori_Corsi keeps only courses
                    ' that have timetable rows, and DISTINCT collapses the many timetable rows per
                    ' course into one.
                    Appopx = "SELECT DISTINCT Anagrafica_Corsi.Codice_Corso AS Attivita, Anagrafica_Corsi.Descrizione, Anagrafica_Corsi.Msg1_Web AS MsgModPren, Anagrafica_Corsi.APrenotazione AS APren, Anagrafica_Corsi.Gratuito, Anagrafica_Corsi.SitoWeb, Anagrafica_Corsi.VideoLink, Anagrafica_Corsi.Pren_ADebito_Web " &
                             " FROM Anagrafica_Corsi INNER JOIN Orario_Istruttori_Corsi ON Anagrafica_Corsi.Codice_Corso=Orario_Istruttori_Corsi.Codice_Corso " &
                             " WHERE Anagrafica_Corsi.Attivo<>0 AND Anagrafica_Corsi.APrenotazione In (0,1) AND Anagrafica_Corsi.Web_List<>0 AND (Anagrafica_Corsi.Data_Fine Is Null OR Anagrafica_Corsi.Data_Fine>=" & Data_SqlQ(Oggi) & ")"

                    If Not Nullo_Vuoto(SeekStr) Then
                        Appopx = Appopx & " AND Anagrafica_Corsi.Descrizione Like '%" & Replace(SeekStr, "'", "''") & "%'"
                    End If

                    If Not Nullo_Vuoto(IDCentro) And IDCentro <> "0" Then
                        Appopx = Appopx & " AND (Anagrafica_Corsi.Codice_Centro_Web=0 OR Anagrafica_Corsi.Codice_Centro_Web=" & Num_SqlQ(IDCentro) & ")"
                    End If

                    ' This is a single SELECT, so the qualified column name is valid in ORDER BY
                    ' here.
                    Appopx = Appopx & " ORDER BY Anagrafica_Corsi.Descrizione"
                Case "3"
                    ' op "3": bookable courses tied to a structure that are also linked to the
                    ' staff member Cliente in Attivita_Personale. There is no Web_List condition
                    ' in this branch.
                    Appopx = "SELECT DISTINCT Anagrafica_Corsi.Codice_Corso AS Attivita, Anagrafica_Corsi.Descrizione, Anagrafica_Corsi.Msg1_Web AS MsgModPren, -1 AS APren, Anagrafica_Corsi.Mod_Scalo, Anagrafica_Corsi.Gratuito, Anagrafica_Corsi.Codice_Area, Anagrafica_Corsi.SitoWeb, Anagrafica_Corsi.VideoLink, Anagrafica_Corsi.Pren_ADebito_Web " &
                             " FROM Anagrafica_Corsi INNER JOIN Attivita_Strutture ON Anagrafica_Corsi.Codice_Corso=Attivita_Strutture.Codice " &
                             " WHERE Anagrafica_Corsi.Attivo<>0 AND Anagrafica_Corsi.APrenotazione=-1 AND (Anagrafica_Corsi.Data_Fine Is Null OR Anagrafica_Corsi.Data_Fine>=" & Data_SqlQ(Oggi) & ") " &
                             " AND Anagrafica_Corsi.Codice_Corso In (SELECT Codice FROM Attivita_Personale WHERE Codice_Personale=" & CChrQ(Cliente) & ")"

                    If Not Nullo_Vuoto(SeekStr) Then
                        Appopx = Appopx & " AND Anagrafica_Corsi.Descrizione Like '%" & Replace(SeekStr, "'", "''") & "%'"
                    End If

                    If Not Nullo_Vuoto(IDCentro) And IDCentro <> "0" Then
                        Appopx = Appopx & " AND (Anagrafica_Corsi.Codice_Centro_Web=0 OR Anagrafica_Corsi.Codice_Centro_Web=" & Num_SqlQ(IDCentro) & ")"
                    End If

                    ' The service half of op "3", which likewise requires a link in
                    ' Attivita_Personale to Cliente and has neither an APrenotazione nor a
                    ' Web_List condition.
                    Appopx = Appopx & " UNION SELECT DISTINCT Anagrafica_Servizi.Codice_Servizio AS Attivita, Anagrafica_Servizi.Descrizione, Anagrafica_Servizi.Msg1_Web AS MsgModPren, -1 AS APren, Anagrafica_Servizi.Mod_Scalo, Anagrafica_Servizi.Gratuito, Anagrafica_Servizi.Codice_Area, Anagrafica_Servizi.SitoWeb, Anagrafica_Servizi.VideoLink, Anagrafica_Servizi.Pren_ADebito_Web " &
                             " FROM Anagrafica_Servizi INNER JOIN Attivita_Strutture ON Anagrafica_Servizi.Codice_Servizio=Attivita_Strutture.Codice " &
                             " WHERE Anagrafica_Servizi.Attivo<>0 AND (Anagrafica_Servizi.Data_Fine Is Null OR Anagrafica_Servizi.Data_Fine>=" & Data_SqlQ(Oggi) & ") " &
                             " AND Anagrafica_Servizi.Codice_Servizio In (SELECT Codice FROM Attivita_Personale WHERE Codice_Personale=" & CChrQ(Cliente) & ")"

                    If Not Nullo_Vuoto(SeekStr) Then
                        Appopx = Appopx & " AND Anagrafica_Servizi.Descrizione Like '%" & Replace(SeekStr, "'", "''") & "%'"
                    End If

                    If Not Nullo_Vuoto(IDCentro) And IDCentro <> "0" Then
                        Appopx = Appopx & " AND (Anagrafica_Servizi.Codice_Centro_Web=0 OR Anagrafica_Servizi.Codice_Centro_Web=" & Num_SqlQ(IDCentro) & ")"
                    End If

                    Appopx = Appopx & " ORDER BY Descrizione"
            End Select

            ' Rs is read forward only. Each of its rows triggers further queries through Cs before
            ' the next Read.
            Rs = GetReaderFromSQL(Appopx, Nothing, 30)

            ' When the main query returns no rows at all, the Else branch emits one CORSO with
            ' empty elements, so the client always gets at least one CORSO.
            If Rs.HasRows Then
                Do While Rs.Read()
                    ' Finds the web group of the current activity through the Gruppi_Dettaglio_Web
                    ' link table, matching on the activity code.
                    Appopx = "SELECT Tabella_Gruppi_Web.Cd_Gruppo, Tabella_Gruppi_Web.Gruppo " &
                             " FROM Tabella_Gruppi_Web INNER JOIN Gruppi_Dettaglio_Web ON Tabella_Gruppi_Web.Cd_Gruppo=Gruppi_Dettaglio_Web.Cd_Gruppo " &
                             " WHERE Gruppi_Dettaglio_Web.Codice=" & CChrQ(Rs("Attivita"))
                    Cs = GetReaderFromSQL(Appopx, Nothing, 30)

                    If Cs.HasRows Then
                        Do While Cs.Read()
                            ' Only the first group row is used; Exit Do stops after it. For an
                            ' activity that belongs to several groups, which one is taken depends
                            ' on the order the database returns.
                            IDGruppoMod = CStr(Cs("Cd_Gruppo"))
                            DescGruppo = Cs("Gruppo")
                            Exit Do
                        Loop
                    Else
                        ' These are reset explicitly for each ungrouped activity, so the previous
                        ' row's group cannot carry over into this one.
                        IDGruppoMod = Nothing
                        DescGruppo = Nothing
                    End If
                    ' Cs is closed before the next query reuses the variable.
                    Cs.Close()

                    ' Group filter. With IDGruppo empty or "0" every activity passes. Otherwise
                    ' only activities whose first group equals IDGruppo pass. For example, with
                    ' IDGruppo "5", an activity in group "5" is listed and one in group "7" or
                    ' with no group is skipped entirely.
                    If Nullo_Vuoto(IDGruppo) Or (IDGruppo = "0") Or (IDGruppo <> "0" And IDGruppoMod = IDGruppo) Then
                        ' Both flags are written as -1 for every listed activity; nothing in this
                        ' method changes them.
                        AttPren = -1
                        SeDisp = -1

                        ' A missing web message becomes Nothing, which the StringaZeroSeNullo call
                        ' inside the CDATA below then handles.
                        If Not Nullo_Vuoto(Rs("MsgModPren")) Then
                            MsgModPren = Rs("MsgModPren")
                        Else
                            MsgModPren = Nothing
                        End If

                        ' APPLICO IL FILTRO PER CORSO / LAVORO
                        Voci = "<VOCI>"

                        ' VOCI content depends on op. For op "1" it comes from the activity's code
                        ' prefix, for op "2" it is a fixed empty item, and for op "3" it is
                        ' restricted to the staff member Cliente.
                        Select Case op
                            Case "1"
                                ' The first two characters of the activity code select the
                                ' sub-query: "ST" for structures, "CS" for courses, "SE" for
                                ' services.
                                Appopx1 = Left(Rs("Attivita"), 2)
                                Select Case Appopx1
                                    Case "ST"
                                        ' A structure lists its substructures, each with an empty
                                        ' personnel code and the substructure id, sorted by
                                        ' description.
                                        Appopx = "SELECT Anagrafica_Strutture.Codice_Struttura AS Attivita, '' AS Codice_Personale, Anagrafica_SubStrutture.Cd_SubStruttura, Anagrafica_SubStrutture.Descrizione AS Descrizi " &
                                                 " FROM Anagrafica_Strutture INNER JOIN Anagrafica_SubStrutture ON Anagrafica_Strutture.Codice_Struttura=Anagrafica_SubStrutture.Codice_Struttura " &
                                                 " WHERE Anagrafica_Strutture.Codice_Struttura='" & Rs("Attivita") & "'" &
                                                 " ORDER BY Anagrafica_SubStrutture.Descrizione"

                                    Case "CS"
                                        ' A course that already has timetable rows gets a single
                                        ' item, the course itself, with no staff and no
                                        ' substructure.
                                        If DExistsQ("*", "Orario_Istruttori_Corsi", "Codice_Corso='" & Rs("Attivita") & "'") = 1 Then
                                            Appopx = "SELECT Anagrafica_Corsi.Codice_Corso AS Attivita, '' AS Codice_Personale, 0 AS Cd_SubStruttura, Anagrafica_Corsi.Descrizione AS Descrizi " &
                                                     " FROM Anagrafica_Corsi " &
                                                     " WHERE Anagrafica_Corsi.Codice_Corso='" & Rs("Attivita") & "'"
                                        Else
                                            ' A course without a timetable lists every active
                                            ' linked person from the instructor, doctor,
                                            ' physiotherapist and beautician tables, with the name
                                            ' built as surname plus name. The last UNION branch
                                            ' adds the course's substructures only when no staff
                                            ' row exists. That comes from the LEFT JOIN with
                                            ' Attivita_Personale.Codice Is Null, so staff and
                                            ' substructures never appear together.
                                            Appopx = "SELECT Anagrafica_Corsi.Codice_Corso AS Attivita, Attivita_Personale.Codice_Personale, 0 AS Cd_SubStruttura, " &
                                                     "Anagrafica_Istruttori.Cognome + ' ' + Anagrafica_Istruttori.Nome AS Descrizi " &
                                                     " FROM Anagrafica_Corsi INNER JOIN Attivita_Personale ON Anagrafica_Corsi.Codice_Corso=Attivita_Personale.Codice INNER JOIN Anagrafica_Istruttori ON Attivita_Personale.Codice_Personale=Anagrafica_Istruttori.Codice_Istruttore " &
                                                     " WHERE Anagrafica_Corsi.Codice_Corso='" & Rs("Attivita") & "' AND Anagrafica_Istruttori.Attivo<>0 " &
                                                     " UNION SELECT Anagrafica_Corsi.Codice_Corso AS Attivita, Attivita_Personale.Codice_Personale, 0 AS Cd_SubStruttura, Anagrafica_Medici.Cognome + ' ' + Anagrafica_Medici.Nome AS Descrizi " &
                                                     " FROM Anagrafica_Corsi INNER JOIN Attivita_Personale ON Anagrafica_Corsi.Codice_Corso=Attivita_Personale.Codice INNER JOIN Anagrafica_Medici ON Attivita_Personale.Codice_Personale=Anagrafica_Medici.Codice_Medico " &
                                                     " WHERE Anagrafica_Corsi.Codice_Corso='" & Rs("Attivita") & "' AND Anagrafica_Medici.Attivo<>0 " &
                                                     " UNION SELECT Anagrafica_Corsi.Codice_Corso AS Attivita, Attivita_Personale.Codice_Personale, 0 AS Cd_SubStruttura, Anagrafica_Fisioterapisti.Cognome + ' ' + Anagrafica_Fisioterapisti.Nome AS Descrizi " &
                                                     " FROM Anagrafica_Corsi INNER JOIN Attivita_Personale ON Anagrafica_Corsi.Codice_Corso=Attivita_Personale.Codice INNER JOIN Anagrafica_Fisioterapisti ON Attivita_Personale.Codice_Personale=Anagrafica_Fisioterapisti.Codice_Fisioterapista " &
                                                     " WHERE Anagrafica_Corsi.Codice_Corso='" & Rs("Attivita") & "' AND Anagrafica_Fisioterapisti.Attivo<>0 " &
                                                     " UNION SELECT Anagrafica_Corsi.Codice_Corso AS Attivita, Attivita_Personale.Codice_Personale, 0 AS Cd_SubStruttura, Anagrafica_Estetisti.Cognome + ' ' + Anagrafica_Estetisti.Nome AS Descrizi " &
                                                     " FROM Anagrafica_Corsi INNER JOIN Attivita_Personale ON Anagrafica_Corsi.Codice_Corso=Attivita_Personale.Codice INNER JOIN Anagrafica_Estetisti ON Attivita_Personale.Codice_Personale=Anagrafica_Estetisti.Codice_Estetista " &
                                                     " WHERE Anagrafica_Corsi.Codice_Corso='" & Rs("Attivita") & "' AND Anagrafica_Estetisti.Attivo<>0 " &
                                                     " UNION SELECT Anagrafica_Corsi.Codice_Corso AS Attivita, '' AS Codice_Personale, Attivita_Strutture.Cd_SubStruttura, Anagrafica_SubStrutture.Descrizione AS Descrizi " &
                                                     " FROM Anagrafica_Corsi LEFT JOIN Attivita_Personale ON Anagrafica_Corsi.Codice_Corso=Attivita_Personale.Codice INNER JOIN Attivita_Strutture ON Anagrafica_Corsi.Codice_Corso=Attivita_Strutture.Codice INNER JOIN Anagrafica_SubStrutture ON Attivita_Strutture.Cd_SubStruttura=Anagrafica_SubStrutture.Cd_SubStruttura " &
                                                     " WHERE Anagrafica_Corsi.Codice_Corso='" & Rs("Attivita") & "' AND Attivita_Personale.Codice Is Null " &
                                                     " ORDER BY Descrizi"
                                        End If

                                    Case "SE"
                                        ' The same rule as for courses, but the timetable
                                        ' existence check uses Orario_Servizi and Codice_Servizio.
                                        If DExistsQ("*", "Orario_Servizi", "Codice_Servizio='" & Rs("Attivita") & "'") = 1 Then
                                            Appopx = "SELECT Anagrafica_Servizi.Codice_Servizio AS Attivita, '' AS Codice_Personale, 0 AS Cd_SubStruttura, Anagrafica_Servizi.Descrizione AS Descrizi " &
                                                     " FROM Anagrafica_Servizi " &
                                                     " WHERE Anagrafica_Servizi.Codice_Servizio='" & Rs("Attivita") & "'"
                                        Else
                                            ' A service without a timetable lists its active staff
                                            ' from the four staff tables. If it has no staff at
                                            ' all, it lists its substructures instead, sorted by
                                            ' display name.
                                            Appopx = "SELECT Anagrafica_Servizi.Codice_Servizio AS Attivita, Attivita_Personale.Codice_Personale, 0 AS Cd_SubStruttura, " &
                                                     "Anagrafica_Istruttori.Cognome + ' ' + Anagrafica_Istruttori.Nome AS Descrizi " &
                                                     " FROM Anagrafica_Servizi INNER JOIN Attivita_Personale ON Anagrafica_Servizi.Codice_Servizio=Attivita_Personale.Codice INNER JOIN Anagrafica_Istruttori ON Attivita_Personale.Codice_Personale=Anagrafica_Istruttori.Codice_Istruttore " &
                                                     " WHERE Anagrafica_Servizi.Codice_Servizio='" & Rs("Attivita") & "' AND Anagrafica_Istruttori.Attivo<>0 " &
                                                     " UNION SELECT Anagrafica_Servizi.Codice_Servizio AS Attivita, Attivita_Personale.Codice_Personale, 0 AS Cd_SubStruttura, Anagrafica_Medici.Cognome + ' ' + Anagrafica_Medici.Nome AS Descrizi " &
                                                     " FROM Anagrafica_Servizi INNER JOIN Attivita_Personale ON Anagrafica_Servizi.Codice_Servizio=Attivita_Personale.Codice INNER JOIN Anagrafica_Medici ON Attivita_Personale.Codice_Personale=Anagrafica_Medici.Codice_Medico " &
                                                     " WHERE Anagrafica_Servizi.Codice_Servizio='" & Rs("Attivita") & "' AND Anagrafica_Medici.Attivo<>0 " &
                                                     " UNION SELECT Anagrafica_Servizi.Codice_Servizio AS Attivita, Attivita_Personale.Codice_Personale, 0 AS Cd_SubStruttura, Anagrafica_Fisioterapisti.Cognome + ' ' + Anagrafica_Fisioterapisti.Nome AS Descrizi " &
                                                     " FROM Anagrafica_Servizi INNER JOIN Attivita_Personale ON Anagrafica_Servizi.Codice_Servizio=Attivita_Personale.Codice INNER JOIN Anagrafica_Fisioterapisti ON Attivita_Personale.Codice_Personale=Anagrafica_Fisioterapisti.Codice_Fisioterapista " &
                                                     " WHERE Anagrafica_Servizi.Codice_Servizio='" & Rs("Attivita") & "' AND Anagrafica_Fisioterapisti.Attivo<>0 " &
                                                     " UNION SELECT Anagrafica_Servizi.Codice_Servizio AS Attivita, Attivita_Personale.Codice_Personale, 0 AS Cd_SubStruttura, Anagrafica_Estetisti.Cognome + ' ' + Anagrafica_Estetisti.Nome AS Descrizi " &
                                                     " FROM Anagrafica_Servizi INNER JOIN Attivita_Personale ON Anagrafica_Servizi.Codice_Servizio=Attivita_Personale.Codice INNER JOIN Anagrafica_Estetisti ON Attivita_Personale.Codice_Personale=Anagrafica_Estetisti.Codice_Estetista " &
                                                     " WHERE Anagrafica_Servizi.Codice_Servizio='" & Rs("Attivita") & "' AND Anagrafica_Estetisti.Attivo<>0 " &
                                                     " UNION SELECT Anagrafica_Servizi.Codice_Servizio AS Attivita, '' AS Codice_Personale, Attivita_Strutture.Cd_SubStruttura, Anagrafica_SubStrutture.Descrizione AS Descrizi " &
                                                     " FROM Anagrafica_Servizi LEFT JOIN Attivita_Personale ON Anagrafica_Servizi.Codice_Servizio=Attivita_Personale.Codice INNER JOIN Attivita_Strutture ON Anagrafica_Servizi.Codice_Servizio=Attivita_Strutture.Codice INNER JOIN Anagrafica_SubStrutture ON Attivita_Strutture.Cd_SubStruttura=Anagrafica_SubStrutture.Cd_SubStruttura " &
                                                     " WHERE Anagrafica_Servizi.Codice_Servizio='" & Rs("Attivita") & "' AND Attivita_Personale.Codice Is Null " &
                                                     " ORDER BY Descrizi"
                                        End If
                                End Select

                                ' Runs whichever VOCI query was chosen above for this activity.
                                Cs = GetReaderFromSQL(Appopx, Nothing, 30)

                                If Cs.HasRows Then
                                    Do While Cs.Read
                                        Voci = Voci + "<VOCE>"
                                        Voci = Voci + "<ATTIVITA>" + Cs("Attivita") + "</ATTIVITA>"
                                        Voci = Voci + "<PERSONALE>" + Cs("Codice_Personale") + "</PERSONALE>"
                                        ' A substructure id that is null or 0 is written as an
                                        ' empty SUBST. Staff and timetable items select 0 for it,
                                        ' so only substructure items carry a value.
                                        If Nullo_Vuoto(Cs("Cd_SubStruttura")) Or Cs("Cd_SubStruttura") = 0 Then
                                            Voci = Voci + "<SUBST></SUBST>"
                                        Else
                                            Voci = Voci + "<SUBST>" + BW_CStr(Cs("Cd_SubStruttura")) + "</SUBST>"
                                        End If
                                        ' The display name goes inside CDATA so names with markup
                                        ' characters do not break the XML.
                                        Voci = Voci + "<DESCRIZI><![CDATA[" + StringaZeroSeNullo(Cs("Descrizi")) + "]]></DESCRIZI>"
                                        Voci = Voci + "</VOCE>"
                                    Loop
                                Else
                                    ' When the sub-query returns nothing, one empty VOCE is
                                    ' written, so every CORSO carries at least one VOCE.
                                    Voci = Voci + "<VOCE>"
                                    Voci = Voci + "<ATTIVITA></ATTIVITA>"
                                    Voci = Voci + "<PERSONALE></PERSONALE>"
                                    Voci = Voci + "<SUBST></SUBST>"
                                    Voci = Voci + "<DESCRIZI></DESCRIZI>"
                                    Voci = Voci + "</VOCE>"
                                End If

                                Cs.Close()
                                Voci = Voci + "</VOCI>"

                            Case "2"
                                ' op "2" never queries staff or substructures; each course gets
                                ' exactly one empty placeholder VOCE.
                                Voci = Voci + "<VOCE>"
                                Voci = Voci + "<ATTIVITA></ATTIVITA>"
                                Voci = Voci + "<PERSONALE></PERSONALE>"
                                Voci = Voci + "<SUBST></SUBST>"
                                Voci = Voci + "<DESCRIZI></DESCRIZI>"
                                Voci = Voci + "</VOCE>"
                                Voci = Voci + "</VOCI>"

                            Case "3"
                                ' The two-letter prefix of the staff code names the staff table
                                ' and its key column: "IS" instructors, "ME" doctors, "FI"
                                ' physiotherapists, "ET" beauticians. For example, Cliente
                                ' starting "ME" joins Anagrafica_Medici on Codice_Medico.
                                Appopx1 = Left(Cliente, 2)
                                Select Case Appopx1
                                    Case "IS"
                                        NomeCampo = "Codice_Istruttore"
                                        NomeTabella = "Anagrafica_Istruttori"
                                    Case "ME"
                                        NomeCampo = "Codice_Medico"
                                        NomeTabella = "Anagrafica_Medici"
                                    Case "FI"
                                        NomeCampo = "Codice_Fisioterapista"
                                        NomeTabella = "Anagrafica_Fisioterapisti"
                                    Case "ET"
                                        NomeCampo = "Codice_Estetista"
                                        NomeTabella = "Anagrafica_Estetisti"
                                End Select

                                ' Only "CS" and "SE" are handled here, matching the two halves of
                                ' the op "3" main query.
                                Appopx1 = Left(Rs("Attivita"), 2)
                                Select Case Appopx1
                                    Case "CS"
                                        ' A course with a timetable gets one item for the course
                                        ' itself, with the Cliente code placed in the
                                        ' Codice_Personale column.
                                        If DExistsQ("*", "Orario_Istruttori_Corsi", "Codice_Corso='" & Rs("Attivita") & "'") = 1 Then
                                            Appopx = "SELECT Anagrafica_Corsi.Codice_Corso AS Attivita, " & CChrQ(Cliente) & " AS Codice_Personale, 0 AS Cd_SubStruttura, Anagrafica_Corsi.Descrizione AS Descrizi " &
                                                     " FROM Anagrafica_Corsi " &
                                                     " WHERE Anagrafica_Corsi.Codice_Corso='" & Rs("Attivita") & "'"
                                        Else
                                            ' A course without a timetable lists only the
                                            ' Cliente's own row, and only if that person is active
                                            ' in the staff table chosen from the prefix.
                                            Appopx = "SELECT Anagrafica_Corsi.Codice_Corso AS Attivita, Attivita_Personale.Codice_Personale, 0 AS Cd_SubStruttura, " &
                                                     NomeTabella & ".Cognome + ' ' + " & NomeTabella & ".Nome AS Descrizi " &
                                                     " FROM Anagrafica_Corsi INNER JOIN Attivita_Personale ON Anagrafica_Corsi.Codice_Corso=Attivita_Personale.Codice INNER JOIN " & NomeTabella &
                                                     " ON Attivita_Personale.Codice_Personale=" & NomeTabella & "." & NomeCampo &
                                                     " WHERE Anagrafica_Corsi.Codice_Corso='" & Rs("Attivita") & "' AND " & NomeTabella & ".Attivo<>0 AND Attivita_Personale.Codice_Personale=" & CChrQ(Cliente)
                                        End If

                                    Case "SE"
                                        ' The service version of the timetable case, checked
                                        ' against Orario_Servizi.
                                        If DExistsQ("*", "Orario_Servizi", "Codice_Servizio='" & Rs("Attivita") & "'") = 1 Then
                                            Appopx = "SELECT Anagrafica_Servizi.Codice_Servizio AS Attivita, " & CChrQ(Cliente) & " AS Codice_Personale, 0 AS Cd_SubStruttura, Anagrafica_Servizi.Descrizione AS Descrizi " &
                                                     " FROM Anagrafica_Servizi " &
                                                     " WHERE Anagrafica_Servizi.Codice_Servizio='" & Rs("Attivita") & "'"
                                        Else
                                            ' The service version of the staff case, again limited
                                            ' to the active staff record of Cliente.
                                            Appopx = "SELECT Anagrafica_Servizi.Codice_Servizio AS Attivita, Attivita_Personale.Codice_Personale, 0 AS Cd_SubStruttura, " &
                                                     NomeTabella & ".Cognome + ' ' + " & NomeTabella & ".Nome AS Descrizi " &
                                                     " FROM Anagrafica_Servizi INNER JOIN Attivita_Personale ON Anagrafica_Servizi.Codice_Servizio=Attivita_Personale.Codice INNER JOIN " & NomeTabella &
                                                     " ON Attivita_Personale.Codice_Personale=" & NomeTabella & "." & NomeCampo &
                                                     " WHERE Anagrafica_Servizi.Codice_Servizio='" & Rs("Attivita") & "' AND " & NomeTabella & ".Attivo<>0 AND Attivita_Personale.Codice_Personale=" & CChrQ(Cliente)
                                        End If
                                End Select

                                ' Runs the op "3" VOCI query. Its items always write an empty
                                ' SUBST, because this query never selects substructures.
                                Cs = GetReaderFromSQL(Appopx, Nothing, 30)

                                ' Each row found becomes one VOCE. With no rows, the same single
                                ' empty placeholder VOCE as in op "1" is written.
                                If Cs.HasRows Then
                                    Do While Cs.Read
                                        Voci = Voci + "<VOCE>"
                                        Voci = Voci + "<ATTIVITA>" + Cs("Attivita") + "</ATTIVITA>"
                                        Voci = Voci + "<PERSONALE>" + Cs("Codice_Personale") + "</PERSONALE>"
                                        Voci = Voci + "<SUBST></SUBST>"
                                        Voci = Voci + "<DESCRIZI><![CDATA[" + StringaZeroSeNullo(Cs("Descrizi")) + "]]></DESCRIZI>"
                                        Voci = Voci + "</VOCE>"
                                    Loop
                                Else
                                    ' Placeholder VOCE for an activity whose staff query found
                                    ' nothing.
                                    Voci = Voci + "<VOCE>"
                                    Voci = Voci + "<ATTIVITA></ATTIVITA>"
                                    Voci = Voci + "<PERSONALE></PERSONALE>"
                                    Voci = Voci + "<SUBST></SUBST>"
                                    Voci = Voci + "<DESCRIZI></DESCRIZI>"
                                    Voci = Voci + "</VOCE>"
                                End If

                                ' Cs is closed before the VOCI fragment is finished and the next
                                ' main row is read.
                                Cs.Close()
                                Voci = Voci + "</VOCI>"
                        End Select

                        ' Output shape. With no group filter, an ungrouped activity is written
                        ' once under the full-list pseudo-group. A grouped activity is written
                        ' twice: once under "0"/" ELENCO COMPLETO" and once under its own group.
                        ' So the client gets both the complete list and the per-group lists from
                        ' one call.
                        If Nullo_Vuoto(IDGruppo) Then

                            If Nullo_Vuoto(IDGruppoMod) Then
                                ' Ungrouped activity with no filter: a single CORSO under the
                                ' pseudo-group.
                                Risp = Risp & "<CORSO>"
                                Risp = Risp + "<IDCORSO>" + Rs("Attivita") + "</IDCORSO>"
                                Risp = Risp & "<DESC><![CDATA[" & StringaZeroSeNullo(Rs("Descrizione")) & "]]></DESC>"
                                Risp = Risp & "<MSGMODPREN><![CDATA[" & StringaZeroSeNullo(MsgModPren) & "]]></MSGMODPREN>"
                                Risp = Risp & "<ATTPREN>" & BW_CStr(AttPren) & "</ATTPREN>"
                                Risp = Risp & "<SEDISP>" & BW_CStr(SeDisp) & "</SEDISP>"
                                Risp = Risp & "<PREN>" & BW_CStr(op) & "</PREN>"
                                Risp = Risp & "<IDGRUPPO>" & BW_CStr(IDGruppoNew) & "</IDGRUPPO>"
                                Risp = Risp & "<GRUPPO><![CDATA[" & StringaZeroSeNullo(DescGruppoNew) & "]]></GRUPPO>"
                                Risp = Risp & "<SITOWEB><![CDATA[" & LinkZeroSeNullo(Rs("SitoWeb")) & "]]></SITOWEB>"
                                Risp = Risp & "<VIDEOLINK><![CDATA[" & LinkZeroSeNullo(Rs("VideoLink")) & "]]></VIDEOLINK>"
                                Risp = Risp + Voci
                                Risp = Risp & "</CORSO>"

                            Else
                                ' Grouped activity with no filter, first copy: written under the
                                ' full-list pseudo-group.
                                Risp = Risp & "<CORSO>"
                                Risp = Risp + "<IDCORSO>" + Rs("Attivita") + "</IDCORSO>"
                                Risp = Risp & "<DESC><![CDATA[" & StringaZeroSeNullo(Rs("Descrizione")) & "]]></DESC>"
                                Risp = Risp & "<MSGMODPREN><![CDATA[" & StringaZeroSeNullo(MsgModPren) & "]]></MSGMODPREN>"
                                Risp = Risp & "<ATTPREN>" & BW_CStr(AttPren) & "</ATTPREN>"
                                Risp = Risp & "<SEDISP>" & BW_CStr(SeDisp) & "</SEDISP>"
                                Risp = Risp & "<PREN>" & BW_CStr(op) & "</PREN>"
                                Risp = Risp & "<IDGRUPPO>" & BW_CStr(IDGruppoNew) & "</IDGRUPPO>"
                                Risp = Risp & "<GRUPPO><![CDATA[" & StringaZeroSeNullo(DescGruppoNew) & "]]></GRUPPO>"
                                Risp = Risp & "<SITOWEB><![CDATA[" & LinkZeroSeNullo(Rs("SitoWeb")) & "]]></SITOWEB>"
                                Risp = Risp & "<VIDEOLINK><![CDATA[" & LinkZeroSeNullo(Rs("VideoLink")) & "]]></VIDEOLINK>"
                                Risp = Risp + Voci
                                Risp = Risp & "</CORSO>"

                                ' Second copy of the same activity, identical except that IDGRUPPO
                                ' and GRUPPO come from its own web group.
                                Risp = Risp & "<CORSO>"
                                Risp = Risp + "<IDCORSO>" + Rs("Attivita") + "</IDCORSO>"
                                Risp = Risp & "<DESC><![CDATA[" & StringaZeroSeNullo(Rs("Descrizione")) & "]]></DESC>"
                                Risp = Risp & "<MSGMODPREN><![CDATA[" & StringaZeroSeNullo(MsgModPren) & "]]></MSGMODPREN>"
                                Risp = Risp & "<ATTPREN>" & BW_CStr(AttPren) & "</ATTPREN>"
                                Risp = Risp & "<SEDISP>" & BW_CStr(SeDisp) & "</SEDISP>"
                                Risp = Risp & "<PREN>" & BW_CStr(op) & "</PREN>"
                                Risp = Risp & "<IDGRUPPO>" & BW_CStr(IDGruppoMod) & "</IDGRUPPO>"
                                Risp = Risp & "<GRUPPO><![CDATA[" & StringaZeroSeNullo(DescGruppo) & "]]></GRUPPO>"
                                Risp = Risp & "<SITOWEB><![CDATA[" & LinkZeroSeNullo(Rs("SitoWeb")) & "]]></SITOWEB>"
                                Risp = Risp & "<VIDEOLINK><![CDATA[" & LinkZeroSeNullo(Rs("VideoLink")) & "]]></VIDEOLINK>"
                                Risp = Risp + Voci
                                Risp = Risp & "</CORSO>"
                            End If

                        ElseIf IDGruppo = "0" Then
                            ' With IDGruppo "0", every activity is written once under the
                            ' pseudo-group, whatever its real group is.
                            Risp = Risp & "<CORSO>"
                            Risp = Risp + "<IDCORSO>" + Rs("Attivita") + "</IDCORSO>"
                            Risp = Risp & "<DESC><![CDATA[" & StringaZeroSeNullo(Rs("Descrizione")) & "]]></DESC>"
                            Risp = Risp & "<MSGMODPREN><![CDATA[" & StringaZeroSeNullo(MsgModPren) & "]]></MSGMODPREN>"
                            Risp = Risp & "<ATTPREN>" & BW_CStr(AttPren) & "</ATTPREN>"
                            Risp = Risp & "<SEDISP>" & BW_CStr(SeDisp) & "</SEDISP>"
                            Risp = Risp & "<PREN>" & BW_CStr(op) & "</PREN>"
                            Risp = Risp & "<IDGRUPPO>" & BW_CStr(IDGruppoNew) & "</IDGRUPPO>"
                            Risp = Risp & "<GRUPPO><![CDATA[" & StringaZeroSeNullo(DescGruppoNew) & "]]></GRUPPO>"
                            Risp = Risp & "<SITOWEB><![CDATA[" & LinkZeroSeNullo(Rs("SitoWeb")) & "]]></SITOWEB>"
                            Risp = Risp & "<VIDEOLINK><![CDATA[" & LinkZeroSeNullo(Rs("VideoLink")) & "]]></VIDEOLINK>"
                            Risp = Risp + Voci
                            Risp = Risp & "</CORSO>"
                        Else
                            ' Reached only when IDGruppo named a specific group and this
                            ' activity's group matched it, so it is written under that group.
                            Risp = Risp & "<CORSO>"
                            Risp = Risp + "<IDCORSO>" + Rs("Attivita") + "</IDCORSO>"
                            Risp = Risp & "<DESC><![CDATA[" & StringaZeroSeNullo(Rs("Descrizione")) & "]]></DESC>"
                            Risp = Risp & "<MSGMODPREN><![CDATA[" & StringaZeroSeNullo(MsgModPren) & "]]></MSGMODPREN>"
                            Risp = Risp & "<ATTPREN>" & BW_CStr(AttPren) & "</ATTPREN>"
                            Risp = Risp & "<SEDISP>" & BW_CStr(SeDisp) & "</SEDISP>"
                            Risp = Risp & "<PREN>" & BW_CStr(op) & "</PREN>"
                            Risp = Risp & "<IDGRUPPO>" & BW_CStr(IDGruppoMod) & "</IDGRUPPO>"
                            Risp = Risp & "<GRUPPO><![CDATA[" & StringaZeroSeNullo(DescGruppo) & "]]></GRUPPO>"
                            Risp = Risp & "<SITOWEB><![CDATA[" & LinkZeroSeNullo(Rs("SitoWeb")) & "]]></SITOWEB>"
                            Risp = Risp & "<VIDEOLINK><![CDATA[" & LinkZeroSeNullo(Rs("VideoLink")) & "]]></VIDEOLINK>"
                            Risp = Risp + Voci
                            Risp = Risp & "</CORSO>"
                        End If

                    End If
                Loop
            Else
                ' Placeholder CORSO for an empty result, with every element empty. It is not
                ' emitted when rows existed but the group filter skipped them all; in that case
                ' CORSI holds no CORSO.
                Risp = Risp & "<CORSO>"
                Risp = Risp & "<IDCORSO></IDCORSO>"
                Risp = Risp & "<DESC></DESC>"
                Risp = Risp & "<MSGMODPREN></MSGMODPREN>"
                Risp = Risp & "<ATTPREN></ATTPREN>"
                Risp = Risp & "<SEDISP></SEDISP>"
                Risp = Risp & "<PREN></PREN>"
                Risp = Risp & "<IDGRUPPO></IDGRUPPO>"
                Risp = Risp & "<GRUPPO></GRUPPO>"
                Risp = Risp & "<SITOWEB></SITOWEB>"
                Risp = Risp & "<VIDEOLINK></VIDEOLINK>"
                Risp = Risp & "</CORSO>"
            End If

            ' On an exception this Close is skipped and control goes straight to Catch.
            Rs.Close()
        Catch EX As Exception
            ' On failure ESITO becomes 0 and ERRMSG carries the exception text. Whatever CORSO
            ' elements were already built stay in the reply.
            TuttoOK = 0
            MsgErrore = EX.Message.ToString
            ' The log line combines the function name, the VB Err number and the message.
            WriteLog("Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
        Finally
            ' Runs on success and on failure alike, so the reply always ends with ESITO, ERRMSG
            ' and the closing CORSI tag.
            Risp = Risp & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            Risp = Risp & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
            Risp = Risp & "</CORSI>"
            Elenco_Attivita = Risp

            ' Only the local references are cleared here.
            Rs = Nothing
            Cs = Nothing

            ' cnGlob is closed whenever it is open at this point.
            If cnGlob.State = ConnectionState.Open Then
                cnGlob.Close()
            End If
        End Try
    End Function

End Class
