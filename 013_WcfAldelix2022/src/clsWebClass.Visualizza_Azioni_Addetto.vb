Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.UI
Imports System.Xml
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports System.Net.Mail
Imports MailKit.Net.Smtp
Imports MailKit.Security
Imports VB = Microsoft.VisualBasic

Partial Public Class clsWebClass

    Function Visualizza_Azioni_Addetto(ByRef Datarif As String, ByRef Addetto As String) As String

        ' Used only as the function name in the error log line written by the Catch block.
        Dim strStoredProc As String = "Visualizza_Azioni_Addetto"
        Dim strSQL As String
        Dim dtrCRM As SqlDataReader
        Dim dtrCRM1 As SqlDataReader
        Dim strCRM As String
        Dim Wh As String

        ' A fresh session id per call tags every temporary row this call inserts. All later reads
        ' and deletes filter on Wh, so other callers' rows in the work table are not mixed into
        ' this result.
        ID_Sessione = Genera_Random()
        Wh = " ID_Sessione=" & ID_Sessione

        Dim dtmdata As Date

        dtmdata = Format(Today, "dd/MM/yyyy")


        strCRM = "<CRM>"
        Try

            'Open connection.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' Success is assumed up front. The Catch block lowers it to 0, and the Finally block
            ' writes ESITO and ERRMSG in every case, so the caller always gets a complete CRM
            ' document.
            TuttoOK = 1
            MsgErrore = Nothing


            ' Modalita 1 rows hold the employee's client actions that were either scheduled or
            ' carried out on the reference date. The joins keep only actions whose client and
            ' action type both exist in their registries.
            strSQL = "INSERT INTO wTmp_AzioniGiornaliere_SQL (Modalita, Codice_Cliente, Codice, IndTipologia, Eseguita, Data_Azione, Data_Effettuata, Cognome, Nome, ID_Sessione) " &
                " SELECT 1, Gestione_Azioni_Clienti.Codice_Cliente, Gestione_Azioni_Clienti.Codice, Gestione_Azioni_Clienti.Tipo_Azione, Gestione_Azioni_Clienti.Eseguita, Gestione_Azioni_Clienti.Data_Azione, Gestione_Azioni_Clienti.Data_Eseguita, Anagrafica_Clienti.Cognome, Anagrafica_Clienti.Nome, " &
                ID_Sessione &
                " FROM Gestione_Azioni_Clienti INNER JOIN Anagrafica_Clienti ON Gestione_Azioni_Clienti.Codice_Cliente=Anagrafica_Clienti.Codice_Cliente INNER JOIN Anagrafica_Azioni ON Gestione_Azioni_Clienti.Tipo_Azione=Anagrafica_Azioni.Cd_Azione " &
                " WHERE Gestione_Azioni_Clienti.Codice=" & CChrQ(Addetto) & " AND (Gestione_Azioni_Clienti.Data_Azione=" & Data_SqlQ(Datarif) & " OR Gestione_Azioni_Clienti.Data_Eseguita=" & Data_SqlQ(Datarif) & ")"

            RunCommandFromSQL(strSQL, Nothing, 30)

            ' Modalita 2 rows hold the employee's quotes registered, confirmed or ending on the
            ' reference date. The quote columns are mapped onto the action columns: Data_Reg
            ' becomes Data_Azione, Data_Confermato becomes Data_Effettuata, Data_Fine becomes
            ' Data_Efficacia and Confermato becomes Eseguita. DISTINCT collapses the
            ' one-row-per-line join with Righe_Preventivi to one row per quote.
            strSQL = "INSERT INTO wTmp_AzioniGiornaliere_SQL (Modalita, ID, Codice_Cliente, Data_Azione, Data_Effettuata, Data_Efficacia, Eseguita, ID_Sessione) " &
                " SELECT DISTINCT 2, Testate_Preventivi.ID_Preventivo, Testate_Preventivi.Codice_Cliente, Testate_Preventivi.Data_Reg, Testate_Preventivi.Data_Confermato, Testate_Preventivi.Data_Fine, Testate_Preventivi.Confermato, " &
                ID_Sessione &
                " FROM Testate_Preventivi INNER JOIN Righe_Preventivi ON Testate_Preventivi.ID_Preventivo=Righe_Preventivi.ID_Preventivo " &
                " WHERE Testate_Preventivi.Codice_Consulente=" & CChrQ(Addetto) & " AND (Testate_Preventivi.Data_Reg=" & Data_SqlQ(Datarif) & " OR Testate_Preventivi.Data_Confermato=" & Data_SqlQ(Datarif) & " OR Testate_Preventivi.Data_Fine=" & Data_SqlQ(Datarif) & ")"

            RunCommandFromSQL(strSQL, Nothing, 30)

            '********  TOTALI GENERALI

            strSQL = "SELECT IsNull(Sum(CASE WHEN Data_Azione=" & Data_SqlQ(Datarif) & " THEN 1 ELSE 0 END),0) AS TotAzioni, " &
                " IsNull(Sum(CASE WHEN Data_Effettuata=" & Data_SqlQ(Datarif) & " THEN 1 ELSE 0 END),0) AS TotEseguite, " &
                " IsNull(Sum(CASE WHEN Data_Azione=" & Data_SqlQ(Datarif) & " AND (Data_Effettuata Is Null OR Data_Effettuata>" & Data_SqlQ(Datarif) & ") THEN 1 ELSE 0 END),0) AS TotNoEseguite " &
                " FROM wTmp_AzioniGiornaliere " &
                " WHERE Modalita=1 " &
                " AND " & Wh

            ' Counts for a date d. An action scheduled on d and not yet done counts in TotAzioni
            ' and TotNoEseguite. An action scheduled earlier but done on d counts only in
            ' TotEseguite. An action both scheduled and done on d counts in TotAzioni and
            ' TotEseguite.
            dtrCRM = GetReaderFromSQL(strSQL, Nothing, 30)

            If dtrCRM.HasRows Then
                Do While dtrCRM.Read
                    strCRM = strCRM & "<TOTAZIONI>" & BW_CStr(dtrCRM("TotAzioni")) & "</TOTAZIONI>"
                    strCRM = strCRM & "<TOTAZIONISI>" & BW_CStr(dtrCRM("TotEseguite")) & "</TOTAZIONISI>"
                    strCRM = strCRM & "<TOTAZIONINO>" & BW_CStr(dtrCRM("TotNoEseguite")) & "</TOTAZIONINO>"
                    ' The aggregate returns a single row, so only the first one is read.
                    Exit Do
                Loop
            End If
            dtrCRM.Close()

            strSQL = "SELECT wTmp_AzioniGiornaliere.IndTipologia, Anagrafica_Azioni.Descrizione, " &
                " IsNull(Sum(CASE WHEN Data_Azione=" & Data_SqlQ(Datarif) & " THEN 1 ELSE 0 END),0) AS TotAzioni, " &
                " IsNull(Sum(CASE WHEN Data_Effettuata=" & Data_SqlQ(Datarif) & " THEN 1 ELSE 0 END),0) AS TotEseguite, " &
                " IsNull(Sum(CASE WHEN Data_Azione=" & Data_SqlQ(Datarif) & " AND (Data_Effettuata Is Null OR Data_Effettuata>" & Data_SqlQ(Datarif) & ") THEN 1 ELSE 0 END),0) AS TotNoEseguite " &
                " FROM wTmp_AzioniGiornaliere INNER JOIN Anagrafica_Azioni ON wTmp_AzioniGiornaliere.IndTipologia=Anagrafica_Azioni.Cd_Azione " &
                " WHERE wTmp_AzioniGiornaliere.Modalita=1 " &
                " AND " & Wh &
                " GROUP BY wTmp_AzioniGiornaliere.IndTipologia, Anagrafica_Azioni.Descrizione " &
                " ORDER BY Anagrafica_Azioni.Descrizione"

            ' Gives the same three counts broken down per action type, ordered by the type
            ' description. Each group opens an AZIONE element.
            dtrCRM = GetReaderFromSQL(strSQL, Nothing, 30)

            If dtrCRM.HasRows Then
                Do While dtrCRM.Read
                    strCRM = strCRM & "<AZIONE>"
                    strCRM = strCRM & "<TIPO>" & BW_CStr(dtrCRM("IndTipologia")) & "</TIPO>"
                    strCRM = strCRM & "<DESCRIZI><![CDATA[" & StringaZeroSeNullo(dtrCRM("Descrizione")) & "]]></DESCRIZI>"
                    strCRM = strCRM & "<TOTAZIONE>" & BW_CStr(dtrCRM("TotAzioni")) & "</TOTAZIONE>"
                    strCRM = strCRM & "<TOTAZIONESI>" & BW_CStr(dtrCRM("TotEseguite")) & "</TOTAZIONESI>"
                    strCRM = strCRM & "<TOTAZIONENO>" & BW_CStr(dtrCRM("TotNoEseguite")) & "</TOTAZIONENO>"

                    ' For each action type, a second reader lists that type's clients by surname
                    ' while the outer reader is still open. This query filters on the type and the
                    ' session but not on Modalita.
                    strSQL = "SELECT wTmp_AzioniGiornaliere.IndTipologia, Anagrafica_Azioni.Descrizione, wTmp_AzioniGiornaliere.Codice_Cliente, wTmp_AzioniGiornaliere.Cognome, wTmp_AzioniGiornaliere.Nome, wTmp_AzioniGiornaliere.Eseguita " &
                        " FROM wTmp_AzioniGiornaliere INNER JOIN Anagrafica_Azioni ON wTmp_AzioniGiornaliere.IndTipologia=Anagrafica_Azioni.Cd_Azione " &
                        " WHERE wTmp_AzioniGiornaliere.IndTipologia=" & dtrCRM("IndTipologia") &
                        " AND " & Wh &
                        " ORDER BY wTmp_AzioniGiornaliere.Cognome"

                    dtrCRM1 = GetReaderFromSQL(strSQL, Nothing, 30)

                    If dtrCRM1.HasRows Then
                        Do While dtrCRM1.Read
                            strCRM = strCRM & "<CLIENTE>"
                            strCRM = strCRM & "<CODICE>" & BW_CStr(dtrCRM1("Codice_Cliente")) & "</CODICE>"
                            strCRM = strCRM & "<COGNOME><![CDATA[" & StringaZeroSeNullo(dtrCRM1("Cognome")) & "]]></COGNOME>"
                            strCRM = strCRM + "<NOME><![CDATA[" + dtrCRM1("Nome") + "]]></NOME>"
                            strCRM = strCRM & "<ESEGUITA>" & BW_CStr(dtrCRM1("Eseguita")) & "</ESEGUITA>"
                            strCRM = strCRM & "</CLIENTE>"
                        Loop
                    End If
                    ' The inner reader is closed before the next type's query reuses the variable.
                    dtrCRM1.Close()

                    strCRM = strCRM & "</AZIONE>"
                Loop
            End If
            dtrCRM.Close()

            '********  TOTALI GENERALI PREVENTIVI

            strSQL = "SELECT IsNull(Sum(CASE WHEN Data_Azione=" & Data_SqlQ(Datarif) & " THEN 1 ELSE 0 END),0) AS TotPrev, " &
                " IsNull(Sum(CASE WHEN Data_Azione=" & Data_SqlQ(Datarif) & " AND Data_Effettuata=" & Data_SqlQ(Datarif) & " THEN 1 ELSE 0 END),0) AS TotPrevPB, " &
                " IsNull(Sum(CASE WHEN Data_Effettuata=" & Data_SqlQ(Datarif) & " THEN 1 ELSE 0 END),0) AS TotPrevC, " &
                " IsNull(Sum(CASE WHEN Data_Efficacia=" & Data_SqlQ(Datarif) & " AND Eseguita=0 THEN 1 ELSE 0 END),0) AS TotPrevInScad " &
                " FROM wTmp_AzioniGiornaliere " &
                " WHERE Modalita=2 " &
                " AND " & Wh

            ' Quote totals for date d. TotPrev counts quotes registered on d. TotPrevPB counts
            ' quotes registered and confirmed on d. TotPrevC counts quotes confirmed on d.
            ' TotPrevInScad counts unconfirmed quotes whose end date is d.
            dtrCRM1 = GetReaderFromSQL(strSQL, Nothing, 30)

            If dtrCRM1.HasRows Then
                Do While dtrCRM1.Read
                    strCRM = strCRM & "<PREVENTIVI>"
                    strCRM = strCRM & "<TOTPREV>" & BW_CStr(dtrCRM1("TotPrev")) & "</TOTPREV>"
                    strCRM = strCRM & "<TOTPREVPB>" & BW_CStr(dtrCRM1("TotPrevPB")) & "</TOTPREVPB>"
                    strCRM = strCRM & "<TOTPREVC>" & BW_CStr(dtrCRM1("TotPrevC")) & "</TOTPREVC>"
                    strCRM = strCRM & "<TOTPREVINSCAD>" & BW_CStr(dtrCRM1("TotPrevInScad")) & "</TOTPREVINSCAD>"
                    strCRM = strCRM & "</PREVENTIVI>"
                    Exit Do
                Loop
            End If
            dtrCRM1.Close()

            ' The session's temporary rows are removed once the XML has been built.
            strSQL = "DELETE FROM wTmp_AzioniGiornaliere_SQL WHERE " & Wh
            RunCommandFromSQL(strSQL, Nothing, 30)

        Catch Exp As Exception

            'esito KO
            TuttoOK = 0
            MsgErrore = Exp.Message.ToString()

            ' The failure is only logged; the caller learns of it through ESITO 0 and ERRMSG.
            Dim strMsgLog As String = "Funzione: " & strStoredProc & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore
            WriteLog(strMsgLog)

        Finally

            'Generate xml.
            strCRM = strCRM & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            strCRM = strCRM & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"

            strCRM = strCRM & "</CRM>"

            ' The return value is set before cleanup, so a failure during cleanup cannot change
            ' what the caller receives.
            Visualizza_Azioni_Addetto = strCRM

            ' Cleanup errors are swallowed so the connection still gets closed. The session delete
            ' is repeated here so that rows left by a call that failed midway are removed too.
            Try
                If dtrCRM IsNot Nothing AndAlso Not dtrCRM.IsClosed Then dtrCRM.Close()
                If dtrCRM1 IsNot Nothing AndAlso Not dtrCRM1.IsClosed Then dtrCRM1.Close()
                If cnGlob.State = ConnectionState.Open Then
                    strSQL = "DELETE FROM wTmp_AzioniGiornaliere_SQL WHERE " & Wh
                    RunCommandFromSQL(strSQL, Nothing, 30)
                End If
            Catch
            End Try

            dtrCRM = Nothing
            dtrCRM1 = Nothing

            'Close connection.
            If cnGlob.State = ConnectionState.Open Then
                ' Closing here is paired with the open at the start of the Try block, so each call
                ' leaves the shared connection closed.
                cnGlob.Close()
            End If

        End Try

    End Function
End Class
