' Builds XML strings for a web service from SQL Server data: a list of courses and services with
' their web groups, and a customer's upcoming recovery sessions. Both methods open the shared
' connection cnGlob if needed and reset the shared MsgErrore and TuttoOK flags. They then read
' rows through reader helpers and append elements to a string. Their Finally blocks always append
' ESITO and ERRMSG, close the root element and close cnGlob. A caller therefore gets closed
' output, with TuttoOK 0 and the exception message when any step throws.
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports System.Data.OleDb
Imports System.Net.Mail
Imports System.Math
Imports System.Security.Cryptography

Partial Public Class clsWebClass

    ''' <summary>
    ''' Returns an ELENCO document listing active, web-listed courses and services that have not yet
    ''' ended. Each activity appears once under group 0, labelled ELENCO COMPLETO. When
    ''' Gruppi_Dettaglio_Web links it to a group, it appears once more under that group, so a client
    ''' can build both a full list and a grouped list from one reply.
    ''' </summary>
    Public Function Elenco_Gruppi_Web(ByRef op As String, ByRef Cliente As String, ByRef IDCentro As String) As String
        Dim strXMLEsito As String
        Dim strSQL As String
        Dim myPrenotabile As Short

        Dim rec As SqlDataReader
        Dim rec1 As SqlDataReader
        Dim NomeFunzione As String
        Dim WFDataEmi As String
        Dim WStato_Cliente As Object
        Dim WGruppo As Object
        Dim WDesGruppo As Object
        Dim WCD_Gruppo As Object
        Dim WID_Gruppo As Object

        NomeFunzione = "Elenco_Gruppi_Web"
        ' Today's date as dd/MM/yyyy; passed through Data_SqlQ, it drops items whose Data_Fine has
        ' passed, while a null Data_Fine means the item has no end.
        WFDataEmi = Format(Today, "dd/MM/yyyy")


        strXMLEsito = "<ELENCO>"
        Try

            ' cnGlob is shared by the class; it is opened only when not already open and is closed
            ' again in Finally.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If
            ' Reset before any work so an earlier call's error does not carry into this reply's
            ' ESITO and ERRMSG.
            MsgErrore = Nothing
            TuttoOK = 1

            WStato_Cliente = DLookUpQ("Stato", "Anagrafica_Clienti", "Codice_Cliente=" & CChrQ(Cliente))

            ' Fixed group id and label used for the first copy of every activity.
            WID_Gruppo = "0"
            WGruppo = " ELENCO COMPLETO"

            ' op is compared with 1 and 2, and only these cases build a query. The two cases
            ' differ only in that case 1 also requires Anagrafica_Corsi.APrenotazione=-1, so
            ' courses not flagged for booking drop out while services are listed the same way.
            Select Case op
                Case 1 '--- Per Settore/Attivita/Servizio
                    strSQL = "SELECT DISTINCT Anagrafica_Corsi.Codice_Corso AS Attivita, Anagrafica_Corsi.Descrizione, Anagrafica_Corsi.Pren_ADebito_Web, Anagrafica_Corsi.Gratuito " &
                        " FROM Anagrafica_Corsi INNER JOIN Orario_Istruttori_Corsi ON Anagrafica_Corsi.Codice_Corso=Orario_Istruttori_Corsi.Codice_Corso " &
                        " WHERE Anagrafica_Corsi.Attivo<>0 AND Anagrafica_Corsi.APrenotazione=-1 AND Anagrafica_Corsi.Web_List<>0" &
                        " AND (Anagrafica_Corsi.Data_Fine Is Null OR Anagrafica_Corsi.Data_Fine>=" & Data_SqlQ(WFDataEmi) & ")"
                    ' With a centre given (not empty and not "0"), only items bound to that centre
                    ' or to Codice_Centro_Web 0 are kept; an empty or "0" IDCentro lists items of
                    ' every centre.
                    If Not Nullo_Vuoto(IDCentro) And IDCentro <> "0" Then
                        strSQL = strSQL & " AND (Anagrafica_Corsi.Codice_Centro_Web=0 OR Anagrafica_Corsi.Codice_Centro_Web=" & Num_SqlQ(IDCentro) & ")"
                    End If
                    ' UNION merges courses and services into one Attivita column and removes
                    ' duplicate rows, and the ORDER BY appended after it sorts the merged set by
                    ' Descrizione.
                    strSQL = strSQL & " UNION SELECT DISTINCT Anagrafica_Servizi.Codice_Servizio AS Attivita, Anagrafica_Servizi.Descrizione, Anagrafica_Servizi.Pren_ADebito_Web, Anagrafica_Servizi.Gratuito " &
                        " FROM Anagrafica_Servizi INNER JOIN Orario_Servizi ON Anagrafica_Servizi.Codice_Servizio=Orario_Servizi.Codice_Servizio " &
                        " WHERE Anagrafica_Servizi.Attivo<>0 AND Anagrafica_Servizi.Web_List<>0" &
                        " AND (Anagrafica_Servizi.Data_Fine Is Null OR Anagrafica_Servizi.Data_Fine>=" & Data_SqlQ(WFDataEmi) & ")"
                    If Not Nullo_Vuoto(IDCentro) And IDCentro <> "0" Then
                        strSQL = strSQL & " AND (Anagrafica_Servizi.Codice_Centro_Web=0 OR Anagrafica_Servizi.Codice_Centro_Web=" & Num_SqlQ(IDCentro) & ")"
                    End If
                    strSQL = strSQL & " ORDER BY Descrizione"
                Case 2
                    strSQL = "SELECT DISTINCT Anagrafica_Corsi.Codice_Corso AS Attivita, Anagrafica_Corsi.Descrizione, Anagrafica_Corsi.Pren_ADebito_Web, Anagrafica_Corsi.Gratuito " &
                        " FROM Anagrafica_Corsi INNER JOIN Orario_Istruttori_Corsi ON Anagrafica_Corsi.Codice_Corso=Orario_Istruttori_Corsi.Codice_Corso " &
                        " WHERE Anagrafica_Corsi.Attivo<>0 AND Anagrafica_Corsi.Web_List<>0" &
                        " AND (Anagrafica_Corsi.Data_Fine Is Null OR Anagrafica_Corsi.Data_Fine>=" & Data_SqlQ(WFDataEmi) & ")"
                    If Not Nullo_Vuoto(IDCentro) And IDCentro <> "0" Then
                        strSQL = strSQL & " AND (Anagrafica_Corsi.Codice_Centro_Web=0 OR Anagrafica_Corsi.Codice_Centro_Web=" & Num_SqlQ(IDCentro) & ")"
                    End If
                    strSQL = strSQL & " UNION SELECT DISTINCT Anagrafica_Servizi.Codice_Servizio AS Attivita, Anagrafica_Servizi.Descrizione, Anagrafica_Servizi.Pren_ADebito_Web, Anagrafica_Servizi.Gratuito " &
                        " FROM Anagrafica_Servizi INNER JOIN Orario_Servizi ON Anagrafica_Servizi.Codice_Servizio=Orario_Servizi.Codice_Servizio " &
                        " WHERE Anagrafica_Servizi.Attivo<>0 AND Anagrafica_Servizi.Web_List<>0" &
                        " AND (Anagrafica_Servizi.Data_Fine Is Null OR Anagrafica_Servizi.Data_Fine>=" & Data_SqlQ(WFDataEmi) & ")"
                    If Not Nullo_Vuoto(IDCentro) And IDCentro <> "0" Then
                        strSQL = strSQL & " AND (Anagrafica_Servizi.Codice_Centro_Web=0 OR Anagrafica_Servizi.Codice_Centro_Web=" & Num_SqlQ(IDCentro) & ")"
                    End If
                    strSQL = strSQL & " ORDER BY Descrizione"
            End Select
            rec = GetReaderFromSQL(strSQL, Nothing, 30)
            If rec.HasRows Then
                While rec.Read
                    ' Per activity, looks up its web group, with the activity code quoted into the
                    ' SQL text by CChrQ.
                    strSQL = "SELECT Tabella_Gruppi_Web.Cd_Gruppo, Tabella_Gruppi_Web.Gruppo " &
                        " FROM Tabella_Gruppi_Web INNER JOIN Gruppi_Dettaglio_Web ON Tabella_Gruppi_Web.Cd_Gruppo=Gruppi_Dettaglio_Web.Cd_Gruppo " &
                        " WHERE Gruppi_Dettaglio_Web.Codice=" & CChrQ(rec("Attivita"))
                    rec1 = GetReaderFromSQL(strSQL, Nothing, 30)
                    If rec1.HasRows Then
                        ' Only the first matching row is used: Exit While leaves after one read,
                        ' so an activity linked to several groups is listed under just one of
                        ' them, in the order the server returns.
                        While rec1.Read
                            WCD_Gruppo = CStr(rec1("Cd_Gruppo"))
                            WDesGruppo = rec1("Gruppo")
                            Exit While
                        End While
                    Else
                        ' No group found; WDesGruppo may still hold the previous activity's group
                        ' name, but it is not written because the second element is skipped.
                        WCD_Gruppo = "0"
                    End If
                    ' Closed on each pass before the next lookup opens a new reader.
                    rec1.Close()

                    ' Every emitted activity is marked bookable with -1.
                    myPrenotabile = -1

                    strXMLEsito &= "<ATTIVITA>"
                    strXMLEsito = strXMLEsito + "<CODICE>" + rec("Attivita") + "</CODICE>"
                    strXMLEsito &= "<DESC><![CDATA[" & StringaZeroSeNullo(rec("Descrizione")) & "]]></DESC>"
                    strXMLEsito &= "<ATTPREN>" & BW_CStr(myPrenotabile) & "</ATTPREN>"
                    strXMLEsito &= "<IDGRUPPO>" & BW_CStr(WID_Gruppo) & "</IDGRUPPO>"
                    strXMLEsito &= "<GRUPPO><![CDATA[" & StringaZeroSeNullo(WGruppo) & "]]></GRUPPO>"
                    strXMLEsito &= "</ATTIVITA>"

                    ' Second copy of the same activity, this time under its own group id and name.
                    If WCD_Gruppo <> "0" Then
                        strXMLEsito &= "<ATTIVITA>"
                        strXMLEsito = strXMLEsito + "<CODICE>" + rec("Attivita") + "</CODICE>"
                        strXMLEsito &= "<DESC><![CDATA[" & StringaZeroSeNullo(rec("Descrizione")) & "]]></DESC>"
                        strXMLEsito &= "<ATTPREN>" & BW_CStr(myPrenotabile) & "</ATTPREN>"
                        strXMLEsito &= "<IDGRUPPO>" & BW_CStr(WCD_Gruppo) & "</IDGRUPPO>"
                        strXMLEsito &= "<GRUPPO><![CDATA[" & StringaZeroSeNullo(WDesGruppo) & "]]></GRUPPO>"
                        strXMLEsito &= "</ATTIVITA>"
                    End If
                End While
            Else
                ' When the query succeeds but finds nothing, a single ATTIVITA with empty fields
                ' is sent, so the reply still holds one ATTIVITA element.
                strXMLEsito &= "<ATTIVITA>"
                strXMLEsito &= "<CODICE></CODICE>"
                strXMLEsito &= "<DESC></DESC>"
                strXMLEsito &= "<ATTPREN></ATTPREN>"
                strXMLEsito &= "<IDGRUPPO></IDGRUPPO>"
                strXMLEsito &= "<GRUPPO></GRUPPO>"
                strXMLEsito &= "</ATTIVITA>"
            End If
            rec.Close()

        Catch ex As Exception
            ' Error path: TuttoOK 0 and the message reach the reply through Finally, and the
            ' failure is logged with the function name.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString()
            WriteLog("Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
        Finally

            ' Runs on both paths, so the root element is always closed; ATTIVITA elements built
            ' before an exception stay in the reply.
            strXMLEsito &= "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            strXMLEsito &= "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"

            strXMLEsito &= "</ELENCO>"

            ' Result assigned inside Finally through the function name, so it is returned on both
            ' paths.
            Elenco_Gruppi_Web = strXMLEsito

            rec = Nothing
            rec1 = Nothing

            ' Closes the shared connection whether or not this call opened it.
            If cnGlob.State = ConnectionState.Open Then
                cnGlob.Close()
            End If

        End Try
    End Function

    ''' <summary>
    ''' Returns a RECUPERI document of the customer's recovery sessions still to come. Each
    ''' Clienti_Recuperi_Corsi row is joined with every weekly slot of its course, so one recovery
    ''' ID can yield several RECUPERO elements, one per slot, each with its own date and start and
    ''' end times.
    ''' </summary>
    Public Function Elenco_Attivita_Rec(ByRef Cliente As String, ByRef ID_Iscrizione As String, ByRef ID_Aggiunta As String) As String
        Dim strXMLEsito As String
        Dim strSQL As String
        Dim DaOre As Object
        Dim AOre As Object
        Dim DataRec As Object

        Dim rec As SqlDataReader
        Dim NomeFunzione As String
        Dim WFDataEmi As String

        NomeFunzione = "Elenco_Attivita_Rec"
        WFDataEmi = Format(Today, "dd/MM/yyyy")


        strXMLEsito = "<RECUPERI>"
        Try

            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If
            MsgErrore = Nothing
            TuttoOK = 1


            ' Cliente is bound as parameter @p0 through ParamSQL. Rows are sorted by weekday, then
            ' start time, and only recoveries whose Data_Fine is today or later are read.
            strSQL = "SELECT Clienti_Recuperi_Corsi.ID, Clienti_Recuperi_Corsi.Codice_Corso AS Attivita, Anagrafica_Corsi.Descrizione, Clienti_Recuperi_Corsi.Data_Inizio, Clienti_Recuperi_Corsi.Data_Fine, Orario_Istruttori_Corsi.GiornoSettimana, Orario_Istruttori_Corsi.DaOre, Orario_Istruttori_Corsi.AOre, Clienti_Recuperi_Corsi.Note_Recupero " &
                " FROM Clienti_Recuperi_Corsi INNER JOIN Anagrafica_Corsi ON Clienti_Recuperi_Corsi.Codice_Corso=Anagrafica_Corsi.Codice_Corso" &
                " INNER JOIN Orario_Istruttori_Corsi ON Anagrafica_Corsi.Codice_Corso=Orario_Istruttori_Corsi.Codice_Corso " &
                " WHERE Clienti_Recuperi_Corsi.Codice_Cliente=@p0 AND Clienti_Recuperi_Corsi.Data_Fine>=" & Data_SqlQ(WFDataEmi) & " ORDER BY Orario_Istruttori_Corsi.GiornoSettimana, Orario_Istruttori_Corsi.DaOre"
            rec = ParamSQL(0, strSQL, Cliente)
            If rec.HasRows Then
                While rec.Read
                    ' Session date is Data_Inizio moved forward by GiornoSettimana - 1 days: with
                    ' GiornoSettimana 3 the session falls two days after Data_Inizio, and with 1
                    ' on Data_Inizio itself.
                    DataRec = DateAdd("d", rec("GiornoSettimana") - 1, rec("Data_Inizio"))
                    DataRec = Format(CDate(DataRec), "dd/MM/yyyy")
                    ' Times use a 24-hour clock, so a DaOre of half past two in the afternoon
                    ' becomes 14:30.
                    DaOre = Format(rec("DaOre"), "HH:mm")
                    AOre = Format(rec("AOre"), "HH:mm")

                    ' The query checks Data_Fine against today, so a row whose computed
                    ' session date has already passed is dropped here. A session falling today is
                    ' still listed.
                    If CDate(DataRec) >= CDate(WFDataEmi) Then
                        strXMLEsito &= "<RECUPERO>"
                        strXMLEsito = strXMLEsito & "<IDREC>" & rec("ID") & "</IDREC>"
                        strXMLEsito &= "<DESATTIVITA><![CDATA[" & StringaZeroSeNullo(rec("Descrizione")) & "]]></DESATTIVITA>"
                        strXMLEsito = strXMLEsito + "<DATA>" + DataRec + "</DATA>"
                        strXMLEsito = strXMLEsito + "<ORAINIZIO>" + DaOre + "</ORAINIZIO>"
                        strXMLEsito = strXMLEsito + "<ORAFINE>" + AOre + "</ORAFINE>"
                        strXMLEsito &= "<NOTEREC><![CDATA[" & StringaZeroSeNullo(rec("Note_Recupero")) & "]]></NOTEREC>"
                        strXMLEsito &= "</RECUPERO>"
                    End If
                End While
            End If
            ' No placeholder element here: an empty result yields RECUPERI holding only ESITO and
            ' ERRMSG.
            rec.Close()

        Catch ex As Exception
            ' Error path: the reply gets TuttoOK 0 and the exception message, and the failure is
            ' logged under this function's name.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString()
            WriteLog("Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
        Finally

            ' Appended on both paths, after any RECUPERO elements already built.
            strXMLEsito &= "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            strXMLEsito &= "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"

            strXMLEsito &= "</RECUPERI>"

            Elenco_Attivita_Rec = strXMLEsito

            rec = Nothing

            ' Closes the shared connection in every case, matching the first method.
            If cnGlob.State = ConnectionState.Open Then
                cnGlob.Close()
            End If

        End Try
    End Function

End Class
