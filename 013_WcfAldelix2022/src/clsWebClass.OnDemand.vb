Option Strict Off
Option Explicit On

Imports System.Data.SqlClient

Partial Public Class clsWebClass

    ''' <summary>
    ''' Returns up to 10 Gestione_OnDemand rows for one client as VIDEO elements inside an ONDEMAND
    ''' envelope, followed by PREC and SUCC blocks and the ESITO/ERRMSG outcome. The rows are chosen
    ''' relative to IDRif, and the newest Data_Reg/Ora_Reg come first. The connection and the
    ''' outcome fields TuttoOK and MsgErrore are not declared here; they are shared with the other
    ''' methods of the class.
    ''' </summary>
    Public Function OnDemand_Cronologia(ByRef Cliente As String, ByRef IDRif As String, ByRef op As String) As String
        Dim myQUESTION As String
        Dim aRis As SqlDataReader
        Dim Esito As String
        Dim DataReg As Object
        Dim OraReg As Object
        Dim DesAbb As Object
        Dim gRif As String
        Dim Codice_Abb As String
        ' Prif ends as the ID of the first row read and Srif as the ID of the last row read. Both
        ' start at 0 and stay 0 when the listing returns no rows.
        Dim Prif As Object
        Dim Srif As Object
        Dim FunctionName As String

        FunctionName = "OnDemand_VideoSel"


        ' Esito holds the opening tag before the Try, so the Finally block can always complete the
        ' envelope, even after an exception.
        Esito = "<ONDEMAND>"
        Try

            ' The connection is opened only when it is not already open, and Finally closes it
            ' again, so every call leaves cnGlob closed.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' TuttoOK = 1 means success until the Catch block sets it to 0; MsgErrore stays
            ' Nothing unless an exception occurs.
            MsgErrore = Nothing
            TuttoOK = 1

            gRif = Format(Today, "dd/MM/yyyy")
            gRif = Format(Now, "HH:mm")


            Prif = 0
            Srif = 0

            ' op chooses the side of IDRif. "1" keeps IDs strictly below it and "2" keeps IDs
            ' strictly above it; any other value assigns no query text before the reader call.
            ' Because the ordering is by registration date and time and not by ID, the 10 rows are
            ' the most recent ones on that side of IDRif.
            Select Case op
                Case "1"
                    myQUESTION = "SELECT TOP 10 Gestione_OnDemand.ID, Gestione_OnDemand.Codice_Cliente, Gestione_OnDemand.Titolo_Video, Gestione_OnDemand.Codice_Abbonamento, Gestione_OnDemand.Data_Reg, Gestione_OnDemand.Ora_Reg, Gestione_OnDemand.Scalato " &
                                 " FROM Gestione_OnDemand " &
                                 " WHERE Gestione_OnDemand.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_OnDemand.ID<" & Num_SqlQ(IDRif) & " ORDER BY Gestione_OnDemand.Data_Reg DESC, Gestione_OnDemand.Ora_Reg DESC"

                Case "2"
                    myQUESTION = "SELECT TOP 10 Gestione_OnDemand.ID, Gestione_OnDemand.Codice_Cliente, Gestione_OnDemand.Titolo_Video, Gestione_OnDemand.Codice_Abbonamento, Gestione_OnDemand.Data_Reg, Gestione_OnDemand.Ora_Reg, Gestione_OnDemand.Scalato " &
                                 " FROM Gestione_OnDemand " &
                                 " WHERE Gestione_OnDemand.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_OnDemand.ID>" & Num_SqlQ(IDRif) & " ORDER BY Gestione_OnDemand.Data_Reg DESC, Gestione_OnDemand.Ora_Reg DESC"

            End Select

            aRis = GetReaderFromSQL(myQUESTION, Nothing, 30)
            ' With no rows the loop is skipped, so Prif and Srif remain 0 for the PREC and SUCC
            ' queries below.
            If aRis.HasRows Then
                Do While aRis.Read
                    ' Only the first row sets Prif, while every row overwrites Srif. For example,
                    ' rows read with IDs 48, 45, 41 give Prif 48 and Srif 41.
                    If Prif = 0 Then
                        Prif = aRis("ID")
                    End If
                    Srif = aRis("ID")
                    DataReg = Format(aRis("Data_Reg"), "dd/MM/yyyy")
                    OraReg = Format(aRis("Ora_Reg"), "HH:mm")

                    DesAbb = Nothing
                    ' The first two characters of Codice_Abbonamento pick the description source.
                    ' "AB" reads Anagrafica_Abbonamenti. "PA" reads Anagrafica_Pacchetti and, when
                    ' that gives a value Nullo_Vuoto accepts, falls back to
                    ' Anagrafica_Pacchetti_Multipli. Any other prefix leaves DesAbb as Nothing.
                    Codice_Abb = Left(aRis("Codice_Abbonamento"), 2)
                    Select Case Codice_Abb
                        Case "AB"
                            DesAbb = DLookUpQ("Descrizione", "Anagrafica_Abbonamenti", "Codice_Abbonamento=" & CChrQ(aRis("Codice_Abbonamento")))
                        Case "PA"
                            DesAbb = DLookUpQ("Descrizione", "Anagrafica_Pacchetti", "Codice_Pacchetto=" & CChrQ(aRis("Codice_Abbonamento")))
                            If Nullo_Vuoto(DesAbb) Then
                                DesAbb = DLookUpQ("Descrizione", "Anagrafica_Pacchetti_Multipli", "Codice_PacchettoM=" & CChrQ(aRis("Codice_Abbonamento")))
                            End If
                    End Select


                    Esito = Esito & "<VIDEO>"
                    ' The text fields are wrapped in CDATA after StringaZeroSeNullo; SCALATA is
                    ' written as a bare value through BW_CStr.
                    Esito = Esito & "<TITOLO><![CDATA[" & StringaZeroSeNullo(aRis("Titolo_Video")) & "]]></TITOLO>"
                    Esito = Esito & "<DESABB><![CDATA[" & StringaZeroSeNullo(DesAbb) & "]]></DESABB>"
                    Esito = Esito & "<DATAREG><![CDATA[" & StringaZeroSeNullo(DataReg) & "]]></DATAREG>"
                    Esito = Esito & "<ORAREG><![CDATA[" & StringaZeroSeNullo(OraReg) & "]]></ORAREG>"

                    Esito = Esito & "<SCALATA>" & BW_CStr(aRis("Scalato")) & "</SCALATA>"
                    Esito = Esito & "</VIDEO>"
                Loop
            End If
            ' The listing reader is closed before the PREC and SUCC lookups open new readers.
            aRis.Close()

            ' PREC checks whether the client has any row with an ID greater than Prif. If so it
            ' emits Prif itself, otherwise 0. For example, Prif 48 with an existing ID 60 gives
            ' <ID>48</ID>.
            Esito = Esito & "<PREC>"
            myQUESTION = "SELECT TOP 1 Gestione_OnDemand.ID " &
                                 " FROM Gestione_OnDemand " &
                                 " WHERE Gestione_OnDemand.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_OnDemand.ID>" & Num_SqlQ(Prif)

            aRis = GetReaderFromSQL(myQUESTION, Nothing, 30)
            If aRis.HasRows Then
                Do While aRis.Read
                    Esito = Esito & "<ID>" & BW_CStr(Prif) & "</ID>"
                    Exit Do
                Loop
            Else
                Esito = Esito & "<ID>0</ID>"
            End If
            aRis.Close()

            Esito = Esito & "</PREC>"

            ' SUCC mirrors PREC in the other direction. It emits Srif when the client has any row
            ' with an ID below Srif, otherwise 0.
            Esito = Esito & "<SUCC>"
            myQUESTION = "SELECT TOP 1 Gestione_OnDemand.ID " &
                                 " FROM Gestione_OnDemand " &
                                 " WHERE Gestione_OnDemand.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_OnDemand.ID<" & Num_SqlQ(Srif)

            aRis = GetReaderFromSQL(myQUESTION, Nothing, 30)
            If aRis.HasRows Then
                Do While aRis.Read
                    Esito = Esito & "<ID>" & BW_CStr(Srif) & "</ID>"
                    Exit Do
                Loop
            Else
                Esito = Esito & "<ID>0</ID>"
            End If
            aRis.Close()

            Esito = Esito & "</SUCC>"

        Catch ex As Exception
            ' Markup already appended to Esito is kept, so a partial VIDEO list can precede ESITO
            ' 0 and the exception message.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & FunctionName & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
        Finally

            ' This runs on both the success and the error path. MsgErrore goes into CDATA as it
            ' is, and is empty when no exception occurred.
            esito = Esito & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            Esito = Esito & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
            Esito = Esito & "</ONDEMAND>"
            OnDemand_Cronologia = Esito

            aRis = Nothing
            If cnGlob.State = ConnectionState.Open Then cnGlob.Close()
        End Try

    End Function

    ''' <summary>
    ''' Opens the shared connection, resets TuttoOK and MsgErrore, and returns the ONDEMAND envelope
    ''' with ESITO and ERRMSG. ESITO is 0 only if opening the connection throws.
    ''' </summary>
    Public Function OnDemand_Logout(ByRef Cliente As String, ByRef Token_Sessione As String) As String
        Dim Esito As String
        Dim FunctionName As String

        FunctionName = "OnDemand_Logout"


        Esito = "<ONDEMAND>"
        Try

            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            MsgErrore = Nothing
            TuttoOK = 1


        Catch ex As Exception
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & FunctionName & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
        Finally

            esito = Esito & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            Esito = Esito & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
            Esito = Esito & "</ONDEMAND>"
            OnDemand_Logout = Esito

            If cnGlob.State = ConnectionState.Open Then cnGlob.Close()
        End Try

    End Function

    ''' <summary>
    ''' Lists the course slots that are scheduled today and have not yet ended, for courses flagged
    ''' OnDemand with a non-empty Link_Folder. Slots are ordered by start time and then by course
    ''' description, and each becomes a LIVE element inside PALINSESTO.
    ''' </summary>
    Public Function OnDemand_Palinsesto_Live() As String
        Dim myQUESTION As String
        Dim aRis As SqlDataReader
        Dim Esito As String
        Dim LGiorno As Object
        Dim rGiorno As String
        Dim rOra As String
        Dim gIstrutt As Object
        Dim aRis1 As Object
        Dim FunctionName As String

        FunctionName = "OnDemand_Palinsesto_Live"


        Esito = "<PALINSESTO>"
        Try

            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            MsgErrore = Nothing
            TuttoOK = 1

            rGiorno = Format(Today, "dd/MM/yyyy")
            rOra = Format(Now, "HH:mm")
            ' Weekday with FirstDayOfWeek.Monday numbers Monday as 1 through Sunday as 7. For
            ' example, a Wednesday gives 3, which is compared with GiornoSettimana.
            LGiorno = Weekday(Today, FirstDayOfWeek.Monday)


            ' Three conditions select the slots: today must fall between DaData and AData,
            ' GiornoSettimana must match today, and AOre must be later than the current time.
            ' Slots already in progress are therefore kept. At 10:15, a 10:00–11:00 slot stays and
            ' an 08:00–09:00 slot is dropped.
            myQUESTION = "SELECT Orario_Istruttori_Corsi.ID, Orario_Istruttori_Corsi.Codice_Corso, Anagrafica_Corsi.Descrizione, Anagrafica_Corsi.Link_Folder, Anagrafica_Corsi.Msg2_Web, Orario_Istruttori_Corsi.DaOre, Orario_Istruttori_Corsi.AOre " &
                    " FROM Orario_Istruttori_Corsi" &
                    " INNER JOIN Anagrafica_Corsi ON Orario_Istruttori_Corsi.Codice_Corso=Anagrafica_Corsi.Codice_Corso " &
                    " WHERE Anagrafica_Corsi.OnDemand<>0 AND (Anagrafica_Corsi.Link_Folder Is Not Null AND Anagrafica_Corsi.Link_Folder<>'') " &
                    " AND Orario_Istruttori_Corsi.GiornoSettimana=" & LGiorno & " AND " & Data_SqlQ(rGiorno) & " BETWEEN Orario_Istruttori_Corsi.DaData AND Orario_Istruttori_Corsi.AData " &
                    " AND Orario_Istruttori_Corsi.AOre>" & Ora_SqlQ(rOra) & " ORDER BY Orario_Istruttori_Corsi.DaOre, Anagrafica_Corsi.Descrizione"

            aRis = GetReaderFromSQL(myQUESTION, Nothing, 30)
            If aRis.HasRows Then
                Do While aRis.Read
                    ' For each slot, this takes the first Corsi_Personale.Codice linked to the
                    ' slot ID, or Nothing when none exists. The query runs while the outer reader
                    ' is still open.
                    myQUESTION = "SELECT TOP 1 Corsi_Personale.Codice " &
                            " FROM Corsi_Personale " &
                            " WHERE Corsi_Personale.ID_Corso=" & aRis("ID")
                    aRis1 = GetReaderFromSQL(myQUESTION, Nothing, 30)
                    If aRis1.HasRows Then
                        Do While aRis1.Read
                            gIstrutt = aRis1("Codice")
                            Exit Do
                        Loop
                    Else
                        gIstrutt = Nothing
                    End If
                    aRis1.Close()

                    ' When a staff code was found, today's Agenda_Istruttore entry for this course
                    ' and slot that has that code as Codice_Sostituto replaces gIstrutt with its
                    ' Codice_Istruttore.
                    If Not Nullo_Vuoto(gIstrutt) Then
                        myQUESTION = "SELECT TOP 1 Agenda_Istruttore.Codice_Istruttore " &
                                " FROM Agenda_Istruttore" &
                                " INNER JOIN Anagrafica_Istruttori ON Agenda_Istruttore.Codice_Istruttore=Anagrafica_Istruttori.CodiceIstruttore " &
                                " WHERE Agenda_Istruttore.Codice2=" & CChrQ(aRis("Codice_Corso")) & " AND Agenda_Istruttore.Data_Appuntamento=" & Data_SqlQ(rGiorno) & " AND Agenda_Istruttore.IDProv=" & aRis("ID") &
                                " AND Agenda_Istruttore.Codice_Sostituto='" & gIstrutt & "'"

                        aRis1 = GetReaderFromSQL(myQUESTION, Nothing, 30)
                        If aRis1.HasRows Then
                            Do While aRis1.Read
                                gIstrutt = aRis1("Codice_Istruttore")
                                Exit Do
                            Loop
                        End If
                        aRis1.Close()
                    End If

                    Esito = Esito & "<LIVE>"

                    ' The WHERE clause guarantees Link_Folder is neither null nor empty, so TOKENV
                    ' always has content. Unlike TITOLO, it is not wrapped in CDATA.
                    Esito = Esito + "<TOKENV>" + aRis("Link_Folder") + "</TOKENV>"
                    Esito = Esito & "<TITOLO><![CDATA[" & StringaZeroSeNullo(aRis("Descrizione")) & "]]></TITOLO>"

                    Esito = Esito & "</LIVE>"

                Loop

            End If

            ' The outer reader is closed only after every nested lookup for every slot has
            ' finished.
            aRis.Close()

        Catch ex As Exception
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & FunctionName & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
        Finally

            esito = Esito & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            Esito = Esito & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
            Esito = Esito & "</PALINSESTO>"
            OnDemand_Palinsesto_Live = Esito

            aRis = Nothing
            If cnGlob.State = ConnectionState.Open Then cnGlob.Close()
        End Try

    End Function

    ''' <summary>
    ''' Records a mail for the client as a Clienti_Mailing row, using today's date and the fixed
    ''' values Tipo_Mailing 3, operator 'WEB', Formato_Messaggio 1 and Tipologia 2. ESITO 1 only
    ''' means the insert raised no exception.
    ''' </summary>
    Public Function Invia_EMail(ByRef Cliente As String, ByRef OggettoM As String, ByRef TestoM As String) As String
        Dim myQUESTION As String
        Dim FunctionName As String

        FunctionName = "Invia_EMail"


        Try

            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            MsgErrore = Nothing
            TuttoOK = 1

            myQUESTION = "INSERT INTO Clienti_Mailing (Codice_Cliente, Tipo_Mailing, Data_Invio, TestoSMS, Codice_Operatore, Formato_Messaggio, Oggetto_Messaggio, Tipologia) " &
                            " VALUES (" & CChrQ(Cliente) & ", 3, " & Data_SqlQ(CObj(Today)) & ", " & CChrQ(TestoM) & ", 'WEB', 1, " & CChrQ(OggettoM) & ", 2)"

            Call RunCommandFromSQL(myQUESTION, Nothing, 30)

        Catch ex As Exception
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & FunctionName & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
        Finally

            ' The whole INVIOEMAIL envelope is built here, so the caller gets the same shape on
            ' success and on failure.
            Invia_EMail = "<INVIOEMAIL>" & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>" & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>" & "</INVIOEMAIL>"

            If cnGlob.State = ConnectionState.Open Then cnGlob.Close()
        End Try

    End Function

End Class
