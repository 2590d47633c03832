' Builds an XML reply listing clients booked on a given course or service slot and date, or
' confirms one client's booking through Conferma_Prenotazione_DaLista. The op argument picks the
' branch and TipoAttivita picks the course tables or the service tables. Each branch reads rows
' through GetReaderFromSQL on the shared connection cnGlob and appends elements to one string. The
' shared flags TuttoOK and MsgErrore are reset at the start and set on failure. The Finally block
' always appends ESITO and ERRMSG, closes the root element and closes cnGlob, so every exit path
' returns well-formed XML.
Option Explicit On
Imports System.Web.Configuration
Imports System.Web.HttpContext
Imports System.Data.SqlClient
Imports System.Math
Imports System.ServiceModel
Imports MailKit
Imports MimeKit

Partial Public Class clsWebClass

    ''' <summary>
    ''' Returns the XML string in every case, including errors. Cliente is read only by op "2" and
    ''' "3". Attivita is used for the course lookup in op "1" and is passed on to the confirmation
    ''' call. IDOrario must convert with CLng and Datarif with CDate, otherwise the Catch block
    ''' turns the reply into ESITO 0 with the conversion message.
    ''' </summary>
    Function Clienti_Attivita_Lista(ByRef op As String, ByRef Cliente As String, ByRef Datarif As String, ByRef Attivita As String, ByRef TipoAttivita As String, ByRef IDOrario As String, ByRef DaOre As String, ByRef AOre As String) As String

        Dim FunctionName As String = "Clienti_Attivita_Lista"
        Dim tmpSQL As String
        Dim xRead As SqlDataReader

        Dim CurDate As Date = Today

        Dim xRis As Object

        Dim xCli As Object
        Dim xSurname As Object
        Dim xName As Object
        Dim xCodFisc As Object
        Dim xData_Nascita As Object
        Dim xData_Nascita_AA As Object
        Dim xData_Nascita_MM As Object
        Dim xID As Long
        Dim xCodAbb As String
        Dim xCodIsc As String
        Dim xIDIsc As Long
        Dim xID_Aggiunta As Long
        Dim xID_Pacchetto As Long

        Dim xFasciaEta As Object
        Dim xLivNatatorio As Object

        Dim xID_Lista As Object
        Dim xCli_Lista As Object
        Dim xDescr As Object

        Dim tCli As String

        Dim xPagato As Object
        Dim xImporto As Double

        Dim sArgv As String


        ' The root tag is opened before the Try so that the Finally block can always close it,
        ' even when an exception or Exit Function cuts the branch short.
        tCli = "<CLIENTI>"
        Try

            ' cnGlob is shared rather than local, so it is opened only when needed here and always
            ' closed again in Finally; a caller must not expect it to stay open after this call.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If


            If CDate(Datarif) < CurDate Then
            End If

            Dim nDayWeek As Object = Weekday(CDate(Datarif), FirstDayOfWeek.Monday)

            ' TuttoOK and MsgErrore live outside this function, so they are reset here to stop a
            ' previous call's failure from leaking into this reply.
            MsgErrore = Nothing
            TuttoOK = 1


            ' Only "1", "2" and "3" do anything; any other op returns an empty CLIENTI element
            ' with ESITO 1 and an empty ERRMSG.
            Select Case op
                Case "1"
                    ' "1" reads course bookings (Gestione_Prenotazioni_Corsi, matched on ID_Corso)
                    ' and "2" reads service bookings (Gestione_Prenotazioni_Servizi, matched on
                    ' ID_Servizio); other values add no CLIENTE elements.
                    Select Case TipoAttivita
                        Case "1"
                            ' Checks whether Attivita appears as a course code in
                            ' Elenco_Corsi_Piscina; the result only decides which of the two
                            ' queries below is run.
                            Dim Desc_Corso As Object = DLookUpQ("Codice_Corso", "Elenco_Corsi_Piscina", "Codice_Corso=" & CChrQ(Attivita))
                            If Nullo_Vuoto(Desc_Corso) Then
                                ' Used when Nullo_Vuoto is true for the lookup result: FasciaEta
                                ' and LivNatatorio come back as empty strings, so both XML
                                ' elements stay empty. Rows are ordered by booking ID, so the XML
                                ' keeps that order.
                                tmpSQL = "SELECT a.Codice_Cliente, a.Cognome, a.Nome, a.Codice_Fisc, a.Data_Nascita, YEAR(a.Data_Nascita) AS AnnoNascita, " &
                                         " e.ID, e.Ingresso, e.Codice_Abbonamento, e.Codice_Iscrizione, e.ID_Iscrizione, e.ID_Aggiunta, e.ID_Pacchetto, " &
                                         " DATEDIFF(month, a.Data_Nascita, getdate()) / 12 AS YY, " &
                                         " DATEDIFF(month, a.Data_Nascita, getdate()) % 12 AS MM, " &
                                         " '' AS FasciaEta, " &
                                         " '' AS LivNatatorio " &
                                         " FROM Anagrafica_Clienti a INNER JOIN Gestione_Prenotazioni_Corsi e ON a.Codice_Cliente=e.Codice_Cliente " &
                                         " WHERE e.Data_Prenotazione=" & Data_SqlQ(Datarif) & " AND e.Enroll=0 AND e.ID_Corso=" & CLng(IDOrario) &
                                         " ORDER BY e.ID"
                            Else
                                ' Same columns, but FasciaEta takes the first enabled band (SN<>0)
                                ' whose Da_Mesi..A_Mesi range contains the client's age in months,
                                ' and LivNatatorio takes the level with the latest Data_Reg not
                                ' after now. ISNULL turns a missing match into ''.
                                tmpSQL = "SELECT a.Codice_Cliente, a.Cognome, a.Nome, a.Codice_Fisc, a.Data_Nascita, YEAR(a.Data_Nascita) AS AnnoNascita, " &
                                         " e.ID, e.Ingresso, e.Codice_Abbonamento, e.Codice_Iscrizione, e.ID_Iscrizione, e.ID_Aggiunta, e.ID_Pacchetto, " &
                                         " DATEDIFF(month, a.Data_Nascita, getdate()) / 12 AS YY, " &
                                         " DATEDIFF(month, a.Data_Nascita, getdate()) % 12 AS MM, " &
                                         " ISNULL((SELECT TOP 1 b.Descrizione FROM Anagrafica_Fasce_Eta_Piscina b WHERE b.SN<>0 AND a.Data_Nascita IS NOT NULL AND DATEDIFF(month, a.Data_Nascita, getdate()) BETWEEN b.Da_Mesi AND b.A_Mesi), '') AS FasciaEta, " &
                                         " ISNULL((SELECT TOP 1 d.Descrizione FROM Clienti_Livelli_Natatori c INNER JOIN Anagrafica_Livelli_Natatori d ON c.Cd_LivNatatorio=d.Cd_LivNatatorio WHERE c.Codice_Cliente=a.Codice_Cliente AND c.Data_Reg<=getdate() ORDER BY c.Data_Reg DESC), '') AS LivNatatorio " &
                                         " FROM Anagrafica_Clienti a INNER JOIN Gestione_Prenotazioni_Corsi e ON a.Codice_Cliente=e.Codice_Cliente " &
                                         " WHERE e.Data_Prenotazione=" & Data_SqlQ(Datarif) & " AND e.Enroll=0 AND e.ID_Corso=" & CLng(IDOrario) &
                                         " ORDER BY e.ID"
                            End If
                            xRead = GetReaderFromSQL(tmpSQL, Nothing, 30)
                            If xRead.HasRows() Then
                                Do While xRead.Read()
                                    xCli = xRead("Codice_Cliente")
                                    xSurname = xRead("Cognome")
                                    xName = xRead("Nome")
                                    xCodFisc = xRead("Codice_Fisc")
                                    xID = xRead("ID")
                                    xCodAbb = xRead("Codice_Abbonamento")
                                    xCodIsc = xRead("Codice_Iscrizione")
                                    xIDIsc = xRead("ID_Iscrizione")
                                    xID_Aggiunta = xRead("ID_Aggiunta")
                                    xID_Pacchetto = xRead("ID_Pacchetto")

                                    ' Reset on every row, so a client with no birth date gets an
                                    ' empty ETA instead of the previous client's text.
                                    xData_Nascita = Nothing
                                    If Not Nullo_Vuoto(xRead("Data_Nascita")) Then
                                        ' YY and MM split the SQL month difference, e.g. 125
                                        ' months gives 10 and 5, so ETA reads "dd/MM/yyyy - 10 a.
                                        ' 5 m.". A zero part is left out: 120 months gives
                                        ' "dd/MM/yyyy - 10 a. " and a baby under one month gives
                                        ' just "dd/MM/yyyy - ".
                                        xData_Nascita = Format(xRead("Data_Nascita"), "dd/MM/yyyy") & " - "
                                        xData_Nascita_AA = ZeroSeNullo(xRead("YY"))
                                        If xData_Nascita_AA > 0 Then xData_Nascita &= xData_Nascita_AA & " a. "
                                        xData_Nascita_MM = ZeroSeNullo(xRead("MM"))
                                        If xData_Nascita_MM > 0 Then xData_Nascita &= xData_Nascita_MM & " m."
                                    End If

                                    xFasciaEta = xRead("FasciaEta")
                                    xLivNatatorio = xRead("LivNatatorio")

                                    ' Name, tax code and the computed texts are wrapped in CDATA
                                    ' so characters such as & or < do not break the XML. CODICE
                                    ' and ID are written without it.
                                    tCli += "<CLIENTE>"
                                    tCli += "<CODICE>" + xCli + "</CODICE>"
                                    tCli += "<COGNOME><![CDATA[" & StringaZeroSeNullo(xSurname) & "]]></COGNOME>"
                                    tCli += "<NOME><![CDATA[" & StringaZeroSeNullo(xName) & "]]></NOME>"
                                    tCli += "<CODFISC><![CDATA[" & StringaZeroSeNullo(xCodFisc) & "]]></CODFISC>"
                                    tCli += "<ETA><![CDATA[" & StringaZeroSeNullo(xData_Nascita) & "]]></ETA>"
                                    tCli += "<FASCIAETA><![CDATA[" & StringaZeroSeNullo(xFasciaEta) & "]]></FASCIAETA>"
                                    tCli += "<LIVNAT><![CDATA[" & StringaZeroSeNullo(xLivNatatorio) & "]]></LIVNAT>"
                                    ' ID is the booking row's ID from the bookings table, not the
                                    ' client code, which is already in CODICE.
                                    tCli += "<ID>" & BW_CStr(xID) & "</ID>"
                                    tCli += "</CLIENTE>"

                                Loop
                            End If
                            xRead.Close()
                        ' The service branch repeats the course row handling, but its query always
                        ' returns empty FasciaEta and LivNatatorio, so those elements are empty
                        ' for services.
                        Case "2"
                            tmpSQL = "SELECT a.Codice_Cliente, a.Cognome, a.Nome, a.Codice_Fisc, a.Data_Nascita, YEAR(a.Data_Nascita) AS AnnoNascita, " &
                                     " e.ID, e.Ingresso, e.Codice_Abbonamento, e.Codice_Iscrizione, e.ID_Iscrizione, e.ID_Aggiunta, e.ID_Pacchetto, " &
                                     " DATEDIFF(month, a.Data_Nascita, getdate()) / 12 AS YY, " &
                                     " DATEDIFF(month, a.Data_Nascita, getdate()) % 12 AS MM, " &
                                     " '' AS FasciaEta, " &
                                     " '' AS LivNatatorio " &
                                     " FROM Anagrafica_Clienti a INNER JOIN Gestione_Prenotazioni_Servizi e ON a.Codice_Cliente=e.Codice_Cliente " &
                                     " WHERE e.Data_Prenotazione=" & Data_SqlQ(Datarif) & " AND e.Enroll=0 AND e.ID_Servizio=" & CLng(IDOrario) &
                                     " ORDER BY e.ID"
                            xRead = GetReaderFromSQL(tmpSQL, Nothing, 30)
                            If xRead.HasRows() Then
                                Do While xRead.Read()
                                    xCli = xRead("Codice_Cliente")
                                    xSurname = xRead("Cognome")
                                    xName = xRead("Nome")
                                    xCodFisc = xRead("Codice_Fisc")
                                    xID = xRead("ID")
                                    xCodAbb = xRead("Codice_Abbonamento")
                                    xCodIsc = xRead("Codice_Iscrizione")
                                    xIDIsc = xRead("ID_Iscrizione")
                                    xID_Aggiunta = xRead("ID_Aggiunta")
                                    xID_Pacchetto = xRead("ID_Pacchetto")

                                    xData_Nascita = Nothing
                                    If Not Nullo_Vuoto(xRead("Data_Nascita")) Then
                                        xData_Nascita = Format(xRead("Data_Nascita"), "dd/MM/yyyy") & " - "
                                        xData_Nascita_AA = ZeroSeNullo(xRead("YY"))
                                        If xData_Nascita_AA > 0 Then xData_Nascita &= xData_Nascita_AA & " a. "
                                        xData_Nascita_MM = ZeroSeNullo(xRead("MM"))
                                        If xData_Nascita_MM > 0 Then xData_Nascita &= xData_Nascita_MM & " m."
                                    End If

                                    xFasciaEta = xRead("FasciaEta")
                                    xLivNatatorio = xRead("LivNatatorio")

                                    tCli += "<CLIENTE>"
                                    tCli += "<CODICE>" + xCli + "</CODICE>"
                                    tCli += "<COGNOME><![CDATA[" & StringaZeroSeNullo(xSurname) & "]]></COGNOME>"
                                    tCli += "<NOME><![CDATA[" & StringaZeroSeNullo(xName) & "]]></NOME>"
                                    tCli += "<CODFISC><![CDATA[" & StringaZeroSeNullo(xCodFisc) & "]]></CODFISC>"
                                    tCli += "<ETA><![CDATA[" & StringaZeroSeNullo(xData_Nascita) & "]]></ETA>"
                                    tCli += "<FASCIAETA><![CDATA[" & StringaZeroSeNullo(xFasciaEta) & "]]></FASCIAETA>"
                                    tCli += "<LIVNAT><![CDATA[" & StringaZeroSeNullo(xLivNatatorio) & "]]></LIVNAT>"
                                    tCli += "<ID>" & BW_CStr(xID) & "</ID>"
                                    tCli += "</CLIENTE>"

                                Loop
                            End If
                            xRead.Close()
                    End Select

                ' Confirms one client's booking for the slot and date and reports the outcome as
                ' LISTA, CODLISTA, CLIENTELISTA, PAGATO and IMPORTO elements without a CLIENTE
                ' wrapper.
                Case "2"
                    ' Starting at 0 means that when no booking row matches, the code below reports
                    ' the "non è abilitato alla prenotazione" message with an empty activity
                    ' description, because xDescr is never set.
                    xRis = 0

                    Select Case TipoAttivita
                        Case "1"
                            ' Finds this client's own Enroll=0 booking for the given slot and date
                            ' and joins the activity description used in the error messages.
                            tmpSQL = "SELECT Gestione_Prenotazioni_Corsi.ID, Gestione_Prenotazioni_Corsi.Codice_Cliente, " &
                                     "Anagrafica_Clienti.Cognome, Anagrafica_Clienti.Nome, " &
                                     "Anagrafica_Corsi.Descrizione " &
                                     " FROM Gestione_Prenotazioni_Corsi " &
                                     "INNER JOIN Anagrafica_Clienti ON Gestione_Prenotazioni_Corsi.Codice_Cliente=Anagrafica_Clienti.Codice_Cliente " &
                                     "INNER JOIN Anagrafica_Corsi ON Gestione_Prenotazioni_Corsi.Codice_Corso=Anagrafica_Corsi.Codice_Corso " &
                                     " WHERE Gestione_Prenotazioni_Corsi.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Prenotazioni_Corsi.ID_Corso=" & CLng(IDOrario) & " AND Gestione_Prenotazioni_Corsi.Data_Prenotazione=" & Data_SqlQ(Datarif) & " AND Gestione_Prenotazioni_Corsi.Enroll=0"
                        Case "2"
                            tmpSQL = "SELECT Gestione_Prenotazioni_Servizi.ID, Gestione_Prenotazioni_Servizi.Codice_Cliente, " &
                                     "Anagrafica_Clienti.Cognome, Anagrafica_Clienti.Nome, " &
                                     "Anagrafica_Servizi.Descrizione " &
                                     " FROM Gestione_Prenotazioni_Servizi " &
                                     "INNER JOIN Anagrafica_Clienti ON Gestione_Prenotazioni_Servizi.Codice_Cliente=Anagrafica_Clienti.Codice_Cliente " &
                                     "INNER JOIN Anagrafica_Servizi ON Gestione_Prenotazioni_Servizi.Codice_Servizio=Anagrafica_Servizi.Codice_Servizio " &
                                     " WHERE Gestione_Prenotazioni_Servizi.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Prenotazioni_Servizi.ID_Servizio=" & CLng(IDOrario) & " AND Gestione_Prenotazioni_Servizi.Data_Prenotazione=" & Data_SqlQ(Datarif) & " AND Gestione_Prenotazioni_Servizi.Enroll=0"
                    End Select

                    xRead = GetReaderFromSQL(tmpSQL, Nothing, 30)
                    If xRead.HasRows() Then
                        Do While xRead.Read()

                            xID_Lista = xRead("ID")
                            xCli_Lista = xRead("Codice_Cliente")
                            xDescr = xRead("Descrizione")
                            ' The leading 2 is the op code passed on to
                            ' Conferma_Prenotazione_DaLista. PAGATO and IMPORTO below report
                            ' xPagato and xImporto as they stand after this call.
                            xRis = Conferma_Prenotazione_DaLista(2, xID_Lista, xCli_Lista, Attivita, IDOrario, Datarif, xPagato, xImporto)

                            ' Only a result of 1 fills the list elements. IMPORTO uses "#,##0.00",
                            ' e.g. 1234.5 becomes "1,234.50" or "1.234,50" depending on the server
                            ' culture.
                            If xRis = 1 Then
                                tCli += "<LISTA>1</LISTA>"
                                tCli += "<CODLISTA><![CDATA[" & StringaZeroSeNullo(xRead("Codice_Cliente")) & "]]></CODLISTA>"
                                tCli += "<CLIENTELISTA><![CDATA[" & StringaZeroSeNullo(xRead("Cognome") + " " + xRead("Nome")) & "]]></CLIENTELISTA>"
                                tCli += "<PAGATO>" & BW_CStr(xPagato) & "</PAGATO>"
                                tCli += "<IMPORTO>" & Format(xImporto, "#,##0.00") & "</IMPORTO>"
                            Else
                                ' Any other result still emits the same five elements with empty
                                ' content, so the reply keeps a fixed shape.
                                tCli += "<LISTA>2</LISTA>"
                                tCli += "<CODLISTA></CODLISTA>"
                                tCli += "<CLIENTELISTA></CLIENTELISTA>"
                                tCli += "<PAGATO></PAGATO>"
                                tCli += "<IMPORTO></IMPORTO>"
                            End If

                            ' Only the first matching booking is processed, even if the query
                            ' returns several.
                            Exit Do
                        Loop
                    End If
                    xRead.Close()

                    ' -1 and 0 are turned into user messages. Exit Function still runs the Finally
                    ' block, so the XML is closed and returned with ESITO 0 and the message in
                    ' ERRMSG.
                    If xRis = -1 Then
                        TuttoOK = 0
                        MsgErrore = "Attenzione! L'operatore non è abilitato a superare la disponibilità dell'attività " & xDescr & " nel giorno " & Format(CDate(Datarif), "dd/MM/yyyy")
                        Exit Function
                    ElseIf xRis = 0 Then
                        TuttoOK = 0
                        MsgErrore = "Attenzione! L'utente non è abilitato alla prenotazione a " & xDescr & " nel giorno " & Format(CDate(Datarif), "dd/MM/yyyy")
                        Exit Function
                    End If

                ' Runs the same booking lookup as op "2" but passes 3 to the confirmation call. It
                ' writes no list elements and reports failure only through TuttoOK and MsgErrore.
                Case "3"
                    xRis = 0

                    Select Case TipoAttivita
                        Case "1"
                            tmpSQL = "SELECT Gestione_Prenotazioni_Corsi.ID, Gestione_Prenotazioni_Corsi.Codice_Cliente, " &
                                     "Anagrafica_Clienti.Cognome, Anagrafica_Clienti.Nome, " &
                                     "Anagrafica_Corsi.Descrizione " &
                                     " FROM Gestione_Prenotazioni_Corsi " &
                                     "INNER JOIN Anagrafica_Clienti ON Gestione_Prenotazioni_Corsi.Codice_Cliente=Anagrafica_Clienti.Codice_Cliente " &
                                     "INNER JOIN Anagrafica_Corsi ON Gestione_Prenotazioni_Corsi.Codice_Corso=Anagrafica_Corsi.Codice_Corso " &
                                     " WHERE Gestione_Prenotazioni_Corsi.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Prenotazioni_Corsi.ID_Corso=" & CLng(IDOrario) & " AND Gestione_Prenotazioni_Corsi.Data_Prenotazione=" & Data_SqlQ(Datarif) & " AND Gestione_Prenotazioni_Corsi.Enroll=0"
                        Case "2"
                            tmpSQL = "SELECT Gestione_Prenotazioni_Servizi.ID, Gestione_Prenotazioni_Servizi.Codice_Cliente, " &
                                     "Anagrafica_Clienti.Cognome, Anagrafica_Clienti.Nome, " &
                                     "Anagrafica_Servizi.Descrizione " &
                                     " FROM Gestione_Prenotazioni_Servizi " &
                                     "INNER JOIN Anagrafica_Clienti ON Gestione_Prenotazioni_Servizi.Codice_Cliente=Anagrafica_Clienti.Codice_Cliente " &
                                     "INNER JOIN Anagrafica_Servizi ON Gestione_Prenotazioni_Servizi.Codice_Servizio=Anagrafica_Servizi.Codice_Servizio " &
                                     " WHERE Gestione_Prenotazioni_Servizi.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Prenotazioni_Servizi.ID_Servizio=" & CLng(IDOrario) & " AND Gestione_Prenotazioni_Servizi.Data_Prenotazione=" & Data_SqlQ(Datarif) & " AND Gestione_Prenotazioni_Servizi.Enroll=0"
                    End Select

                    ' With no matching row, xRis stays 0 but is not checked after the loop here,
                    ' so op "3" then returns ESITO 1 with no message.
                    xRead = GetReaderFromSQL(tmpSQL, Nothing, 30)
                    If xRead.HasRows() Then
                        Do While xRead.Read()

                            xID_Lista = xRead("ID")
                            xCli_Lista = xRead("Codice_Cliente")
                            xDescr = xRead("Descrizione")
                            xRis = Conferma_Prenotazione_DaLista(3, xID_Lista, xCli_Lista, Attivita, IDOrario, Datarif, xPagato, xImporto)

                            ' The same -1 and 0 mapping as op "2" applies, but execution simply
                            ' falls through to Finally instead of exiting early.
                            If xRis = -1 Then
                                TuttoOK = 0
                                MsgErrore = "Attenzione! L'operatore non è abilitato a superare la disponibilità dell'attività " & xDescr & " nel giorno " & Format(CDate(Datarif), "dd/MM/yyyy")
                            ElseIf xRis = 0 Then
                                TuttoOK = 0
                                MsgErrore = "Attenzione! L'utente non è abilitato alla prenotazione a " & xDescr & " nel giorno " & Format(CDate(Datarif), "dd/MM/yyyy")
                            End If

                            Exit Do
                        Loop
                    End If
                    xRead.Close()
            End Select

        Catch ex As Exception
            ' Any exception, such as a failed CDate or CLng conversion or a database error,
            ' becomes ESITO 0 with the exception text. The text is also logged with the function
            ' name.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString


            sArgv = "Funzione: " & FunctionName & " Numero errore: " & CStr(Err.Number) & " Messaggio errore: " & MsgErrore
            WriteLog(sArgv)
        Finally
            ' Runs on every path, so ESITO and ERRMSG are always the last elements before the
            ' closing root tag. ERRMSG is empty when MsgErrore is still Nothing.
            tCli += "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            tCli += "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
            tCli += "</CLIENTI>"

            Clienti_Attivita_Lista = tCli

            xRead = Nothing
            ' The shared connection is closed whenever it is open, so the next call that uses
            ' cnGlob reopens it from strConnection.
            If cnGlob.State = ConnectionState.Open Then cnGlob.Close()
        End Try

    End Function


End Class
