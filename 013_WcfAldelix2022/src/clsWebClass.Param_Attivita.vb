Imports System.ServiceModel.Web
Imports System.Web

Partial Public Class clsWebClass

#Region "Prelievo parametri"

    ''' <summary>
    ''' Returns the web booking settings of one activity as a tag string wrapped in ATTIVITA. The
    ''' first two characters of the code choose which registry table is read. Because the Finally
    ''' block appends ESITO, ERRMSG and the closing tag, the caller gets a complete envelope whether
    ''' the query succeeds, finds no row or throws.
    ''' </summary>
    Function Param_Attivita(ByRef Attivita As String) As String

        Dim strRicerca As String
        Dim strMsgRis As String

        ' The Short locals take numeric columns by implicit conversion. A DBNull, or a value
        ' outside the Short range, in any of these columns raises an exception that the Catch
        ' below turns into ESITO 0.
        Dim Opt1 As Short
        Dim OraInizio As String
        Dim OraFine As String
        Dim Msg1 As String
        Dim Opt2 As Short
        Dim DayInizio As Short
        Dim AddFine As Short
        Dim OraLimite As String
        Dim EmailCliente As Short
        Dim EmailCentro As Short
        Dim VisAddetto As Short

        Const ThisFunc As String = "Param_Attivita"


        Dim myReader As SqlClient.SqlDataReader

        ' The root tag is opened before the Try, so it is present even when opening the connection
        ' fails.
        strMsgRis = "<ATTIVITA>"
        Try
            ' cnGlob is a shared connection. It is opened here only if it is not already open, and
            ' the Finally block closes it, so each call starts and ends with its own open and
            ' close.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' MsgErrore and TuttoOK are shared fields reset on every call. The Finally block
            ' reports them as ERRMSG and ESITO, with 1 meaning success and 0 meaning failure.
            MsgErrore = vbNullString
            TuttoOK = 1

            ' The requested code is echoed back before any lookup, so it appears even when no
            ' settings row is found.
            strMsgRis = strMsgRis & "<CODATTIVITA>" & Attivita & "</CODATTIVITA>"

            ' The prefix picks the table. "ST" reads Anagrafica_Strutture, "CS" reads
            ' Anagrafica_Corsi and "SE" reads Anagrafica_Servizi. For example, "CS0012" is looked
            ' up as Codice_Corso in Anagrafica_Corsi.
            Select Case Left(Attivita, 2)

                Case "ST"

                    ' The structures query supplies a constant 0 aliased as Vis_Addetto_Web. This
                    ' lets the reader loop below read the same eleven column names from all three
                    ' tables.
                    strRicerca = "" _
                               & "SELECT Fascia_Web, OraInizio_Pren_Web, OraFine_Pren_Web, Msg1_Web, Limite_Web, WDay_Inizio_Web, DayAdd_Web, StartFascia_Web, Invio_Email_Cliente, Invio_Email_Centro, 0 AS Vis_Addetto_Web " _
                               & " FROM Anagrafica_Strutture " _
                               & " WHERE Codice_Struttura=" & CChrQ(Attivita)

                Case "CS"

                    strRicerca = "" _
                               & "SELECT Fascia_Web, OraInizio_Pren_Web, OraFine_Pren_Web, Msg1_Web, Limite_Web, WDay_Inizio_Web, DayAdd_Web, StartFascia_Web, Invio_Email_Cliente, Invio_Email_Centro, Vis_Addetto_Web " _
                               & " FROM Anagrafica_Corsi " _
                               & " WHERE Codice_Corso=" & CChrQ(Attivita)

                Case "SE"

                    strRicerca = "" _
                               & "SELECT Fascia_Web, OraInizio_Pren_Web, OraFine_Pren_Web, Msg1_Web, Limite_Web, WDay_Inizio_Web, DayAdd_Web, StartFascia_Web, Invio_Email_Cliente, Invio_Email_Centro, Vis_Addetto_Web " _
                               & " FROM Anagrafica_Servizi " _
                               & " WHERE Codice_Servizio=" & CChrQ(Attivita)
            End Select

            ' Only the first row matters, since the loop leaves after one pass. With no matching
            ' row, no setting tags are emitted, yet ESITO stays 1.
            myReader = GetReaderFromSQL(strRicerca, Nothing, 30)
            If myReader.HasRows Then
                Do While myReader.Read
                    Opt1 = myReader("Fascia_Web")
                    ' The "HH:mm" pattern gives a 24-hour hour and minutes, so a stored time of
                    ' 14:05 is sent as "14:05". The same applies to OraFine and OraLimite.
                    OraInizio = Format(myReader("OraInizio_Pren_Web"), "HH:mm")
                    OraFine = Format(myReader("OraFine_Pren_Web"), "HH:mm")
                    Msg1 = BW_CStr(myReader("Msg1_Web"))
                    Opt2 = myReader("Limite_Web")
                    DayInizio = myReader("WDay_Inizio_Web")
                    AddFine = myReader("DayAdd_Web")
                    OraLimite = Format(myReader("StartFascia_Web"), "HH:mm")
                    EmailCliente = myReader("Invio_Email_Cliente")
                    EmailCentro = myReader("Invio_Email_Centro")
                    VisAddetto = myReader("Vis_Addetto_Web")

                    ' The setting tags follow a fixed order. DESMSG is wrapped in CDATA so that
                    ' message text containing markup characters is carried as text.
                    strMsgRis = strMsgRis & "<OPT1>" & BW_CStr(Opt1) & "</OPT1>"
                    strMsgRis = strMsgRis & "<ORAINIZIO>" & BW_CStr(OraInizio) & "</ORAINIZIO>"
                    strMsgRis = strMsgRis & "<ORAFINE>" & BW_CStr(OraFine) & "</ORAFINE>"
                    strMsgRis = strMsgRis & "<DESMSG><![CDATA[" & StringaZeroSeNullo(Msg1) & "]]></DESMSG>"
                    strMsgRis = strMsgRis & "<OPT2>" & BW_CStr(Opt2) & "</OPT2>"
                    strMsgRis = strMsgRis & "<DAYINIZIO>" & BW_CStr(DayInizio) & "</DAYINIZIO>"
                    strMsgRis = strMsgRis & "<ADDFINE>" & BW_CStr(AddFine) & "</ADDFINE>"
                    strMsgRis = strMsgRis & "<ORALIMITE>" & BW_CStr(OraLimite) & "</ORALIMITE>"
                    strMsgRis = strMsgRis & "<EMAILCLIENTE>" & BW_CStr(EmailCliente) & "</EMAILCLIENTE>"
                    strMsgRis = strMsgRis & "<EMAILCENTRO>" & BW_CStr(EmailCentro) & "</EMAILCENTRO>"

                    strMsgRis = strMsgRis & "<VISADDETTO>" & BW_CStr(VisAddetto) & "</VISADDETTO>"

                    ' Leaving after the first row ignores any further matches for the same code.
                    Exit Do
                Loop
            End If

            myReader.Close()

        Catch ex As Exception
            ' Any exception marks the call as failed and keeps the exception text for ERRMSG.
            ' WriteLog receives the function name and Err.Number as well.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & ThisFunc & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
        Finally
            ' ESITO and ERRMSG are always the last two tags before the closing ATTIVITA tag.
            strMsgRis = strMsgRis & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            strMsgRis = strMsgRis & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
            strMsgRis = strMsgRis & "</ATTIVITA>"

            Param_Attivita = strMsgRis

            myReader = Nothing
            ' Closing here keeps the shared connection from staying open between calls.
            If cnGlob.State = ConnectionState.Open Then
                cnGlob.Close()
            End If

        End Try

    End Function

