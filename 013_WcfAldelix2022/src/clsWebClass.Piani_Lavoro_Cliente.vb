Imports System.Data.SqlClient
Imports System.ServiceModel.Channels
Imports System.ServiceModel
Imports System.Web.Script.Serialization
Imports MailKit.Net.Imap
Imports MailKit.Net.Smtp
Imports MailKit.Security
Imports MailKit
Imports MimeKit
Imports System.Runtime.CompilerServices
Imports System.Web
Imports System.Data.OleDb


Partial Public Class clsWebClass

#Region "Applicazione Web"


#Region "Piani di Lavoro"
#Region "Piani lavoro"
    ''' <summary>
    ''' Builds one XML reply for a client, holding their workout plans and their upcoming deadlines,
    ''' from a series of nested queries on the shared connection cnGlob. Two settings flags are read
    ''' first and decide which plans are selected. For each plan it walks its sessions, then each
    ''' session's exercises, then each exercise's series, and closes each inner reader before the
    ''' outer one reads its next row. A Try/Finally ensures that ESITO, ERRMSG and the closing root
    ''' tag are added, and the connection closed, whether the work succeeds or fails.
    ''' </summary>
    Function Piani_Lavoro_Cliente(ByRef Cliente As String, ByRef Datarif As String) As String

        ' Used only to name this function in the error log line.
        Dim FncNome As String = ("Piani_Lavoro_Cliente")
        Dim strSQL, DataInizioT, DataFineT, Esercizio, NomeFile As String
        Dim Suggerimenti, Inspirazione, Espirazione As String
        Dim NoteIstruttore As Object
        Dim rdsPL, rdsSedute, rdsEsercizi, rdsSerie As SqlDataReader
        Dim Xml_Piani_Lavoro As String
        Dim Scheda_Semplice As Int16
        Dim Ris As Object
        Dim DocAllegato As String
        Dim II As Int16
        Dim Piani_Utenti, Piani_Attivi As Object


        ' Concatenating onto a String that is still Nothing treats it as empty, so the reply
        ' begins with the root tag.
        Xml_Piani_Lavoro = Xml_Piani_Lavoro & "<PIANILAVORO>"
        Try
            ' The connection is opened here only when needed, and Finally always closes it, so
            ' each call leaves it closed.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' TuttoOK and MsgErrore are reset here, and the Catch block changes them. Finally
            ' writes them into ESITO and ERRMSG.
            TuttoOK = 1
            MsgErrore = Nothing

            ' Only the first settings row is used, because the loop exits after one read.
            strSQL = "SELECT Piani_Utenti, Piani_Attivi " &
                     " FROM Impostazioni_Funzionamento"
            rdsPL = GetReaderFromSQL(strSQL, Nothing, 30)

            If rdsPL.HasRows = True Then
                While rdsPL.Read()
                    Piani_Utenti = rdsPL("Piani_Utenti")
                    Piani_Attivi = rdsPL("Piani_Attivi")

                    Exit While
                End While
            End If
            rdsPL.Close()

            ' All later filters are added as AND conditions, so this base query must end with the
            ' client condition.
            strSQL = " SELECT WO_Piani_Lavoro.Cd_Piano, WO_Piani_Lavoro.Descrizione, WO_Piani_Lavoro.Data_Inizio, " &
                      "WO_Piani_Lavoro.Data_Fine, WO_Piani_Lavoro.Scheda_Semplice, WO_Piani_Lavoro.VideoLink, WO_Piani_Lavoro.Doc_Allegato, WO_Piani_Lavoro.Note " &
                     " FROM WO_Piani_Lavoro INNER JOIN Anagrafica_Clienti ON WO_Piani_Lavoro.Codice_Cliente=Anagrafica_Clienti.Codice_Cliente " &
                     " WHERE WO_Piani_Lavoro.Codice_Cliente=" & CChrQ(Cliente)


            ' When Piani_Utenti is 1, only plans of clients with Stato 1 or 2 are returned.
            If Piani_Utenti = 1 Then
                strSQL = strSQL & " AND Anagrafica_Clienti.Stato In (1,2)"
            End If

            ' With Piani_Attivi = 1 a plan must cover Datarif. Otherwise any plan not yet ended is
            ' kept, future ones included. For example, with Datarif 10/03 and a plan from 15/03 to
            ' 30/04, the plan is returned only when Piani_Attivi is not 1.
            If Piani_Attivi = 1 Then
                strSQL = strSQL & " AND WO_Piani_Lavoro.Data_Inizio<=" & Data_SqlQ(Datarif) & " AND WO_Piani_Lavoro.Data_Fine>=" & Data_SqlQ(Datarif)
            Else
                strSQL = strSQL & " AND WO_Piani_Lavoro.Data_Fine>=" & Data_SqlQ(Datarif)
            End If

            ' Plans come out with the earliest start first.
            strSQL = strSQL & " ORDER BY WO_Piani_Lavoro.Data_Inizio"

            rdsPL = GetReaderFromSQL(strSQL, Nothing, 30)
            If rdsPL.HasRows = True Then
                While rdsPL.Read()
                    DataInizioT = Format(rdsPL("Data_Inizio"), "dd/MM/yyyy")
                    DataFineT = Format(rdsPL("Data_Fine"), "dd/MM/yyyy")

                    ' This per-plan flag decides further down how each exercise's series are
                    ' turned into text.
                    Scheda_Semplice = rdsPL("Scheda_Semplice")

                    Ris = rdsPL("Doc_Allegato")

                    ' Only the file name after the last backslash is kept. For
                    ' "C:\Docs\piano.pdf", InStrRev gives 8 and Mid takes the 9 characters from
                    ' position 9, giving "piano.pdf". With no backslash, II is 0 and the whole
                    ' string is kept.
                    If Not Nullo_Vuoto(Ris) Then
                        DocAllegato = rdsPL("Doc_Allegato")

                        II = InStrRev(DocAllegato, "\")
                        DocAllegato = Mid(DocAllegato, II + 1, Len(DocAllegato) - II)
                    Else
                        DocAllegato = Nothing
                    End If

                    Xml_Piani_Lavoro = Xml_Piani_Lavoro & "<PIANO>"
                    ' Free text goes inside CDATA so that characters such as & or < do not break
                    ' the XML.
                    Xml_Piani_Lavoro = Xml_Piani_Lavoro & "<DESC><![CDATA[" & StringaZeroSeNullo(rdsPL("Descrizione")) & "]]></DESC>"
                    Xml_Piani_Lavoro = Xml_Piani_Lavoro & "<DATAINIZIO>" & DataInizioT & "</DATAINIZIO>"
                    Xml_Piani_Lavoro = Xml_Piani_Lavoro & "<DATAFINE>" & DataFineT & "</DATAFINE>"
                    Xml_Piani_Lavoro = Xml_Piani_Lavoro & "<VIDEOLINK_PL><![CDATA[" & LinkZeroSeNullo(rdsPL("VideoLink")) & "]]></VIDEOLINK_PL>"
                    Xml_Piani_Lavoro = Xml_Piani_Lavoro & "<DOCALLEGATO><![CDATA[" & LinkZeroSeNullo(DocAllegato) & "]]></DOCALLEGATO>"
                    Xml_Piani_Lavoro = Xml_Piani_Lavoro & "<NOTE><![CDATA[" & StringaZeroSeNullo(rdsPL("Note")) & "]]></NOTE>"

                    ' SEDUTE is always written, so a plan with no sessions gives an empty element.
                    Xml_Piani_Lavoro = Xml_Piani_Lavoro & "<SEDUTE>"

                    ' Sessions belong to the current plan through Cd_Piano and keep their NRiga
                    ' order.
                    strSQL = "SELECT Cd_Seduta, Descrizione " &
                             " FROM WO_Sedute " &
                             " WHERE Cd_Piano=" & rdsPL("Cd_Piano") &
                             " ORDER BY NRiga"

                    rdsSedute = GetReaderFromSQL(strSQL, Nothing, 30)
                    If rdsSedute.HasRows = True Then
                        While rdsSedute.Read()
                            Xml_Piani_Lavoro = Xml_Piani_Lavoro & "<SEDUTA>"
                            Xml_Piani_Lavoro = Xml_Piani_Lavoro & "<DESC><![CDATA[" & StringaZeroSeNullo(rdsSedute("Descrizione")) & "]]></DESC>"

                            Xml_Piani_Lavoro = Xml_Piani_Lavoro & "<ESERCIZI>"

                            ' Exercise rows are joined to their master record for the description,
                            ' breathing notes, image and links, and are kept in NRiga order within
                            ' the session.
                            strSQL = "SELECT WO_Esercizi.ID_Esercizio, WO_Esercizi.Suggerimenti, WO_Esercizi.Note_Istruttore, Anagrafica_Esercizi.Descrizione, " &
                                        "Anagrafica_Esercizi.Inspirazione, Anagrafica_Esercizi.Espirazione, Anagrafica_Esercizi.Immagine, " &
                                        "Anagrafica_Esercizi.SitoWeb, Anagrafica_Esercizi.VideoLink " &
                                        " FROM WO_Esercizi INNER JOIN Anagrafica_Esercizi ON WO_Esercizi.Codice_Esercizio=Anagrafica_Esercizi.Codice_Esercizio" &
                                        " WHERE Cd_Seduta=" & rdsSedute("Cd_Seduta") &
                                        " ORDER BY WO_Esercizi.NRiga"

                            rdsEsercizi = GetReaderFromSQL(strSQL, Nothing, 30)
                            If rdsEsercizi.HasRows = True Then
                                While rdsEsercizi.Read()
                                    ' The image path is cut down to the file name in the same way
                                    ' as the attached document.
                                    Ris = rdsEsercizi("Immagine")

                                    If Not Nullo_Vuoto(Ris) Then
                                        NomeFile = rdsEsercizi("Immagine")

                                        II = InStrRev(NomeFile, "\")
                                        NomeFile = Mid(NomeFile, II + 1, Len(NomeFile) - II)
                                    Else
                                        NomeFile = Nothing
                                    End If


                                    ' When a field is empty, its variable keeps the Nothing set
                                    ' after the previous exercise was written, so
                                    ' StringaZeroSeNullo receives Nothing.
                                    Ris = rdsEsercizi("Suggerimenti")

                                    If Not Nullo_Vuoto(Ris) Then

                                        Suggerimenti = rdsEsercizi("Suggerimenti")

                                        ' CRLF is replaced before LF, so each Windows line break
                                        ' becomes a single <BR>. For example "a\r\nb\nc" becomes
                                        ' "a<BR>b<BR>c". In the reverse order, a stray CR would be
                                        ' left before each <BR>.
                                        Suggerimenti = Replace(Suggerimenti, vbCrLf, "<BR>")
                                        Suggerimenti = Replace(Suggerimenti, vbLf, "<BR>")
                                    End If


                                    Ris = rdsEsercizi("Inspirazione")

                                    If Not Nullo_Vuoto(Ris) Then

                                        Inspirazione = rdsEsercizi("Inspirazione")

                                        Inspirazione = Replace(Inspirazione, vbCrLf, "<BR>")
                                        Inspirazione = Replace(Inspirazione, vbLf, "<BR>")
                                    End If

                                    Ris = rdsEsercizi("Espirazione")

                                    If Not Nullo_Vuoto(Ris) Then

                                        Espirazione = rdsEsercizi("Espirazione")

                                        Espirazione = Replace(Espirazione, vbCrLf, "<BR>")
                                        Espirazione = Replace(Espirazione, vbLf, "<BR>")
                                    End If

                                    ' NoteIstruttore is an Object, so Replace works on its string
                                    ' conversion.
                                    Ris = rdsEsercizi("Note_Istruttore")

                                    If Not Nullo_Vuoto(Ris) Then
                                        NoteIstruttore = rdsEsercizi("Note_Istruttore")
                                        NoteIstruttore = Replace(NoteIstruttore, vbCrLf, "<BR>")
                                        NoteIstruttore = Replace(NoteIstruttore, vbLf, "<BR>")
                                    End If

                                    Xml_Piani_Lavoro = Xml_Piani_Lavoro & "<ESERCIZIO>"
                                    ' IDES is not inside CDATA, since it carries only the
                                    ' converted ID.
                                    Xml_Piani_Lavoro = Xml_Piani_Lavoro & "<IDES>" & BW_CStr(rdsEsercizi("ID_Esercizio")) & "</IDES>"
                                    Xml_Piani_Lavoro = Xml_Piani_Lavoro & "<DESC><![CDATA[" & StringaZeroSeNullo(rdsEsercizi("Descrizione")) & "]]></DESC>"
                                    Xml_Piani_Lavoro = Xml_Piani_Lavoro & "<SUGGERIMENTI><![CDATA[" & StringaZeroSeNullo(Suggerimenti) & "]]></SUGGERIMENTI>"
                                    Xml_Piani_Lavoro = Xml_Piani_Lavoro & "<INSPIRAZIONE><![CDATA[" & StringaZeroSeNullo(Inspirazione) & "]]></INSPIRAZIONE>"
                                    Xml_Piani_Lavoro = Xml_Piani_Lavoro & "<ESPIRAZIONE><![CDATA[" & StringaZeroSeNullo(Espirazione) & "]]></ESPIRAZIONE>"
                                    Xml_Piani_Lavoro = Xml_Piani_Lavoro & "<NOTEIST><![CDATA[" & StringaZeroSeNullo(NoteIstruttore) & "]]></NOTEIST>"
                                    Xml_Piani_Lavoro = Xml_Piani_Lavoro & "<IMMAGINE><![CDATA[" & StringaZeroSeNullo(NomeFile) & "]]></IMMAGINE>"
                                    Xml_Piani_Lavoro = Xml_Piani_Lavoro & "<SITOWEB><![CDATA[" & LinkZeroSeNullo(rdsEsercizi("SitoWeb")) & "]]></SITOWEB>"
                                    Xml_Piani_Lavoro = Xml_Piani_Lavoro & "<VIDEOLINK_ES><![CDATA[" & LinkZeroSeNullo(rdsEsercizi("VideoLink")) & "]]></VIDEOLINK_ES>"


                                    ' These are cleared after the exercise is written, so no text
                                    ' carries over to the next exercise. Esercizio also starts
                                    ' empty before its series are added.
                                    Esercizio = Nothing
                                    Suggerimenti = Nothing
                                    Inspirazione = Nothing
                                    Espirazione = Nothing
                                    NoteIstruttore = Nothing

                                    ' Series are linked to the exercise row through
                                    ' IDRiga_Esercizio and read in NSerie order.
                                    strSQL = "SELECT Ripetizioni, Peso, Tempo, Recupero, Freq_Card, Esecuzione, Livello, Kmh_Rpm " &
                                             " FROM WO_Serie " &
                                             " WHERE IDRiga_Esercizio=" & rdsEsercizi("ID_Esercizio") & " ORDER BY WO_Serie.NSerie "

                                    rdsSerie = GetReaderFromSQL(strSQL, Nothing, 30)

                                    If rdsSerie.HasRows = True Then

                                        While rdsSerie.Read

                                            ' In a simple sheet, each series adds one line that
                                            ' lists only its non-zero values, each with a label
                                            ' and a unit, ending in CRLF. For example, Ripetizioni
                                            ' 12, Peso 20 and the rest 0 give "Ripetizioni: 12
                                            ' Peso(kg): 20 ". The Esecuzione column is not used in
                                            ' this mode.
                                            If Scheda_Semplice = 1 Then
                                                If rdsSerie("Ripetizioni") <> 0 Then
                                                    Esercizio = Esercizio & "Ripetizioni: " & rdsSerie("Ripetizioni") & " "
                                                End If

                                                If rdsSerie("Peso") <> 0 Then
                                                    Esercizio = Esercizio & "Peso(kg): " & rdsSerie("Peso") & " "
                                                End If

                                                If rdsSerie("Tempo") <> 0 Then
                                                    Esercizio = Esercizio & "Tempo(min): " & rdsSerie("Tempo") & " "
                                                End If

                                                If rdsSerie("Recupero") <> 0 Then
                                                    Esercizio = Esercizio & "Recupero(min): " & rdsSerie("Recupero") & " "
                                                End If

                                                If rdsSerie("Freq_Card") <> 0 Then
                                                    Esercizio = Esercizio & "F.C.: " & rdsSerie("Freq_Card") & " "
                                                End If


                                                If rdsSerie("Livello") <> 0 Then
                                                    Esercizio = Esercizio & "Livello: " & rdsSerie("Livello") & " "
                                                End If

                                                If rdsSerie("Kmh_Rpm") <> 0 Then
                                                    Esercizio = Esercizio & "Kmh/Rpm: " & rdsSerie("Kmh_Rpm") & " "
                                                End If

                                                Esercizio = Esercizio & vbCrLf
                                            Else
                                                ' Outside simple mode, each series replaces
                                                ' Esercizio with its Esecuzione text, so the text
                                                ' left is that of the last series in NSerie order.
                                                Ris = rdsSerie("Esecuzione")

                                                If Not Nullo_Vuoto(Ris) Then
                                                    Esercizio = rdsSerie("Esecuzione")
                                                Else
                                                    Esercizio = Nothing
                                                End If

                                            End If
                                        End While
                                    End If
                                    rdsSerie.Close()

                                    ' Here the CRLF ending each simple-sheet series becomes <BR>,
                                    ' so each series shows on its own line.
                                    If Not Nullo_Vuoto(Esercizio) Then
                                        Esercizio = Replace(Esercizio, vbCrLf, "<BR>")
                                        Esercizio = Replace(Esercizio, vbLf, "<BR>")
                                    End If

                                    ' ESECUZIONE is written even when the exercise has no series,
                                    ' as an empty CDATA.
                                    Xml_Piani_Lavoro = Xml_Piani_Lavoro & "<ESECUZIONE><![CDATA[" & StringaZeroSeNullo(Esercizio) & "]]></ESECUZIONE>"

                                    Xml_Piani_Lavoro = Xml_Piani_Lavoro & "</ESERCIZIO>"

                                End While
                            End If
                            rdsEsercizi.Close()

                            Xml_Piani_Lavoro = Xml_Piani_Lavoro & "</ESERCIZI>"

                            Xml_Piani_Lavoro = Xml_Piani_Lavoro & "</SEDUTA>"
                        End While
                    End If
                    rdsSedute.Close()

                    Xml_Piani_Lavoro = Xml_Piani_Lavoro & "</SEDUTE>"

                    Xml_Piani_Lavoro = Xml_Piani_Lavoro & "</PIANO>"

                End While
            End If
            ' The plan reader is closed only after every nested reader for its rows has been
            ' closed.
            rdsPL.Close()

            ' SCADENZE is written after all plans, whether or not any plans were found.
            Xml_Piani_Lavoro = Xml_Piani_Lavoro & "<SCADENZE>"

            ' This query escapes the client code by doubling single quotes, where the plan query
            ' uses CChrQ. Deadlines from Datarif onward are included, and no sort order is set.
            strSQL = " SELECT WO_Scadenzario.Descrizione, WO_Scadenzario.Data_Scadenza, " &
                     "Anagrafica_Clienti.Cognome + ' ' + Anagrafica_Clienti.Nome AS Cliente " &
                     " FROM WO_Scadenzario INNER JOIN Anagrafica_Clienti ON WO_Scadenzario.Codice_Cliente=Anagrafica_Clienti.Codice_Cliente " &
                     " WHERE WO_Scadenzario.Data_Scadenza>=" & Data_SqlQ(Datarif) &
                     " AND WO_Scadenzario.Codice_Cliente='" & Replace(Cliente, "'", "''") & "'"

            rdsPL = GetReaderFromSQL(strSQL, Nothing, 30)
            If rdsPL.HasRows = True Then
                While rdsPL.Read()
                    ' The deadline date is formatted into DataInizioT and sent in a DATAINIZIO
                    ' tag.
                    DataInizioT = Format(rdsPL("Data_Scadenza"), "dd/MM/yyyy")

                    Xml_Piani_Lavoro = Xml_Piani_Lavoro & "<ATTIVITA>"
                    Xml_Piani_Lavoro = Xml_Piani_Lavoro & "<DESC><![CDATA[" & StringaZeroSeNullo(rdsPL("Descrizione")) & "]]></DESC>"
                    Xml_Piani_Lavoro = Xml_Piani_Lavoro & "<DATAINIZIO>" & DataInizioT & "</DATAINIZIO>"
                    Xml_Piani_Lavoro = Xml_Piani_Lavoro & "</ATTIVITA>"

                End While
            End If
            rdsPL.Close()

            Xml_Piani_Lavoro = Xml_Piani_Lavoro & "</SCADENZE>"

        Catch ex As Exception

            ' The XML built so far is kept. Finally then adds ESITO 0 and the exception message.
            TuttoOK = 0

            MsgErrore = ex.Message.ToString
            ' Err.Number is read from the VB Err object that the exception sets.
            WriteLog("Funzione: " & FncNome & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
        Finally
            ' Finally runs on success and on error, so these closing elements and the return value
            ' are always set.
            Xml_Piani_Lavoro = Xml_Piani_Lavoro & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            ' On success MsgErrore is still Nothing, so ERRMSG holds an empty CDATA.
            Xml_Piani_Lavoro = Xml_Piani_Lavoro & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
            Xml_Piani_Lavoro = Xml_Piani_Lavoro & "</PIANILAVORO>"

            Piani_Lavoro_Cliente = Xml_Piani_Lavoro

            rdsPL = Nothing
            rdsSedute = Nothing
            rdsEsercizi = Nothing
            rdsSerie = Nothing

            ' The shared connection is closed so the next call starts by opening it again.
            If cnGlob.State = ConnectionState.Open Then
                cnGlob.Close()
            End If
        End Try

    End Function

#End Region

#End Region

#End Region


End Class
