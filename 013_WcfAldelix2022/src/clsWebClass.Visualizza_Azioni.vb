Imports System.Data.SqlClient
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.Web.Script.Serialization

Partial Public Class clsWebClass

    ''' <summary>
    ''' Builds an XML summary of staff actions and quotes (Testate_Preventivi) for the day Datarif,
    ''' both overall and per staff member. Rows are first copied into a shared work table tagged
    ''' with a session number, then counted from there, then deleted. The result is a &lt;CRM&gt;
    ''' document that Finally closes with &lt;ESITO&gt; and &lt;ERRMSG&gt;, on success and after an
    ''' error.
    ''' </summary>
    Public Function Visualizza_Azioni(ByRef Datarif As String) As String
        Dim NomeFunzione As String = "Visualizza_Azioni"
        Dim MySql As String
        Dim MyReader As SqlDataReader
        Dim MyReaderDett As SqlDataReader
        Dim RitornoEsito As String

        ' The new ID_Sessione is stored in the class field, and every read and the final delete
        ' filter on it, so this call counts and removes only the rows it copied.
        ID_Sessione = Genera_Random()
        Dim StrSessione = " ID_Sessione=" & ID_Sessione
        Dim DataBase As Date = Format(Date.Today, "dd/MM/yyyy")


        ' The whole result is one growing string; the root tag is opened here and closed in
        ' Finally.
        RitornoEsito = "<CRM>"
        Try
            ' The shared cnGlob connection is opened here if needed and closed again in Finally.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' MsgErrore is cleared so that a successful call returns an empty ERRMSG.
            TuttoOK = 1
            MsgErrore = Nothing


            ' Modalita 1 rows are client actions. The copy runs once per staff table, each joined
            ' on its own code column, and the INNER JOIN keeps only actions whose Codice is found
            ' in that table. An action is copied when it was either scheduled or carried out on
            ' Datarif.
            MySql = "INSERT INTO wTmp_AzioniGiornaliere_SQL (Modalita, Codice_Cliente, Codice, IndTipologia, Eseguita, Data_Azione, Data_Effettuata, Cognome, Nome, ID_Sessione) " &
                    " SELECT 1, Gestione_Azioni_Clienti.Codice_Cliente, Gestione_Azioni_Clienti.Codice, Gestione_Azioni_Clienti.Tipo_Azione, Gestione_Azioni_Clienti.Eseguita, " &
                    "Gestione_Azioni_Clienti.Data_Azione, Gestione_Azioni_Clienti.Data_Eseguita, Anagrafica_Consulenti.Cognome, Anagrafica_Consulenti.Nome, " & ID_Sessione &
                    " FROM Gestione_Azioni_Clienti INNER JOIN Anagrafica_Consulenti ON Gestione_Azioni_Clienti.Codice=Anagrafica_Consulenti.Codice_Consulente " &
                    " WHERE (Gestione_Azioni_Clienti.Data_Azione=" & Data_SqlQ(Datarif) & " OR Gestione_Azioni_Clienti.Data_Eseguita=" & Data_SqlQ(Datarif) & ")"
            ' Each copy is a separate statement, so an error in a later one leaves the earlier
            ' rows in place until the cleanup in Catch.
            RunCommandFromSQL(MySql, Nothing, 30)

            MySql = "INSERT INTO wTmp_AzioniGiornaliere_SQL (Modalita, Codice_Cliente, Codice, IndTipologia, Eseguita, Data_Azione, Data_Effettuata, Cognome, Nome, ID_Sessione) " &
                    " SELECT 1, Gestione_Azioni_Clienti.Codice_Cliente, Gestione_Azioni_Clienti.Codice, Gestione_Azioni_Clienti.Tipo_Azione, Gestione_Azioni_Clienti.Eseguita, " &
                    "Gestione_Azioni_Clienti.Data_Azione, Gestione_Azioni_Clienti.Data_Eseguita, Anagrafica_Istruttori.Cognome, Anagrafica_Istruttori.Nome, " & ID_Sessione &
                    " FROM Gestione_Azioni_Clienti INNER JOIN Anagrafica_Istruttori ON Gestione_Azioni_Clienti.Codice=Anagrafica_Istruttori.Codice_Istruttore " &
                    " WHERE (Gestione_Azioni_Clienti.Data_Azione=" & Data_SqlQ(Datarif) & " OR Gestione_Azioni_Clienti.Data_Eseguita=" & Data_SqlQ(Datarif) & ")"
            RunCommandFromSQL(MySql, Nothing, 30)

            MySql = "INSERT INTO wTmp_AzioniGiornaliere_SQL (Modalita, Codice_Cliente, Codice, IndTipologia, Eseguita, Data_Azione, Data_Effettuata, Cognome, Nome, ID_Sessione) " &
                    " SELECT 1, Gestione_Azioni_Clienti.Codice_Cliente, Gestione_Azioni_Clienti.Codice, Gestione_Azioni_Clienti.Tipo_Azione, Gestione_Azioni_Clienti.Eseguita, " &
                    "Gestione_Azioni_Clienti.Data_Azione, Gestione_Azioni_Clienti.Data_Eseguita, Anagrafica_Fisioterapisti.Cognome, Anagrafica_Fisioterapisti.Nome, " & ID_Sessione &
                    " FROM Gestione_Azioni_Clienti INNER JOIN Anagrafica_Fisioterapisti ON Gestione_Azioni_Clienti.Codice=Anagrafica_Fisioterapisti.Codice_Fisioterapista " &
                    " WHERE (Gestione_Azioni_Clienti.Data_Azione=" & Data_SqlQ(Datarif) & " OR Gestione_Azioni_Clienti.Data_Eseguita=" & Data_SqlQ(Datarif) & ")"
            RunCommandFromSQL(MySql, Nothing, 30)

            MySql = "INSERT INTO wTmp_AzioniGiornaliere_SQL (Modalita, Codice_Cliente, Codice, IndTipologia, Eseguita, Data_Azione, Data_Effettuata, Cognome, Nome, ID_Sessione) " &
                    " SELECT 1, Gestione_Azioni_Clienti.Codice_Cliente, Gestione_Azioni_Clienti.Codice, Gestione_Azioni_Clienti.Tipo_Azione, Gestione_Azioni_Clienti.Eseguita, " &
                    "Gestione_Azioni_Clienti.Data_Azione, Gestione_Azioni_Clienti.Data_Eseguita, Anagrafica_Estetisti.Cognome, Anagrafica_Estetisti.Nome, " & ID_Sessione &
                    " FROM Gestione_Azioni_Clienti INNER JOIN Anagrafica_Estetisti ON Gestione_Azioni_Clienti.Codice=Anagrafica_Estetisti.Codice_Estetista " &
                    " WHERE (Gestione_Azioni_Clienti.Data_Azione=" & Data_SqlQ(Datarif) & " OR Gestione_Azioni_Clienti.Data_Eseguita=" & Data_SqlQ(Datarif) & ")"
            RunCommandFromSQL(MySql, Nothing, 30)

            ' Modalita 2 rows are quotes registered, confirmed or ending on Datarif; Confermato
            ' goes into Eseguita and Data_Fine into Data_Efficacia. The join to Righe_Preventivi
            ' keeps only quotes with at least one line and repeats the header once per line, and
            ' DISTINCT folds these back into one row per quote.
            MySql = "INSERT INTO wTmp_AzioniGiornaliere_SQL (Modalita, ID, Codice_Cliente, Data_Azione, Data_Effettuata, Data_Efficacia, Eseguita, Codice, Cognome, Nome, ID_Sessione) " &
                    " SELECT DISTINCT 2, Testate_Preventivi.ID_Preventivo, Testate_Preventivi.Codice_Cliente, Testate_Preventivi.Data_Reg, Testate_Preventivi.Data_Confermato, " &
                    "Testate_Preventivi.Data_Fine, Testate_Preventivi.Confermato, Testate_Preventivi.Codice_Consulente, Anagrafica_Consulenti.Cognome, Anagrafica_Consulenti.Nome, " & ID_Sessione &
                    " FROM Testate_Preventivi INNER JOIN Anagrafica_Consulenti ON Testate_Preventivi.Codice_Consulente=Anagrafica_Consulenti.Codice_Consulente" &
                    " INNER JOIN Righe_Preventivi ON Testate_Preventivi.ID_Preventivo=Righe_Preventivi.ID_Preventivo " &
                    " WHERE Testate_Preventivi.Data_Reg=" & Data_SqlQ(Datarif) & " OR Testate_Preventivi.Data_Confermato=" & Data_SqlQ(Datarif) & " OR Testate_Preventivi.Data_Fine=" & Data_SqlQ(Datarif)
            RunCommandFromSQL(MySql, Nothing, 30)

            ' Same quote copy, matched against Anagrafica_Istruttori.
            MySql = "INSERT INTO wTmp_AzioniGiornaliere_SQL (Modalita, ID, Codice_Cliente, Data_Azione, Data_Effettuata, Data_Efficacia, Eseguita, Codice, Cognome, Nome, ID_Sessione) " &
                    " SELECT DISTINCT 2, Testate_Preventivi.ID_Preventivo, Testate_Preventivi.Codice_Cliente, Testate_Preventivi.Data_Reg, Testate_Preventivi.Data_Confermato, " &
                    "Testate_Preventivi.Data_Fine, Testate_Preventivi.Confermato, Testate_Preventivi.Codice_Consulente, Anagrafica_Istruttori.Cognome, Anagrafica_Istruttori.Nome, " & ID_Sessione &
                    " FROM Testate_Preventivi INNER JOIN Anagrafica_Istruttori ON Testate_Preventivi.Codice_Consulente=Anagrafica_Istruttori.Codice_Istruttore" &
                    " INNER JOIN Righe_Preventivi ON Testate_Preventivi.ID_Preventivo=Righe_Preventivi.ID_Preventivo " &
                    " WHERE Testate_Preventivi.Data_Reg=" & Data_SqlQ(Datarif) & " OR Testate_Preventivi.Data_Confermato=" & Data_SqlQ(Datarif) & " OR Testate_Preventivi.Data_Fine=" & Data_SqlQ(Datarif)
            RunCommandFromSQL(MySql, Nothing, 30)

            MySql = "INSERT INTO wTmp_AzioniGiornaliere_SQL (Modalita, ID, Codice_Cliente, Data_Azione, Data_Effettuata, Data_Efficacia, Eseguita, Codice, Cognome, Nome, ID_Sessione) " &
                    " SELECT DISTINCT 2, Testate_Preventivi.ID_Preventivo, Testate_Preventivi.Codice_Cliente, Testate_Preventivi.Data_Reg, Testate_Preventivi.Data_Confermato, " &
                    "Testate_Preventivi.Data_Fine, Testate_Preventivi.Confermato, Testate_Preventivi.Codice_Consulente, Anagrafica_Fisioterapisti.Cognome, Anagrafica_Fisioterapisti.Nome, " & ID_Sessione &
                    " FROM Testate_Preventivi INNER JOIN Anagrafica_Fisioterapisti ON Testate_Preventivi.Codice_Consulente=Anagrafica_Fisioterapisti.Codice_Fisioterapista" &
                    " INNER JOIN Righe_Preventivi ON Testate_Preventivi.ID_Preventivo=Righe_Preventivi.ID_Preventivo " &
                    " WHERE Testate_Preventivi.Data_Reg=" & Data_SqlQ(Datarif) & " OR Testate_Preventivi.Data_Confermato=" & Data_SqlQ(Datarif) & " OR Testate_Preventivi.Data_Fine=" & Data_SqlQ(Datarif)
            RunCommandFromSQL(MySql, Nothing, 30)

            MySql = "INSERT INTO wTmp_AzioniGiornaliere_SQL (Modalita, ID, Codice_Cliente, Data_Azione, Data_Effettuata, Data_Efficacia, Eseguita, Codice, Cognome, Nome, ID_Sessione) " &
                    " SELECT DISTINCT 2, Testate_Preventivi.ID_Preventivo, Testate_Preventivi.Codice_Cliente, Testate_Preventivi.Data_Reg, Testate_Preventivi.Data_Confermato, " &
                    "Testate_Preventivi.Data_Fine, Testate_Preventivi.Confermato, Testate_Preventivi.Codice_Consulente, Anagrafica_Estetisti.Cognome, Anagrafica_Estetisti.Nome, " & ID_Sessione &
                    " FROM Testate_Preventivi INNER JOIN Anagrafica_Estetisti ON Testate_Preventivi.Codice_Consulente=Anagrafica_Estetisti.Codice_Estetista" &
                    " INNER JOIN Righe_Preventivi ON Testate_Preventivi.ID_Preventivo=Righe_Preventivi.ID_Preventivo " &
                    " WHERE Testate_Preventivi.Data_Reg=" & Data_SqlQ(Datarif) & " OR Testate_Preventivi.Data_Confermato=" & Data_SqlQ(Datarif) & " OR Testate_Preventivi.Data_Fine=" & Data_SqlQ(Datarif)
            RunCommandFromSQL(MySql, Nothing, 30)

            ' Overall action counts. TotAzioni counts actions scheduled for the day, TotEseguite
            ' those carried out that day whatever their schedule, and TotNoEseguite those
            ' scheduled for the day but not done by its end. An action scheduled and done on the
            ' day counts in the first two; one scheduled earlier and done on the day counts only
            ' in TotEseguite; one scheduled on the day and done later counts in the first and
            ' third.
            MySql = "SELECT IsNull(Sum(CASE WHEN Data_Azione=" & Data_SqlQ(Datarif) & " THEN 1 ELSE 0 END),0) AS TotAzioni, " &
                    " IsNull(Sum(CASE WHEN Data_Effettuata=" & Data_SqlQ(Datarif) & " THEN 1 ELSE 0 END),0) AS TotEseguite, " &
                    " IsNull(Sum(CASE WHEN Data_Azione=" & Data_SqlQ(Datarif) & " AND (Data_Effettuata Is Null OR Data_Effettuata>" & Data_SqlQ(Datarif) & ") THEN 1 ELSE 0 END),0) AS TotNoEseguite " &
                    " FROM wTmp_AzioniGiornaliere " &
                    " WHERE Modalita=1 " & " AND " & StrSessione

            ' IsNull around each Sum turns an empty session into zeros instead of NULL. The
            ' aggregate without GROUP BY still returns one row, so the three tags are always
            ' written.
            MyReader = GetReaderFromSQL(MySql, Nothing, 30)
            If MyReader.HasRows Then

                Do While MyReader.Read

                    RitornoEsito += "<TOTAZIONI>" & BW_CStr(MyReader("TotAzioni")) & "</TOTAZIONI>"
                    RitornoEsito += "<TOTAZIONISI>" & BW_CStr(MyReader("TotEseguite")) & "</TOTAZIONISI>"
                    RitornoEsito += "<TOTAZIONINO>" & BW_CStr(MyReader("TotNoEseguite")) & "</TOTAZIONINO>"

                    Exit Do
                Loop
            End If
            MyReader.Close()

            ' Quote counts: TotPrev counts quotes registered on the day, TotPrevPB those
            ' registered and confirmed the same day, TotPrevC those confirmed on the day, and
            ' TotPrevInScad those ending on the day with Eseguita (Confermato) still 0.
            MySql = "SELECT IsNull(Sum(CASE WHEN Data_Azione=" & Data_SqlQ(Datarif) & " THEN 1 ELSE 0 END),0) AS TotPrev, " &
                    " IsNull(Sum(CASE WHEN Data_Azione=" & Data_SqlQ(Datarif) & " AND Data_Effettuata=" & Data_SqlQ(Datarif) & " THEN 1 ELSE 0 END),0) AS TotPrevPB, " &
                    " IsNull(Sum(CASE WHEN Data_Effettuata=" & Data_SqlQ(Datarif) & " THEN 1 ELSE 0 END),0) AS TotPrevC, " &
                    " IsNull(Sum(CASE WHEN Data_Efficacia=" & Data_SqlQ(Datarif) & " AND Eseguita=0 THEN 1 ELSE 0 END),0) AS TotPrevInScad " &
                    " FROM wTmp_AzioniGiornaliere " &
                    " WHERE Modalita=2 " & " AND " & StrSessione

            MyReader = GetReaderFromSQL(MySql, Nothing, 30)
            If MyReader.HasRows Then

                Do While MyReader.Read

                    RitornoEsito += "<TOTPREV>" & BW_CStr(MyReader("TotPrev")) & "</TOTPREV>"
                    RitornoEsito += "<TOTPREVPB>" & BW_CStr(MyReader("TotPrevPB")) & "</TOTPREVPB>"
                    RitornoEsito += "<TOTPREVC>" & BW_CStr(MyReader("TotPrevC")) & "</TOTPREVC>"
                    RitornoEsito += "<TOTPREVINSCAD>" & BW_CStr(MyReader("TotPrevInScad")) & "</TOTPREVINSCAD>"

                    Exit Do
                Loop
            End If
            MyReader.Close()

            ' Produces one ADDETTO element per distinct staff code and name across both kinds of
            ' rows, ordered by surname. The per-member queries below run while this reader is
            ' still open.
            MySql = "SELECT Codice, Cognome, Nome " &
                    " FROM wTmp_AzioniGiornaliere " &
                    " WHERE " & StrSessione & " GROUP BY Codice, Cognome, Nome " & " ORDER BY Cognome"

            MyReader = GetReaderFromSQL(MySql, Nothing, 30)
            If MyReader.HasRows Then

                Do While MyReader.Read

                    RitornoEsito += "<ADDETTO>"
                    ' Codice is written as plain text, while the names are wrapped in CDATA, so
                    ' characters such as & or < in them do not break the XML.
                    RitornoEsito = RitornoEsito + "<CODICE>" + MyReader("Codice") + "</CODICE>"
                    RitornoEsito += "<COGNOME><![CDATA[" & StringaZeroSeNullo(MyReader("Cognome")) & "]]></COGNOME>"
                    RitornoEsito += "<NOME><![CDATA[" & StringaZeroSeNullo(MyReader("Nome")) & "]]></NOME>"

                    ' Same three action counts as the overall ones, limited to this staff member.
                    MySql = "SELECT IsNull(Sum(CASE WHEN Data_Azione=" & Data_SqlQ(Datarif) & " THEN 1 ELSE 0 END),0) AS TotAzioni, " &
                            " IsNull(Sum(CASE WHEN Data_Effettuata=" & Data_SqlQ(Datarif) & " THEN 1 ELSE 0 END),0) AS TotEseguite, " &
                            " IsNull(Sum(CASE WHEN Data_Azione=" & Data_SqlQ(Datarif) & " AND (Data_Effettuata Is Null OR Data_Effettuata>" & Data_SqlQ(Datarif) & ") THEN 1 ELSE 0 END),0) AS TotNoEseguite " &
                            " FROM wTmp_AzioniGiornaliere " &
                            " WHERE Modalita=1 AND Codice=" & CChrQ(MyReader("Codice")) & " AND " & StrSessione

                    MyReaderDett = GetReaderFromSQL(MySql, Nothing, 30)
                    If MyReaderDett.HasRows Then

                        Do While MyReaderDett.Read

                            RitornoEsito += "<TOTAZIONICOD>" & BW_CStr(MyReaderDett("TotAzioni")) & "</TOTAZIONICOD>"
                            RitornoEsito += "<TOTAZIONISICOD>" & BW_CStr(MyReaderDett("TotEseguite")) & "</TOTAZIONISICOD>"
                            RitornoEsito += "<TOTAZIONINOCOD>" & BW_CStr(MyReaderDett("TotNoEseguite")) & "</TOTAZIONINOCOD>"

                            Exit Do
                        Loop
                    End If
                    MyReaderDett.Close()

                    ' Breakdown by action type for this member: one AZIONE element per
                    ' IndTipologia, with its description from Anagrafica_Azioni. Types missing
                    ' from that table are dropped by the INNER JOIN.
                    MySql = "SELECT wTmp_AzioniGiornaliere.IndTipologia, Anagrafica_Azioni.Descrizione, " &
                            " IsNull(Sum(CASE WHEN Data_Azione=" & Data_SqlQ(Datarif) & " THEN 1 ELSE 0 END),0) AS TotAzioni, " &
                            " IsNull(Sum(CASE WHEN Data_Effettuata=" & Data_SqlQ(Datarif) & " THEN 1 ELSE 0 END),0) AS TotEseguite, " &
                            " IsNull(Sum(CASE WHEN Data_Azione=" & Data_SqlQ(Datarif) & " AND (Data_Effettuata Is Null OR Data_Effettuata>" & Data_SqlQ(Datarif) & ") THEN 1 ELSE 0 END),0) AS TotNoEseguite " &
                            " FROM wTmp_AzioniGiornaliere" &
                            " INNER JOIN Anagrafica_Azioni ON wTmp_AzioniGiornaliere.IndTipologia=Anagrafica_Azioni.Cd_Azione " &
                            " WHERE wTmp_AzioniGiornaliere.Modalita=1 AND wTmp_AzioniGiornaliere.Codice=" & CChrQ(MyReader("Codice")) & " AND " & StrSessione &
                            " GROUP BY wTmp_AzioniGiornaliere.IndTipologia, Anagrafica_Azioni.Descrizione " &
                            " ORDER BY Anagrafica_Azioni.Descrizione"

                    ' Unlike the single-row totals, this loop has no Exit Do and emits every type
                    ' returned.
                    MyReaderDett = GetReaderFromSQL(MySql, Nothing, 30)
                    If MyReaderDett.HasRows Then

                        Do While MyReaderDett.Read

                            RitornoEsito += "<AZIONE>"
                            RitornoEsito += "<TIPO>" & BW_CStr(MyReaderDett("IndTipologia")) & "</TIPO>"
                            RitornoEsito += "<DESCRIZI><![CDATA[" & StringaZeroSeNullo(MyReaderDett("Descrizione")) & "]]></DESCRIZI>"
                            RitornoEsito += "<TOTAZIONE>" & BW_CStr(MyReaderDett("TotAzioni")) & "</TOTAZIONE>"
                            RitornoEsito += "<TOTAZIONESI>" & BW_CStr(MyReaderDett("TotEseguite")) & "</TOTAZIONESI>"
                            RitornoEsito += "<TOTAZIONENO>" & BW_CStr(MyReaderDett("TotNoEseguite")) & "</TOTAZIONENO>"

                            RitornoEsito += "</AZIONE>"
                        Loop
                    End If
                    MyReaderDett.Close()

                    ' Same four quote counts limited to this member, wrapped in PREVENTIVI.
                    ' Because the aggregate always returns one row, a member with only actions
                    ' still gets the element, filled with zeros.
                    MySql = "SELECT IsNull(Sum(CASE WHEN Data_Azione=" & Data_SqlQ(Datarif) & " THEN 1 ELSE 0 END),0) AS TotPrev, " &
                            " IsNull(Sum(CASE WHEN Data_Azione=" & Data_SqlQ(Datarif) & " AND Data_Effettuata=" & Data_SqlQ(Datarif) & " THEN 1 ELSE 0 END),0) AS TotPrevPB, " &
                            " IsNull(Sum(CASE WHEN Data_Effettuata=" & Data_SqlQ(Datarif) & " THEN 1 ELSE 0 END),0) AS TotPrevC, " &
                            " IsNull(Sum(CASE WHEN Data_Efficacia=" & Data_SqlQ(Datarif) & " AND Eseguita=0 THEN 1 ELSE 0 END),0) AS TotPrevInScad " &
                            " FROM wTmp_AzioniGiornaliere " &
                            " WHERE Modalita=2 AND Codice=" & CChrQ(MyReader("Codice")) & " AND " & StrSessione

                    MyReaderDett = GetReaderFromSQL(MySql, Nothing, 30)
                    If MyReaderDett.HasRows Then

                        Do While MyReaderDett.Read

                            RitornoEsito += "<PREVENTIVI>"
                            RitornoEsito += "<PREV>" & BW_CStr(MyReaderDett("TotPrev")) & "</PREV>"
                            RitornoEsito += "<PREVPB>" & BW_CStr(MyReaderDett("TotPrevPB")) & "</PREVPB>"
                            RitornoEsito += "<PREVC>" & BW_CStr(MyReaderDett("TotPrevC")) & "</PREVC>"
                            RitornoEsito += "<PREVINSCAD>" & BW_CStr(MyReaderDett("TotPrevInScad")) & "</PREVINSCAD>"
                            RitornoEsito += "</PREVENTIVI>"

                            Exit Do
                        Loop
                    End If
                    MyReaderDett.Close()


                    RitornoEsito += "</ADDETTO>"
                Loop
            End If
            MyReader.Close()

            ' Removes this call's rows from the work table once all counts have been read.
            MySql = "DELETE FROM wTmp_AzioniGiornaliere_SQL WHERE " & StrSessione
            RunCommandFromSQL(MySql, Nothing, 30)

        Catch ex As Exception
            ' On error the partial XML is kept, and TuttoOK 0 and the message are reported through
            ' ESITO and ERRMSG. The session rows are still deleted, and a failure of that cleanup
            ' is swallowed so it cannot replace the first error.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
            Try
                RunCommandFromSQL("DELETE FROM wTmp_AzioniGiornaliere_SQL WHERE " & StrSessione, Nothing, 30)
            Catch
            End Try

        Finally

            ' Runs on success and on error, so every call ends with ESITO (1 or 0), ERRMSG and the
            ' closing root tag.
            Dim RitornoXML As String = RitornoEsito
            RitornoXML += "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            RitornoXML += "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
            RitornoXML += "</CRM>"

            Visualizza_Azioni = RitornoXML
            MyReader = Nothing
            MyReaderDett = Nothing

            ' The connection is closed at the end of every call; the check at the start of this
            ' method reopens it on the next call.
            If cnGlob.State = ConnectionState.Open Then
                cnGlob.Close()
            End If

        End Try

    End Function

End Class