#End Region

#Region "QR Code"

    ''' <summary>
    ''' Handles four QR code operations selected by op. "1" clears unused codes and reports the
    ''' daily quota left, "2" records a newly issued code, "3" cancels unused codes, and "4"
    ''' validates a scanned code and queues an entry request for a terminal. Tipo 0 rows are issued
    ''' codes and Tipo 1 rows are reads. The result is a QRCODE tag string.
    ''' </summary>
    Function Generazione_QRCode(ByRef op As String, ByRef Cliente As String, ByRef QRCode As String, ByRef CodiceUID As String, ByRef sValidita As String) As String

        Dim strRicerca As String
        Dim strMsgRis As String

        Dim DataReg As Date

        Dim newVal As Object

        Dim nExist As Short
        Dim QRMax As Short
        Dim nToAdd As Short

        Dim nDur As Object

        Dim TipoClie As String

        Dim PrefisQR As Object
        Dim SuffisQR As Object
        Dim Dispositivo As Object
        Dim CodiceBis As String

        Const ThisFunc As String = "Generazione_QRCode"


        Dim myReader As SqlClient.SqlDataReader

        strMsgRis = "<QRCODE>"
        Try
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' Today carries no time part, so Data_Reg comparisons group codes by calendar day.
            DataReg = Today

            MsgErrore = vbNullString
            TuttoOK = 1


            ' op is compared as text. Any value other than "1" to "4" returns ESITO 1 without
            ' touching the database.
            Select Case op

                Case "1"

                    'Cancella QRCode precedentemente emessi e non ancora utilizzati
                    strRicerca = "DELETE FROM Gestione_QR_Code  WHERE Tipo=0 AND Codice_Cliente=" & CChrQ(Cliente) & " AND Usato=0"
                    ' Pending Tipo 0 codes with Usato=0 for this client are removed before the
                    ' quota is reported, so a new request replaces any earlier unused code.
                    RunCommandFromSQL(strRicerca, Nothing, 30)

                    ' The daily limit is 10, and nToAdd is 10 minus the number of today's used
                    ' Tipo 0 codes. For example, 7 used today gives RESIDUI 3. Ten or more gives
                    ' RESIDUI 0, the limit message and ESITO 0.
                    QRMax = 10
                    newVal = "*"
                    nExist = DCountQ(newVal, "Gestione_QR_Code", "Tipo=0 AND Codice_Cliente=" & CChrQ(Cliente) & " And Data_Reg=" & Data_SqlQ(DataReg) & " And Usato=1", 0)
                    nToAdd = QRMax - nExist
                    If nToAdd > 0 Then
                        strMsgRis = strMsgRis & "<RESIDUI>" & BW_CStr(nToAdd) & "</RESIDUI>"
                    Else
                        strMsgRis = strMsgRis & "<RESIDUI>0</RESIDUI>"
                        MsgErrore = "Non è possibile generare un nuovo QR Code, è stato raggiunto il limite giornaliero di codici utilizzabili (10)."
                        TuttoOK = 0
                    End If

                Case "2"

                    'Concessione QR Code
                    strRicerca = "" _
                               & "SELECT TOP 1 Disp_Code" _
                               & " FROM Gestione_QR_Code " _
                               & " WHERE Tipo=0 AND Codice_Cliente=" & CChrQ(Cliente) & " AND Usato=1 AND ResetDisp=0"
                    ' Device binding: one used, non-reset Tipo 0 row is read for the client. If
                    ' its Disp_Code differs from CodiceUID, the request is refused. With no such
                    ' row, any device is accepted.
                    myReader = GetReaderFromSQL(strRicerca, Nothing, 30)
                    If myReader.HasRows Then
                        Do While myReader.Read
                            If CodiceUID = CStr(myReader("Disp_Code")) Then
                                Exit Do
                            Else
                                MsgErrore = "Non è possibile generare nuovi QR Code utilizzando dispositivi diversi."
                                TuttoOK = 0
                                Exit Do
                            End If
                        Loop
                    End If
                    myReader.Close()

                    ' The new code is stored only if the device check left TuttoOK at 1.
                    If TuttoOK = 1 Then
                        ' The validity is in seconds. It defaults to 5 when the Nullo_Vuoto check
                        ' on sValidita is nonzero, otherwise it is CInt(sValidita). A non-numeric
                        ' value makes CInt throw, which ends in ESITO 0.
                        If Nullo_Vuoto(sValidita) <> 0 Then
                            nDur = 5
                        Else
                            nDur = CInt(sValidita)
                        End If

                        ' The row is stored with Usato 0 and operator 'WEB'. Ora_Scad is the
                        ' server's current time plus nDur seconds, so "30" gives an expiry 30
                        ' seconds later. Unused rows like this are what ops 1 and 3 delete.
                        strRicerca = "" _
                                   & "INSERT INTO Gestione_QR_Code (Tipo, Codice_Cliente, QR_Code, Disp_Code, Data_Reg, Usato, Codice_Operatore, Ora_Scad) " _
                                   & " VALUES (" _
                                   & "0" _
                                   & ", " & CChrQ(Cliente) _
                                   & ", " & CChrQ(QRCode) _
                                   & ", " & CChrQ(CodiceUID) _
                                   & ", " & Data_SqlQ(DataReg) _
                                   & ", 0" _
                                   & ", 'WEB', DATEADD(second, " & nDur & ", CONVERT(datetime, getdate(), 108)))"
                        RunCommandFromSQL(strRicerca, Nothing, 30)
                    End If

                Case "3"

                    'Annulla QR Code
                    'Cancella QRCode precedentemente emessi e non ancora utilizzati
                    strRicerca = "DELETE FROM Gestione_QR_Code  WHERE Tipo=0 AND Codice_Cliente=" & CChrQ(Cliente) & " AND Usato=0"
                    ' Cancelling runs the same delete as op 1 but reports no quota, only ESITO and
                    ' ERRMSG.
                    RunCommandFromSQL(strRicerca, Nothing, 30)

                Case "4"

                    'Lettura QR Code

                    If Len(QRCode) <> 7 Then
                        ' A failed check does not stop the later checks. Each one can overwrite
                        ' MsgErrore, so ERRMSG shows the last failure, while TuttoOK stays 0 once
                        ' set.
                        MsgErrore = "Codice QR Code non formattato correttamente."
                        TuttoOK = 0
                    End If

                    ' A seven-character code is split in two. The first four characters must equal
                    ' the configured Codice_Impianto, and the last three must be a terminal's
                    ' Indirizzo. For example, "ABCD123" gives prefix "ABCD" and suffix "123".
                    PrefisQR = Left(QRCode, 4)
                    SuffisQR = Right(QRCode, 3)

                    'Controllo di verifica parametri di funzionamento
                    Dispositivo = DLookUpQ("Codice_Impianto", "Impostazioni_Funzionamento", "(1=1)")
                    If Nullo_Vuoto(Dispositivo) <> 0 Then
                        MsgErrore = "Funzionalità non attiva."
                        TuttoOK = 0
                    Else
                        ' Both operands are Object, so the comparison is resolved at run time
                        ' between the code prefix and the stored value.
                        If PrefisQR <> Dispositivo Then
                            MsgErrore = "Codice QR Code non riconosciuto."
                            TuttoOK = 0
                        End If
                    End If

                    'Verifica della codifica dell'utente
                    TipoClie = Left(Cliente, 2)
                    ' The first two characters of Cliente choose the registry: CL, CO, IS, ME, FI,
                    ' ET or OP. Each registry has a Codice_Bis column, which is the value later
                    ' written to Stato_Terminali.
                    Select Case TipoClie

                        Case "CL"  'Entrata di utente censito come cliente
                            strRicerca = "" _
                                       & "SELECT TOP 1 Codice_Bis" _
                                       & " FROM Anagrafica_Clienti" _
                                       & " WHERE Codice_Cliente=" & CChrQ(Cliente)

                        Case "CO"  'Entrata di utente censito come consulente
                            strRicerca = "" _
                                       & "SELECT TOP 1 Codice_Bis" _
                                       & " FROM Anagrafica_Consulenti" _
                                       & " WHERE Codice_Consulente=" & CChrQ(Cliente)

                        Case "IS"   'Entrata di utente censito come istruttore
                            strRicerca = "" _
                                       & "SELECT TOP 1 Codice_Bis" _
                                       & " FROM Anagrafica_Istruttori" _
                                       & " WHERE Codice_Istruttore=" & CChrQ(Cliente)

                        Case "ME"  'Entrata di utente censito come medico
                            strRicerca = "" _
                                     & "SELECT TOP 1 Codice_Bis" _
                                     & " FROM Anagrafica_Medici" _
                                     & " WHERE Codice_Medico=" & CChrQ(Cliente)

                        Case "FI"  'Entrata di utente censito come fisioterapista
                            strRicerca = "" _
                                       & "SELECT TOP 1 Codice_Bis" _
                                       & " FROM Anagrafica_Fisioterapisti" _
                                       & " WHERE Codice_Fisioterapista=" & CChrQ(Cliente)

                        Case "ET"  'Entrata di utente censito come estetista
                            strRicerca = "" _
                                        & "SELECT TOP 1 Codice_Bis" _
                                        & " FROM Anagrafica_Estetisti" _
                                        & " WHERE Codice_Estetista=" & CChrQ(Cliente)

                        Case "OP"   'Entrata di utente censito come operatore
                            strRicerca = "" _
                                        & "SELECT TOP 1 Codice_Bis" _
                                        & " FROM Anagrafica_Operatori" _
                                        & " WHERE Codice_Operatore=" & CChrQ(Cliente)
                    End Select
                    ' When the person is found, CodiceBis is their Codice_Bis, falling back to
                    ' Cliente itself when that value is flagged by Nullo_Vuoto. If no row is
                    ' found, the code is reported as not recognised.
                    myReader = GetReaderFromSQL(strRicerca, Nothing, 30)
                    If myReader.HasRows = True Then
                        Do While myReader.Read
                            newVal = myReader("Codice_Bis")
                            If Not Nullo_Vuoto(newVal) Then
                                CodiceBis = myReader("Codice_Bis")
                            Else
                                CodiceBis = Cliente
                            End If
                            Exit Do
                        Loop
                    Else
                        MsgErrore = "Attenzione! Codice utente/personale non riconosciuto."
                        TuttoOK = 0
                    End If
                    myReader.Close()

                    ' The three-character suffix must match the Indirizzo of a row in
                    ' Dettaglio_Terminali, otherwise the entrance is reported as not linked.
                    strRicerca = "" _
                               & "SELECT TOP 1 ID" _
                               & " FROM Dettaglio_Terminali " _
                               & " WHERE Indirizzo=" & Num_SqlQ(SuffisQR)
                    myReader = GetReaderFromSQL(strRicerca, Nothing, 30)
                    If myReader.HasRows = False Then
                        MsgErrore = "Attenzione! Ingresso non collegato correttamente al codice QR Code."
                        TuttoOK = 0
                    End If
                    myReader.Close()

                    ' This is the same device binding as op 2, but it checks earlier Tipo 1 read
                    ' rows. A client who has scanned with one device cannot scan with another
                    ' while ResetDisp is 0.
                    strRicerca = "" _
                               & "SELECT TOP 1 Disp_Code" _
                               & " FROM Gestione_QR_Code " _
                               & " WHERE Tipo=1 AND Codice_Cliente=" & CChrQ(Cliente) & " AND ResetDisp=0"
                    myReader = GetReaderFromSQL(strRicerca, Nothing, 30)
                    If myReader.HasRows = True Then
                        Do While myReader.Read
                            If CodiceUID = CStr(myReader("Disp_Code")) Then
                                Exit Do
                            Else
                                MsgErrore = "Attenzione! Non è possibile utilizzare dispositivi diversi per la lettura di QR Code."
                                TuttoOK = 0
                                Exit Do
                            End If
                        Loop
                    End If
                    myReader.Close()

                    ' Nothing is written unless every check above left TuttoOK at 1.
                    If TuttoOK = 1 Then
                        ' Earlier pending status 500 rows carrying the same CodiceBis are removed
                        ' first, so repeated scans from this path do not stack requests.
                        strRicerca = "" _
                                   & "DELETE FROM Stato_Terminali " _
                                   & " WHERE Stato=500 AND Messaggio=" & CChrQ(CodiceBis)
                        RunCommandFromSQL(strRicerca, Nothing, 30)

                        'Inserimento della richiesta a standard
                        strRicerca = "" _
                                   & "INSERT INTO Stato_Terminali (Indirizzo, Stato, Messaggio) " _
                                   & " VALUES (" _
                                   & Num_SqlQ(SuffisQR) _
                                   & ", 500" _
                                   & ", " & CChrQ(CodiceBis) _
                                   & ")"
                        ' Queues a status 500 request for the terminal at the suffix address, with
                        ' CodiceBis as its message.
                        RunCommandFromSQL(strRicerca, Nothing, 30)

                        'Inserimento di supporto
                        strRicerca = "" _
                                   & "INSERT INTO Gestione_QR_Code (Tipo, Codice_Cliente, QR_Code, Disp_Code, Data_Reg, Codice_Operatore) " _
                                   & " VALUES (" _
                                   & "1" _
                                   & ", " & CChrQ(Cliente) _
                                   & ", " & CChrQ(QRCode) _
                                   & ", " & CChrQ(CodiceUID) _
                                   & ", " & Data_SqlQ(DataReg) _
                                   & ", 'WEB')"
                        ' The read is recorded as a Tipo 1 row with the device, which is what the
                        ' device check above tests on the next scan.
                        RunCommandFromSQL(strRicerca, Nothing, 30)
                    End If

                ' An unknown op falls through here with no database action.
                Case Else


            End Select

        Catch ex As Exception
            ' Errors are handled the same way as in Param_Attivita: ESITO 0 and the exception text
            ' logged.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & ThisFunc & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
        Finally
            ' For op 1, RESIDUI has already been added, so it appears before ESITO and ERRMSG.
            strMsgRis = strMsgRis & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            strMsgRis = strMsgRis & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
            strMsgRis = strMsgRis & "</QRCODE>"

            Generazione_QRCode = strMsgRis

            ' The shared connection is closed on every exit path.
            myReader = Nothing
            If cnGlob.State = ConnectionState.Open Then
                cnGlob.Close()
            End If

        End Try

    End Function

#End Region


End Class
