Imports MimeKit
Imports MailKit
Imports System.Data
Imports System.Xml.XPath
Imports System.Net.Mail
Imports System.Web
Imports System.Web.UI.Page
Imports System.Data.SqlClient


Partial Public Class clsWebClass

    ''' <summary>
    ''' Legge o aggiorna il profilo di un utente web
    ''' </summary>
    ''' <param name="op">Operazioni 1 - legge profilo, 2 - scrive profilo</param>
    ''' <param name="Codice_Cliente">ID univoco utente all'interno del database</param>
    ''' <param name="Cognome">Cognome utente</param>
    ''' <param name="Nome">Nome utente</param>
    ''' <param name="Indirizzo">Indirizzo utente</param>
    ''' <param name="Citta">Città utente</param>
    ''' <param name="Provincia">Provincia</param>
    ''' <param name="Cap">CAP</param>
    ''' <param name="EMail">Indirizzo email</param>
    ''' <param name="Cellulare">numero cellulare</param>
    ''' <param name="Cliente_User">Username utente</param>
    ''' <param name="Cliente_Pwd">Password Utente</param>
    ''' <returns></returns>

    Public Function Gestisci_Utente_Web(ByRef op As String, ByRef Codice_Cliente As String, ByRef Cognome As String, ByRef Nome As String, ByRef Indirizzo As String, ByRef Citta As String, ByRef Provincia As String, ByRef Cap As String, ByRef EMail As String, ByRef Cellulare As String, ByRef Cliente_User As String, ByRef Cliente_Pwd As String, ByRef ID As String, ByRef Email_new As String, ByRef Pwd_new As String) As String

        Dim Funzione As String = "Gestisci_Utente_Web"
        Dim strSQL As String
        Dim rsRichiesta As SqlDataReader

        Dim Codice_Citta As Object
        Dim Note As Object
        Dim Telefono As Object
        Dim objRitorno As String
        Dim Data_Scadenza As Date
        Dim OutMsg As String
        Dim WD As String

        ID_Sessione = Genera_Random()
        OutMsg = " ID_Sessione=" & ID_Sessione
        Data_Scadenza = Today


        ' Op "1" reads and op "2" writes the address and contact data. The reply is GESTACC with
        ' the same ESITO and ERRMSG tail as Gestisci_Utente; any other op returns only that tail
        ' with ESITO 1.
        objRitorno = "<GESTACC>"
        Try

            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            TuttoOK = 1
            MsgErrore = vbNullString


            Select Case op

                Case "1" ' legge profilo utente
                    ' Unlike Gestisci_Utente, this profile includes Telefono and leaves out names,
                    ' tax code and username. The LEFT JOIN keeps customers with no matching city,
                    ' and Exit While keeps only the first row.
                    strSQL = "SELECT TOP 1 Anagrafica_Clienti.Indirizzo, Anagrafica_Citta.Descrizione, Anagrafica_Clienti.Provincia, Anagrafica_Clienti.Cap, Anagrafica_Clienti.EMail, Anagrafica_Clienti.Cellulare, Anagrafica_Clienti.Telefono " & _
                    " FROM Anagrafica_Clienti LEFT JOIN Anagrafica_Citta ON Anagrafica_Clienti.Codice_Citta=Anagrafica_Citta.Codice_Citta " & _
                    " WHERE Anagrafica_Clienti.Codice_Cliente=" & CChrQ(Codice_Cliente)
                    rsRichiesta = GetReaderFromSQL(strSQL, Nothing, 30)
                    If rsRichiesta.HasRows = True Then
                        While rsRichiesta.Read
                            objRitorno = objRitorno & "<INDIRIZZO><![CDATA[" & StringaZeroSeNullo(rsRichiesta("Indirizzo")) & "]]></INDIRIZZO>"
                            objRitorno = objRitorno & "<CITTA><![CDATA[" & StringaZeroSeNullo(rsRichiesta("Descrizione")) & "]]></CITTA>"
                            objRitorno = objRitorno & "<PROVINCIA><![CDATA[" & StringaZeroSeNullo(rsRichiesta("Provincia")) & "]]></PROVINCIA>"
                            objRitorno = objRitorno & "<CAP><![CDATA[" & StringaZeroSeNullo(rsRichiesta("Cap")) & "]]></CAP>"
                            objRitorno = objRitorno & "<CELLULARE><![CDATA[" & StringaZeroSeNullo(rsRichiesta("Cellulare")) & "]]></CELLULARE>"
                            objRitorno = objRitorno & "<EMAIL><![CDATA[" & StringaZeroSeNullo(rsRichiesta("EMail")) & "]]></EMAIL>"
                            objRitorno = objRitorno & "<TELEFONO><![CDATA[" & StringaZeroSeNullo(rsRichiesta("Telefono")) & "]]></TELEFONO>"
                            Exit While
                        End While
                    Else
                        ' A missing customer gets the same elements empty, plus the not-registered
                        ' message and a failed status.
                        objRitorno = objRitorno & "<INDIRIZZO></INDIRIZZO>"
                        objRitorno = objRitorno & "<CITTA></CITTA>"
                        objRitorno = objRitorno & "<PROVINCIA></PROVINCIA>"
                        objRitorno = objRitorno & "<CAP></CAP>"
                        objRitorno = objRitorno & "<CELLULARE></CELLULARE>"
                        objRitorno = objRitorno & "<EMAIL></EMAIL>"
                        objRitorno = objRitorno & "<TELEFONO></TELEFONO>"
                        MsgErrore = "Attenzione! Utente non registrato."
                        TuttoOK = False
                    End If
                    rsRichiesta.Close()

                Case "2" ' Scrive profilo utente

                    ' controlla se la Città è già a sistema altrimenti la inserisci anche
                    If Not Nullo_Vuoto(Citta) Then
                        ' The city is matched on its exact description. With no match, nothing is
                        ' inserted: the code stays Nothing and the typed name goes into Note. An
                        ' empty Citta skips the lookup entirely.
                        strSQL = "SELECT TOP 1 Codice_Citta " &
                        " FROM Anagrafica_Citta " &
                        " WHERE Descrizione=" & CChrQ(Citta)
                        rsRichiesta = GetReaderFromSQL(strSQL, Nothing, 30)
                        If rsRichiesta.HasRows = True Then
                            While rsRichiesta.Read
                                Codice_Citta = rsRichiesta("Codice_Citta")
                                Note = Nothing
                                Exit While
                            End While
                        Else
                            Codice_Citta = Nothing
                            Note = " Città indicata: " & Citta
                        End If
                        rsRichiesta.Close()
                    End If

                    ' Unlike op "2" of Gestisci_Utente, this writes EMail straight to the customer
                    ' row and records no Registrazioni_Web request.
                    strSQL = "UPDATE Anagrafica_Clienti " &
                    " SET Indirizzo=" & CChrQ(Indirizzo) &
                    ", Codice_Citta=" & CChrQ(Codice_Citta) &
                    ", Provincia=" & CChrQ(Provincia) &
                    ", Cap=" & CChrQ(Cap) &
                    ", Cellulare=" & CChrQ(Cellulare) &
                    ", EMail=" & CChrQ(EMail)

                    If Not Nullo_Vuoto(Note) Then
                        strSQL = strSQL & ", [Note]=[Note] + " & CChrQ(Note)
                    End If

                    strSQL = strSQL & " WHERE Codice_Cliente=" & CChrQ(Codice_Cliente)
                    ' If no row matches Codice_Cliente, the UPDATE changes nothing and the status
                    ' stays successful.
                    Call RunCommandFromSQL(strSQL, Nothing, 30)

            End Select

        Catch objException As Exception

            ' An exception sets the failure status and message, and the error is logged with the
            ' function name.
            TuttoOK = False
            ' Mostro il messaggio di errore
            MsgErrore = objException.Message.ToString
            WriteLog("Funzione: " & Funzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)

        Finally

            ' The tail is appended in every case, so the GESTACC element is closed even after a
            ' failure.
            objRitorno = objRitorno & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            objRitorno = objRitorno & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
            objRitorno = objRitorno & "</GESTACC>"
            Gestisci_Utente_Web = objRitorno
            rsRichiesta = Nothing

            If cnGlob.State = ConnectionState.Open Then
                cnGlob.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Annulla Transazione
    ''' </summary>
    ''' <param name="Cliente"></param>
    ''' <param name="Codice_Vendita"></param>
    ''' <returns></returns>
    Public Function Annulla_Transazione(ByRef Cliente As String, ByRef Codice_Vendita As String) As String

        ' Removes pending cart rows for one customer and sale code. It returns TRANSAZIONE holding
        ' only ESITO and ERRMSG.
        Dim Funzione As String = "Annulla_Transazione"
        Dim strSQL As String
        Dim objRitorno As String
        Dim Data_Scadenza As String
        Dim Ora_Scadenza As String
        Dim OutMsg As String

        ID_Sessione = Genera_Random()
        OutMsg = " ID_Sessione=" & ID_Sessione
        Data_Scadenza = Format(Today, "dd/MM/yyyy")
        Ora_Scadenza = Format(Now, "HH:mm")


        Try

            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            TuttoOK = 1
            MsgErrore = vbNullString

            ' Both values must be non-empty; otherwise nothing is deleted and ESITO stays 1. Only
            ' rows in Stato 1 or 3 for that customer and sale are removed, so cart rows in other
            ' states remain.
            If Not Nullo_Vuoto(Cliente) And Not Nullo_Vuoto(Codice_Vendita) Then
                ' ripulisce il carrello pendente
                strSQL = "DELETE FROM Bigliettazione_Carrello " & _
                " WHERE Codice_Cliente=" & CChrQ(Cliente) & _
                " AND Stato In (1,3) AND Codice_Vendita=" & CChrQ(Codice_Vendita)
                ' Deleting zero rows is not an error, so repeating the cancel also reports
                ' success.
                Call RunCommandFromSQL(strSQL, Nothing, 30)
            End If

        Catch objException As Exception

            TuttoOK = False
            ' Mostro il messaggio di errore
            MsgErrore = objException.Message.ToString
            WriteLog("Funzione: " & Funzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)

        Finally

            ' The whole reply is built here, so it is returned on success and on failure alike.
            objRitorno = "<TRANSAZIONE>" & _
            "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>" & _
            "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>" & _
            "</TRANSAZIONE>"

            Annulla_Transazione = objRitorno

            If cnGlob.State = ConnectionState.Open Then
                cnGlob.Close()
            End If

        End Try

    End Function

    ''' <summary>
    ''' Operazioni su documenti Web
    ''' </summary>
    ''' <param name="op">Operazione: 1-lista, 2-Click </param>
    ''' <param name="Cliente">ID Cliente</param>
    ''' <param name="ID_Doc">ID Doc (solo con click)</param>
    ''' <returns></returns>
    Public Function Gestione_Doc(ByRef op As String, ByRef Cliente As String, ByRef ID_Doc As String) As String

        ' Op "1" lists documents with a VISTO flag for the customer, and op "2" records a click.
        ' Both use rows of Tipologia 4 in Clienti_WebCom, keyed by customer and document ID.
        Dim Funzione As String = "Gestione_Doc"
        Dim strSQL As String
        Dim rsC As SqlDataReader
        Dim Visto As Object
        Dim objRitorno As String
        Dim DataVis As Object
        Dim WC As Object
        Dim vCampoSel As Object
        Dim vTabIn As Object
        Dim vGrupBy As Object
        Dim x As Object
        Dim Data_Scadenza As Date
        Dim OutMsg As String
        Dim ID_Num As Long

        ID_Sessione = Genera_Random()
        OutMsg = " ID_Sessione=" & ID_Sessione
        Data_Scadenza = Today


        objRitorno = "<ELENCO>"
        Try

            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            TuttoOK = 1
            MsgErrore = vbNullString


            Select Case op
                Case "1" ' Elenco
                    ' Every document with Data_Reg up to today is listed, newest first, with no
                    ' filter on an active flag. Data_Scadenza has no time part, so later-dated
                    ' documents stay hidden until their day.
                    strSQL = "SELECT ID, Titolo_Doc, Descrizione_Doc, DocLink, Data_Reg " &
                    " FROM Doc_WebCom " &
                    " WHERE Data_Reg<=" & Data_SqlQ(Data_Scadenza) & " ORDER BY Data_Reg DESC"
                    rsC = GetReaderFromSQL(strSQL, Nothing, 30)
                    If rsC.HasRows = True Then
                        While rsC.Read
                            objRitorno = objRitorno & "<DOC>"
                            ' The date is sent as dd/MM/yyyy text rather than in the reader's
                            ' native form.
                            DataVis = Format(rsC("Data_Reg"), "dd/MM/yyyy")
                            objRitorno = objRitorno & "<ID>" & BW_CStr(rsC("ID")) & "</ID>"
                            objRitorno = objRitorno & "<DATAREG><![CDATA[" & StringaZeroSeNullo(DataVis) & "]]></DATAREG>"
                            objRitorno = objRitorno & "<TITOLO><![CDATA[" & StringaZeroSeNullo(rsC("Titolo_Doc")) & "]]></TITOLO>"
                            objRitorno = objRitorno & "<DESCRIZI><![CDATA[" & StringaZeroSeNullo(rsC("Descrizione_Doc")) & "]]></DESCRIZI>"
                            objRitorno = objRitorno & "<DOCLINK><![CDATA[" & LinkZeroSeNullo(rsC("DocLink")) & "]]></DOCLINK>"

                            ' L'utente ha già visualizzato il documento
                            vCampoSel = "*"
                            vTabIn = "Clienti_WebCom"
                            ' VISTO is 1 when a Tipologia 4 row links this customer to the
                            ' document ID, the same key op "2" writes. The lookup runs once per
                            ' listed document.
                            WC = "Tipologia=4" &
                            " And Codice_Cliente=" & CChrQ(Cliente) &
                            " And Tipo_WebCom=" & rsC("ID")
                            If DExistsQ(vCampoSel, vTabIn, WC) = False Then
                                Visto = 0
                            Else
                                Visto = 1
                            End If
                            objRitorno = objRitorno & "<VISTO>" & BW_CStr(Visto) & "</VISTO>"
                            objRitorno = objRitorno & "</DOC>"
                        End While
                    End If
                    rsC.Close()

                Case "2" ' Documento cliccato
                    If Not Nullo_Vuoto(ID_Doc) Then
                        ' A non-numeric ID_Doc throws before anything is written, and the Catch
                        ' turns it into ESITO 0 with ERRMSG "ID_Doc non valido". An empty ID_Doc
                        ' skips the branch and reports success.
                        If Not Long.TryParse(ID_Doc, ID_Num) Then
                            Throw New ArgumentException("ID_Doc non valido")
                        End If

                        ' registra che ha visualizzato il documento
                        ' per ora metto il contatore qua
                        strSQL = "UPDATE Doc_WebCom " & _
                        " SET Click_WebCom=Click_WebCom+1 " & _
                        " WHERE ID=" & ID_Num
                        ' The document counter is raised first, in its own statement. A later
                        ' failure in this branch leaves this increment in place.
                        Call RunCommandFromSQL(strSQL, Nothing, 30)

                        vCampoSel = "*"
                        vTabIn = "Clienti_WebCom"
                        x = "Tipologia=4 And Codice_Cliente=" & CChrQ(Cliente) & " And Tipo_WebCom=" & ID_Num
                        ' The first click inserts a customer row with Letto -1, one click and
                        ' today as both dates. Later clicks add a click and move Data_Lettura to
                        ' today.
                        If DExistsQ(vCampoSel, vTabIn, x) = 0 Then
                            ' non è mai stato cliccato
                            strSQL = "INSERT INTO Clienti_WebCom (Tipologia, Tipo_WebCom, Codice_Cliente, Data_Reg, Letto, Data_Lettura, Click_WebCom, Codice_Operatore) " & _
                            " VALUES (4, " & ID_Num & ", " & CChrQ(Cliente) & ", " & Data_SqlQ(Data_Scadenza) & ", -1, " & Data_SqlQ(Data_Scadenza) & ", 1, 'WEB')"
                            Call RunCommandFromSQL(strSQL, Nothing, 30)
                        Else
                            ' c'è già
                            strSQL = "UPDATE Clienti_WebCom " & _
                            " SET Data_Lettura=" & Data_SqlQ(Data_Scadenza) & _
                            ", Click_WebCom=Click_WebCom+1 " & _
                            " WHERE Tipologia=4 AND Codice_Cliente=" & CChrQ(Cliente) & _
                            " AND Tipo_WebCom=" & ID_Num
                            Call RunCommandFromSQL(strSQL, Nothing, 30)
                        End If
                    End If

            End Select

        Catch objException As Exception

            ' An exception sets the failure status and message and logs it with the function name;
            ' partial DOC elements already appended stay in the reply.
            TuttoOK = False
            ' Mostro il messaggio di errore
            MsgErrore = objException.Message.ToString
            WriteLog("Funzione: " & Funzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)

        Finally

            ' The status, message and closing ELENCO tag are appended in every case, so callers
            ' always receive a complete document.
            objRitorno = objRitorno & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            objRitorno = objRitorno & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
            objRitorno = objRitorno & "</ELENCO>"
            Gestione_Doc = objRitorno
            rsC = Nothing

            ' The connection is closed on every exit, so the next call reopens it from
            ' strConnection.
            If cnGlob.State = ConnectionState.Open Then
                cnGlob.Close()
            End If

        End Try

    End Function


End Class
