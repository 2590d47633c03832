' Builds an XML answer listing the filter choices for a live calendar: with op "2" it lists the
' bookable activities (courses and services) with their web group, and with op "3" it lists the
' active staff assigned to them. It opens the shared connection cnGlob and builds a SQL text for
' the chosen op. It reads rows through GetReaderFromSQL and appends CDATA-wrapped elements inside
' a LISTA root. Errors are caught into TuttoOK and MsgErrore, and the Finally block appends ESITO
' and ERRMSG, closes the root and closes the connection, so an answer string is returned on
' failure too. Any other op yields only the status elements.
Imports System.ServiceModel.Web
Imports WcfAldelix2022.modCommonFun

Partial Public Class clsWebClass

#Region "Calendario"

    ''' <summary>
    ''' op picks the query ("2" activities, "3" staff). IDCentro narrows results by centre only when
    ''' it is not empty and not "0". Neither argument is modified despite being ByRef.
    ''' </summary>
    Public Function Caricamento_Calendario_Live_Filtri(ByRef op As String, ByRef IDCentro As String) As String
        Dim strMyAns As String
        Dim strFunzione As String = "Caricamento_Calendario_Live_Filtri"
        Dim sSQL As String
        Dim cmSQL As SqlClient.SqlCommand
        Dim dtrGen As SqlClient.SqlDataReader
        Dim dtrGen1 As SqlClient.SqlDataReader
        Dim StrData As String
        Dim StrOra As String

        Dim CodiceAd As String
        Dim DescrizioneAd As String
        Dim Attivo As Object
        Dim Tabellaad As String
        Dim Campoad As String

        Dim CodiceAt As String
        Dim DescrizioneAt As String
        Dim CdGruppo As String
        Dim Gruppo As String

        ' ID_Sessione is a class-level field and is overwritten on every call, before any database
        ' work.
        ID_Sessione = Genera_Random()

        strMyAns = "<LISTA>"

        Try
            ' cnGlob is shared state; it is opened here and closed in the Finally block. The
            ' second block reopens only if the first Open left the state other than Open.
            cnGlob.ConnectionString = strConnection
            cnGlob.Open()

            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' Today's date in dd/MM/yyyy is passed through Data_SqlQ so that items whose Data_Fine
            ' is already past are excluded.
            StrData = Format(Today, "dd/MM/yyyy")
            StrOra = Format(Now, "HH:mm")

            ' The status starts as success. Only the Catch block changes it, and the Finally block
            ' reports it.
            TuttoOK = 1
            MsgErrore = vbNullString

            Select Case op
                Case "2"
                    ' Four SELECTs joined by UNION. Grouped courses come first, then ungrouped
                    ' courses labelled Cd_Gruppo '0' / 'GENERICO', then the same two for services
                    ' with Tipo 3. Each needs an active, web-listed item with at least one
                    ' web-visible schedule linked to a structure. An activity appears once per
                    ' group it belongs to, or once as GENERICO when the LEFT JOIN finds no group
                    ' row (Codice Is Null), never both.
                    sSQL = "SELECT DISTINCT 2 AS Tipo, Anagrafica_Corsi.Codice_Corso AS Codice, Anagrafica_Corsi.Descrizione, Gruppi_Dettaglio_Web.Cd_Gruppo, Tabella_Gruppi_Web.Gruppo " & _
                            " FROM Anagrafica_Corsi INNER JOIN Orario_Istruttori_Corsi ON Anagrafica_Corsi.Codice_Corso=Orario_Istruttori_Corsi.Codice_Corso" & _
                            " INNER JOIN Corsi_Strutture ON Orario_Istruttori_Corsi.ID=Corsi_Strutture.ID_Corso" & _
                            " INNER JOIN Gruppi_Dettaglio_Web ON Anagrafica_Corsi.Codice_Corso=Gruppi_Dettaglio_Web.Codice" & _
                            " INNER JOIN Tabella_Gruppi_Web ON Gruppi_Dettaglio_Web.Cd_Gruppo=Tabella_Gruppi_Web.Cd_Gruppo " & _
                            " WHERE Anagrafica_Corsi.Attivo<>0 AND Anagrafica_Corsi.Web_List<>0" & _
                            " AND Orario_Istruttori_Corsi.Web_Vis<>0 AND Anagrafica_Corsi.Data_Fine>=" & Data_SqlQ(StrData)
                    ' Centre filter. With IDCentro "5", items with Codice_Centro_Web 0 or 5 are
                    ' kept, so items with 0 show in every centre. It is repeated after each branch
                    ' because each UNION branch has its own WHERE.
                    If Not Nullo_Vuoto(IDCentro) AndAlso IDCentro <> "0" Then
                        sSQL = sSQL & " AND (Anagrafica_Corsi.Codice_Centro_Web=0 OR Anagrafica_Corsi.Codice_Centro_Web=" & Num_SqlQ(IDCentro) & ")"
                    End If
                    sSQL = sSQL & " UNION SELECT DISTINCT 2 AS Tipo, Anagrafica_Corsi.Codice_Corso AS Codice, Anagrafica_Corsi.Descrizione, '0' AS Cd_Gruppo, 'GENERICO' AS Gruppo " & _
                            " FROM Anagrafica_Corsi INNER JOIN Orario_Istruttori_Corsi ON Anagrafica_Corsi.Codice_Corso=Orario_Istruttori_Corsi.Codice_Corso" & _
                            " INNER JOIN Corsi_Strutture ON Orario_Istruttori_Corsi.ID=Corsi_Strutture.ID_Corso" & _
                            " LEFT JOIN Gruppi_Dettaglio_Web ON Anagrafica_Corsi.Codice_Corso=Gruppi_Dettaglio_Web.Codice " & _
                            " WHERE Anagrafica_Corsi.Attivo<>0 AND Anagrafica_Corsi.Web_List<>0" & _
                            " AND Orario_Istruttori_Corsi.Web_Vis<>0 AND Anagrafica_Corsi.Data_Fine>=" & Data_SqlQ(StrData) & " AND Gruppi_Dettaglio_Web.Codice Is Null"
                    If Not Nullo_Vuoto(IDCentro) AndAlso IDCentro <> "0" Then
                        sSQL = sSQL & " AND (Anagrafica_Corsi.Codice_Centro_Web=0 OR Anagrafica_Corsi.Codice_Centro_Web=" & Num_SqlQ(IDCentro) & ")"
                    End If
                    sSQL = sSQL & " UNION SELECT DISTINCT 3 AS Tipo, Anagrafica_Servizi.Codice_Servizio AS Codice, Anagrafica_Servizi.Descrizione, Gruppi_Dettaglio_Web.Cd_Gruppo, Tabella_Gruppi_Web.Gruppo " & _
                            " FROM Anagrafica_Servizi INNER JOIN Orario_Servizi ON Anagrafica_Servizi.Codice_Servizio=Orario_Servizi.Codice_Servizio" & _
                            " INNER JOIN Servizi_Strutture_Righe ON Orario_Servizi.ID=Servizi_Strutture_Righe.ID_Servizio" & _
                            " INNER JOIN Gruppi_Dettaglio_Web ON Anagrafica_Servizi.Codice_Servizio=Gruppi_Dettaglio_Web.Codice" & _
                            " INNER JOIN Tabella_Gruppi_Web ON Gruppi_Dettaglio_Web.Cd_Gruppo=Tabella_Gruppi_Web.Cd_Gruppo " & _
                            " WHERE Anagrafica_Servizi.Attivo<>0 AND Anagrafica_Servizi.Web_List<>0" & _
                            " AND Orario_Servizi.Web_Vis<>0 AND Anagrafica_Servizi.Data_Fine>=" & Data_SqlQ(StrData)
                    If Not Nullo_Vuoto(IDCentro) AndAlso IDCentro <> "0" Then
                        sSQL = sSQL & " AND (Anagrafica_Servizi.Codice_Centro_Web=0 OR Anagrafica_Servizi.Codice_Centro_Web=" & Num_SqlQ(IDCentro) & ")"
                    End If
                    sSQL = sSQL & " UNION SELECT DISTINCT 3 AS Tipo, Anagrafica_Servizi.Codice_Servizio AS Codice, Anagrafica_Servizi.Descrizione, '0' AS Cd_Gruppo, 'GENERICO' AS Gruppo " & _
                            " FROM Anagrafica_Servizi INNER JOIN Orario_Servizi ON Anagrafica_Servizi.Codice_Servizio=Orario_Servizi.Codice_Servizio" & _
                            " INNER JOIN Servizi_Strutture_Righe ON Orario_Servizi.ID=Servizi_Strutture_Righe.ID_Servizio" & _
                            " LEFT JOIN Gruppi_Dettaglio_Web ON Anagrafica_Servizi.Codice_Servizio=Gruppi_Dettaglio_Web.Codice " & _
                            " WHERE Anagrafica_Servizi.Attivo<>0 AND Anagrafica_Servizi.Web_List<>0" & _
                            " AND Orario_Servizi.Web_Vis<>0 AND Anagrafica_Servizi.Data_Fine>=" & Data_SqlQ(StrData) & " AND Gruppi_Dettaglio_Web.Codice Is Null"
                    If Not Nullo_Vuoto(IDCentro) AndAlso IDCentro <> "0" Then
                        sSQL = sSQL & " AND (Anagrafica_Servizi.Codice_Centro_Web=0 OR Anagrafica_Servizi.Codice_Centro_Web=" & Num_SqlQ(IDCentro) & ")"
                    End If
                    ' ORDER BY sorts the whole union result, which works because every branch
                    ' exposes the column as Descrizione.
                    sSQL = sSQL + " ORDER BY Descrizione"
                    dtrGen = GetReaderFromSQL(sSQL, Nothing, 30)
                    If dtrGen.HasRows = True Then
                        While dtrGen.Read
                            ' The Tipo column is read by the query but not emitted. A course and a
                            ' service with the same code therefore produce two ATTIVITA entries
                            ' that cannot be told apart by type.
                            CodiceAt = dtrGen("Codice")
                            DescrizioneAt = dtrGen("Descrizione")
                            CdGruppo = dtrGen("Cd_Gruppo")
                            Gruppo = dtrGen("Gruppo")

                            ' One ATTIVITA element per row. CDATA keeps descriptions containing <
                            ' or & from breaking the XML.
                            strMyAns += "<ATTIVITA>"
                            strMyAns += "<CODATTIVITA><![CDATA[" & StringaZeroSeNullo(CodiceAt) & "]]></CODATTIVITA>"
                            strMyAns += "<DESATTIVITA><![CDATA[" & StringaZeroSeNullo(DescrizioneAt) & "]]></DESATTIVITA>"
                            strMyAns += "<CODAREA><![CDATA[" & StringaZeroSeNullo(CdGruppo) & "]]></CODAREA>"
                            strMyAns += "<DESAREA><![CDATA[" & StringaZeroSeNullo(Gruppo) & "]]></DESAREA>"
                            strMyAns += "</ATTIVITA>"
                        End While
                    End If
                    ' The reader is closed before the Finally block releases the connection.
                    dtrGen.Close()
                Case "3"
                    ' Staff codes (Tipologia, Codice) linked to schedules of web-listed courses
                    ' and services that end today or later. Unlike op "2", the Attivo flag of the
                    ' course or service is not checked here. The IN subquery is left open so the
                    ' centre filter can be appended inside it.
                    sSQL = "SELECT Corsi_Personale.Tipologia, Corsi_Personale.Codice " & _
                            " FROM Corsi_Personale " & _
                            " WHERE Corsi_Personale.ID_Corso In " & _
                            " (SELECT Orario_Istruttori_Corsi.ID " & _
                            " FROM Anagrafica_Corsi INNER JOIN Orario_Istruttori_Corsi ON Anagrafica_Corsi.Codice_Corso=Orario_Istruttori_Corsi.Codice_Corso" & _
                            " INNER JOIN Corsi_Strutture ON Orario_Istruttori_Corsi.ID=Corsi_Strutture.ID_Corso " & _
                            " WHERE Anagrafica_Corsi.Web_List<>0" & _
                            " AND Orario_Istruttori_Corsi.Web_Vis<>0 AND Anagrafica_Corsi.Data_Fine>=" & Data_SqlQ(StrData)
                    If Not Nullo_Vuoto(IDCentro) AndAlso IDCentro <> "0" Then
                        sSQL = sSQL & " AND (Anagrafica_Corsi.Codice_Centro_Web=0 OR Anagrafica_Corsi.Codice_Centro_Web=" & Num_SqlQ(IDCentro) & ")"
                    End If
                    ' This parenthesis closes the course subquery before the UNION. The UNION
                    ' removes duplicate Tipologia/Codice pairs, so a person linked to several
                    ' schedules is looked up once.
                    sSQL = sSQL & ") UNION " & _
                          "SELECT Servizi_Personale_Righe.Tipologia, Servizi_Personale_Righe.Codice " & _
                            " FROM Servizi_Personale_Righe " & _
                            " WHERE Servizi_Personale_Righe.ID_Servizio In " & _
                            " (SELECT Orario_Servizi.ID " & _
                            " FROM Anagrafica_Servizi INNER JOIN Orario_Servizi ON Anagrafica_Servizi.Codice_Servizio=Orario_Servizi.Codice_Servizio" & _
                            " INNER JOIN Servizi_Strutture_Righe ON Orario_Servizi.ID=Servizi_Strutture_Righe.ID_Servizio " & _
                            " WHERE Anagrafica_Servizi.Web_List<>0" & _
                            " AND Orario_Servizi.Web_Vis<>0 AND Anagrafica_Servizi.Data_Fine>=" & Data_SqlQ(StrData)
                    If Not Nullo_Vuoto(IDCentro) AndAlso IDCentro <> "0" Then
                        sSQL = sSQL & " AND (Anagrafica_Servizi.Codice_Centro_Web=0 OR Anagrafica_Servizi.Codice_Centro_Web=" & Num_SqlQ(IDCentro) & ")"
                    End If
                    ' This closes the service subquery opened above. Without it the SQL would be
                    ' unbalanced.
                    sSQL = sSQL + ")"
                    dtrGen = GetReaderFromSQL(sSQL, Nothing, 30)
                    If dtrGen.HasRows = True Then
                        While dtrGen.Read
                            ' Tipologia 1 to 4 selects the person table and its key column. Any
                            ' other value keeps the table and column set for the previous row.
                            Select Case dtrGen("Tipologia")
                                Case 1
                                    Tabellaad = "Anagrafica_Istruttori"
                                    Campoad = "Codice_Istruttore"
                                Case 2
                                    Tabellaad = "Anagrafica_Medici"
                                    Campoad = "Codice_Medico"
                                Case 3
                                    Tabellaad = "Anagrafica_Fisioterapisti"
                                    Campoad = "Codice_Fisioterapista"
                                Case 4
                                    Tabellaad = "Anagrafica_Estetisti"
                                    Campoad = "Codice_Estetista"
                            End Select
                            ' Attivo is reset to 0 so that a code with no matching person row
                            ' emits no ADDETTO element.
                            Attivo = 0
                            ' This builds a second query per staff row, with the code quoted
                            ' through CChrQ. TOP 1 and Exit While mean only the first match is
                            ' used.
                            sSQL = "Select TOP 1 " & Tabellaad & "." & Campoad & " As Codice, " & Tabellaad & ".Cognome, " & Tabellaad & ".Nome, " & Tabellaad & ".Attivo " & _
                                " FROM " & Tabellaad & " WHERE " & Tabellaad & "." & Campoad & "=" & CChrQ(dtrGen("Codice"))
                            dtrGen1 = GetReaderFromSQL(sSQL, Nothing, 30)
                            If dtrGen1.HasRows = True Then
                                While dtrGen1.Read
                                    CodiceAd = dtrGen1("Codice")
                                    ' The display name is built as Cognome, a space, then Nome.
                                    DescrizioneAd = dtrGen1("Cognome") & " " & dtrGen1("Nome")
                                    Attivo = dtrGen1("Attivo")
                                    Exit While
                                End While
                            End If
                            dtrGen1.Close()
                            ' Only persons whose Attivo is non-zero are written. Inactive staff
                            ' are skipped silently.
                            If Attivo <> 0 Then
                                strMyAns += "<ADDETTO>"
                                strMyAns += "<CODADDETTO><![CDATA[" & StringaZeroSeNullo(CodiceAd) & "]]></CODADDETTO>"
                                strMyAns += "<DESADDETTO><![CDATA[" & StringaZeroSeNullo(DescrizioneAd) & "]]></DESADDETTO>"
                                strMyAns += "</ADDETTO>"
                            End If
                        End While
                    End If
                    dtrGen.Close()
            End Select

        Catch ex As Exception
            ' On any exception the status drops to 0, the message is kept for ERRMSG, and the
            ' failure is logged with the function name.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & strFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
        Finally
            ' These lines run on both success and failure. ESITO carries 1 or 0 and ERRMSG carries
            ' the error text, which stays empty when no error occurred.
            strMyAns += "<ESITO>" + BW_CStr(TuttoOK) + "</ESITO>"
            strMyAns += "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
            strMyAns += "</LISTA>"
            ' The assembled string becomes the function result here, inside Finally, after the
            ' closing LISTA tag.
            Caricamento_Calendario_Live_Filtri = strMyAns
            ' The connection is closed only if it is open, so a failed Open does not raise a
            ' second error here.
            dtrGen = Nothing
            dtrGen1 = Nothing
            If cnGlob.State = ConnectionState.Open Then
                cnGlob.Close()
            End If
        End Try

    End Function

#End Region

End Class
