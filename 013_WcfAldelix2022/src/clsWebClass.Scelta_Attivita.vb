' Builds an XML list of bookable choices for one activity code and returns it as a string. The
' code's first two characters pick a query: courses (CS) and services (SE) list either the item
' itself or its active staff and sub-structures, and structures (ST) list their sub-structures.
' Each row becomes a VOCE element inside a VOCI root. An ESITO flag and an ERRMSG text are
' appended on success and on failure alike. The method relies on the class-level cnGlob connection
' and the TuttoOK and MsgErrore status fields, and resets those fields and closes the connection
' on every call.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient

Partial Public Class clsWebClass
    ''' <summary>
    ''' Attivita is taken ByRef but is only read, never reassigned. A code such as "CS012" selects
    ''' the course branch through its prefix, and the whole string is used as the key in every WHERE
    ''' clause.
    ''' </summary>
    Function Scelta_Attivita(ByRef Attivita As String) As String
        Dim NomeFunzione As String = "Scelta_Attivita"
        Dim strSQL As String
        Dim sDatiPren As String
        Dim rsTemp As SqlDataReader
        ' Doubling single quotes lets the code sit inside the '...' literals below, so a value
        ' like O'X becomes O''X and does not end the SQL string early.
        Dim sAttivitaSQL As String = Replace(Attivita, "'", "''")
        ' This value is set before the Try so that an exception thrown before the reset below
        ' still leaves an opening tag for the Finally block to close.
        sDatiPren = "<VOCI>"

        Try
            ' This open happens inside the Try, so an exception here still ends in the XML
            ' envelope.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' These class-level status fields are reset per call, so a failure left over from an
            ' earlier call cannot leak into this result.
            MsgErrore = Nothing
            TuttoOK = 1
            sDatiPren = "<VOCI>"
            ' Only the prefixes CS, SE and ST assign strSQL, so any other prefix reaches
            ' GetReaderFromSQL with no query built here.
            Select Case Left(Attivita, 2)
                Case "CS"
                    ' A match in the timetable table makes the course its own single entry, with
                    ' blank staff and sub-structure. The code compares DExistsQ's result with 1
                    ' exactly.
                    If DExistsQ("*", "Orario_Istruttori_Corsi", "Codice_Corso='" & sAttivitaSQL & "'") = 1 Then
                        strSQL = "SELECT Anagrafica_Corsi.Codice_Corso AS Attivita" & _
                                       ", '' AS Codice_Personale" & _
                                       ", '' AS Cd_SubStruttura" & _
                                       ", Anagrafica_Corsi.Descrizione AS Descrizi " & _
                                       " FROM Anagrafica_Corsi " & _
                                       " WHERE Anagrafica_Corsi.Codice_Corso='" & sAttivitaSQL & "'"
                    Else
                        ' Each UNION ALL branch returns the same four columns in the same order:
                        ' Attivita, Codice_Personale, Cd_SubStruttura and Descrizi. The ''
                        ' placeholders keep the shapes equal, and the reader loop reads these
                        ' aliases by name. The four staff branches join Attivita_Personale to a
                        ' different registry table and keep only rows with Attivo<>0. The last
                        ' branch adds sub-structures only when the LEFT JOIN finds no
                        ' Attivita_Personale row at all for the code. So if every linked person is
                        ' inactive, neither staff nor sub-structures are returned.
                        strSQL = "SELECT Anagrafica_Corsi.Codice_Corso AS Attivita" & _
                                       ", Attivita_Personale.Codice_Personale" & _
                                       ", '' AS Cd_SubStruttura" & _
                                       ", Anagrafica_Istruttori.Cognome + ' ' + Anagrafica_Istruttori.Nome AS Descrizi " & _
                                       " FROM Anagrafica_Corsi INNER JOIN Attivita_Personale ON Anagrafica_Corsi.Codice_Corso=Attivita_Personale.Codice INNER JOIN Anagrafica_Istruttori ON Attivita_Personale.Codice_Personale=Anagrafica_Istruttori.Codice_Istruttore " & _
                                       " WHERE Anagrafica_Corsi.Codice_Corso='" & sAttivitaSQL & "' AND Anagrafica_Istruttori.Attivo<>0 " & _
                                       " UNION ALL SELECT Anagrafica_Corsi.Codice_Corso AS Attivita" & _
                                       ", Attivita_Personale.Codice_Personale" & _
                                       ", '' AS Cd_SubStruttura" & _
                                       ", Anagrafica_Medici.Cognome + ' ' + Anagrafica_Medici.Nome AS Descrizi " & _
                                       " FROM Anagrafica_Corsi INNER JOIN Attivita_Personale ON Anagrafica_Corsi.Codice_Corso=Attivita_Personale.Codice INNER JOIN Anagrafica_Medici ON Attivita_Personale.Codice_Personale=Anagrafica_Medici.Codice_Medico " & _
                                       " WHERE Anagrafica_Corsi.Codice_Corso='" & sAttivitaSQL & "' AND Anagrafica_Medici.Attivo<>0 " & _
                                       " UNION ALL SELECT Anagrafica_Corsi.Codice_Corso AS Attivita" & _
                                       ", Attivita_Personale.Codice_Personale" & _
                                       ", '' AS Cd_SubStruttura" & _
                                       ", Anagrafica_Fisioterapisti.Cognome + ' ' + Anagrafica_Fisioterapisti.Nome AS Descrizi " & _
                                       " FROM Anagrafica_Corsi INNER JOIN Attivita_Personale ON Anagrafica_Corsi.Codice_Corso=Attivita_Personale.Codice INNER JOIN Anagrafica_Fisioterapisti ON Attivita_Personale.Codice_Personale=Anagrafica_Fisioterapisti.Codice_Fisioterapista " & _
                                       " WHERE Anagrafica_Corsi.Codice_Corso='" & sAttivitaSQL & "' AND Anagrafica_Fisioterapisti.Attivo<>0 " & _
                                       " UNION ALL SELECT Anagrafica_Corsi.Codice_Corso AS Attivita" & _
                                       ", Attivita_Personale.Codice_Personale" & _
                                       ", '' AS Cd_SubStruttura" & _
                                       ", Anagrafica_Estetisti.Cognome + ' ' + Anagrafica_Estetisti.Nome AS Descrizi " & _
                                       " FROM Anagrafica_Corsi INNER JOIN Attivita_Personale ON Anagrafica_Corsi.Codice_Corso=Attivita_Personale.Codice INNER JOIN Anagrafica_Estetisti ON Attivita_Personale.Codice_Personale=Anagrafica_Estetisti.Codice_Estetista " & _
                                       " WHERE Anagrafica_Corsi.Codice_Corso='" & sAttivitaSQL & "' AND Anagrafica_Estetisti.Attivo<>0 " & _
                                       " UNION ALL SELECT Anagrafica_Corsi.Codice_Corso AS Attivita" & _
                                       ", '' AS Codice_Personale" & _
                                       ", Attivita_Strutture.Cd_SubStruttura" & _
                                       ", Anagrafica_SubStrutture.Descrizione AS Descrizi " & _
                                       " FROM Anagrafica_Corsi LEFT JOIN Attivita_Personale ON Anagrafica_Corsi.Codice_Corso=Attivita_Personale.Codice INNER JOIN Attivita_Strutture ON Anagrafica_Corsi.Codice_Corso=Attivita_Strutture.Codice INNER JOIN Anagrafica_SubStrutture ON Attivita_Strutture.Cd_SubStruttura=Anagrafica_SubStrutture.Cd_SubStruttura " & _
                                       " WHERE Anagrafica_Corsi.Codice_Corso='" & sAttivitaSQL & "' AND Attivita_Personale.Codice Is Null " & _
                                       " ORDER BY Descrizi"
                    End If
                ' This mirrors the CS branch on the services tables, with Orario_Servizi deciding
                ' whether the service stands alone.
                Case "SE"
                    If DExistsQ("*", "Orario_Servizi", "Codice_Servizio='" & sAttivitaSQL & "'") = 1 Then
                        strSQL = "SELECT Anagrafica_Servizi.Codice_Servizio AS Attivita" & _
                                           ", '' AS Codice_Personale" & _
                                           ", '' AS Cd_SubStruttura" & _
                                           ", Anagrafica_Servizi.Descrizione AS Descrizi " & _
                                           " FROM Anagrafica_Servizi " & _
                                           " WHERE Anagrafica_Servizi.Codice_Servizio='" & sAttivitaSQL & "'"
                    Else
                        ' These are the same five branches as the course query, keyed on
                        ' Codice_Servizio. Because UNION ALL keeps duplicates, a person linked
                        ' under the same code in two registry tables yields two rows, all sorted
                        ' together by Descrizi.
                        strSQL = "SELECT Anagrafica_Servizi.Codice_Servizio AS Attivita" & _
                                           ", Attivita_Personale.Codice_Personale" & _
                                           ", '' AS Cd_SubStruttura" & _
                                           ", Anagrafica_Istruttori.Cognome + ' ' + Anagrafica_Istruttori.Nome AS Descrizi " & _
                                           " FROM Anagrafica_Servizi INNER JOIN Attivita_Personale ON Anagrafica_Servizi.Codice_Servizio=Attivita_Personale.Codice INNER JOIN Anagrafica_Istruttori ON Attivita_Personale.Codice_Personale=Anagrafica_Istruttori.Codice_Istruttore " & _
                                           " WHERE Anagrafica_Servizi.Codice_Servizio='" & sAttivitaSQL & "' AND Anagrafica_Istruttori.Attivo<>0 " & _
                                           " UNION ALL SELECT Anagrafica_Servizi.Codice_Servizio AS Attivita" & _
                                           ", Attivita_Personale.Codice_Personale" & _
                                           ", '' AS Cd_SubStruttura" & _
                                           ", Anagrafica_Medici.Cognome + ' ' + Anagrafica_Medici.Nome AS Descrizi " & _
                                           " FROM Anagrafica_Servizi INNER JOIN Attivita_Personale ON Anagrafica_Servizi.Codice_Servizio=Attivita_Personale.Codice INNER JOIN Anagrafica_Medici ON Attivita_Personale.Codice_Personale=Anagrafica_Medici.Codice_Medico " & _
                                           " WHERE Anagrafica_Servizi.Codice_Servizio='" & sAttivitaSQL & "' AND Anagrafica_Medici.Attivo<>0 " & _
                                           " UNION ALL SELECT Anagrafica_Servizi.Codice_Servizio AS Attivita" & _
                                           ", Attivita_Personale.Codice_Personale" & _
                                           ", '' AS Cd_SubStruttura" & _
                                           ", Anagrafica_Fisioterapisti.Cognome + ' ' + Anagrafica_Fisioterapisti.Nome AS Descrizi " & _
                                           " FROM Anagrafica_Servizi INNER JOIN Attivita_Personale ON Anagrafica_Servizi.Codice_Servizio=Attivita_Personale.Codice INNER JOIN Anagrafica_Fisioterapisti ON Attivita_Personale.Codice_Personale=Anagrafica_Fisioterapisti.Codice_Fisioterapista " & _
                                           " WHERE Anagrafica_Servizi.Codice_Servizio='" & sAttivitaSQL & "' AND Anagrafica_Fisioterapisti.Attivo<>0 " & _
                                           " UNION ALL SELECT Anagrafica_Servizi.Codice_Servizio AS Attivita" & _
                                           ", Attivita_Personale.Codice_Personale" & _
                                           ", '' AS Cd_SubStruttura" & _
                                           ", Anagrafica_Estetisti.Cognome + ' ' + Anagrafica_Estetisti.Nome AS Descrizi " & _
                                           " FROM Anagrafica_Servizi INNER JOIN Attivita_Personale ON Anagrafica_Servizi.Codice_Servizio=Attivita_Personale.Codice INNER JOIN Anagrafica_Estetisti ON Attivita_Personale.Codice_Personale=Anagrafica_Estetisti.Codice_Estetista " & _
                                           " WHERE Anagrafica_Servizi.Codice_Servizio='" & sAttivitaSQL & "' AND Anagrafica_Estetisti.Attivo<>0 " & _
                                           " UNION ALL SELECT Anagrafica_Servizi.Codice_Servizio AS Attivita" & _
                                           ", '' AS Codice_Personale" & _
                                           ", Attivita_Strutture.Cd_SubStruttura" & _
                                           ", Anagrafica_SubStrutture.Descrizione AS Descrizi " & _
                                           " FROM Anagrafica_Servizi LEFT JOIN Attivita_Personale ON Anagrafica_Servizi.Codice_Servizio=Attivita_Personale.Codice INNER JOIN Attivita_Strutture ON Anagrafica_Servizi.Codice_Servizio=Attivita_Strutture.Codice INNER JOIN Anagrafica_SubStrutture ON Attivita_Strutture.Cd_SubStruttura=Anagrafica_SubStrutture.Cd_SubStruttura " & _
                                           " WHERE Anagrafica_Servizi.Codice_Servizio='" & sAttivitaSQL & "' AND Attivita_Personale.Codice Is Null " & _
                                           " ORDER BY Descrizi"
                    End If
                ' Structures have no timetable check. Every sub-structure of the given structure
                ' is listed, with Attivita carrying the structure code and Codice_Personale left
                ' blank.
                Case "ST"
                    strSQL = "SELECT Anagrafica_Strutture.Codice_Struttura AS Attivita" & _
                                       ", '' AS Codice_Personale" & _
                                       ", Anagrafica_SubStrutture.Cd_SubStruttura" & _
                                       ", Anagrafica_SubStrutture.Descrizione AS Descrizi " & _
                                       " FROM Anagrafica_Strutture INNER JOIN Anagrafica_SubStrutture ON Anagrafica_Strutture.Codice_Struttura=Anagrafica_SubStrutture.Codice_Struttura " & _
                                       " WHERE Anagrafica_Strutture.Codice_Struttura='" & sAttivitaSQL & "'" & _
                                       " ORDER BY Anagrafica_SubStrutture.Descrizione"
            End Select
            ' The reader runs on cnGlob, opened above, and must be consumed before the Finally
            ' block closes that connection.
            rsTemp = GetReaderFromSQL(strSQL, , 30)
            If rsTemp.HasRows = True Then
                While rsTemp.Read
                    sDatiPren = sDatiPren & "<VOCE>"
                    ' The values for Attivita and Codice_Personale go into the XML as they are.
                    ' Only Descrizi is wrapped in CDATA, so characters like & or < in a name
                    ' cannot break the markup.
                    sDatiPren = sDatiPren + "<ATTIVITA>" + rsTemp("Attivita") + "</ATTIVITA>"
                    sDatiPren = sDatiPren + "<PERSONALE>" + rsTemp("Codice_Personale") + "</PERSONALE>"
                    sDatiPren = sDatiPren & "<SUBST>" & BW_CStr(rsTemp("Cd_SubStruttura")) & "</SUBST>"
                    ' For example, a row (CS012, P7, '', Rossi Anna) produces
                    ' <VOCE><ATTIVITA>CS012</ATTIVITA><PERSONALE>P7</PERSONALE><SUBST></SUBST><DESCRIZI><![CDATA[Rossi
                    ' Anna]]></DESCRIZI></VOCE>.
                    sDatiPren = sDatiPren & "<DESCRIZI><![CDATA[" & StringaZeroSeNullo(rsTemp("Descrizi")) & "]]></DESCRIZI>"
                    sDatiPren = sDatiPren & "</VOCE>"
                End While
            Else
                ' When the query returns no rows, one VOCE with empty children is emitted, so a
                ' successful reply always holds at least one VOCE element.
                sDatiPren = sDatiPren & "<VOCE>"
                sDatiPren = sDatiPren & "<ATTIVITA></ATTIVITA>"
                sDatiPren = sDatiPren & "<PERSONALE></PERSONALE>"
                sDatiPren = sDatiPren & "<SUBST></SUBST>"
                sDatiPren = sDatiPren & "<DESCRIZI></DESCRIZI>"
                sDatiPren = sDatiPren & "</VOCE>"
            End If
            ' The reader is closed here, before the Finally block closes the connection it depends
            ' on.
            rsTemp.Close()


        Catch ex As Exception
            ' A failure does not discard rows already appended. If the loop fails after two rows,
            ' the reply carries those two VOCE elements followed by ESITO 0.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
        Finally
            ' This runs on both paths, so every reply ends with ESITO, ERRMSG and the closing tag.
            ' On success MsgErrore is Nothing, which & treats as empty, giving
            ' <ESITO>1</ESITO><ERRMSG><![CDATA[]]></ERRMSG></VOCI>.
            sDatiPren = sDatiPren & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            sDatiPren = sDatiPren & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
            sDatiPren = sDatiPren & "</VOCI>"
            ' Assigning to the function name inside Finally sets the return value, so the XML is
            ' returned even after an exception has been caught.
            Scelta_Attivita = sDatiPren
            rsTemp = Nothing
            ' The shared connection is closed even if it was already open when the method was
            ' entered. Any code that reuses cnGlob afterwards must open it again.
            If cnGlob.State = ConnectionState.Open Then cnGlob.Close()
        End Try

    End Function

End Class
