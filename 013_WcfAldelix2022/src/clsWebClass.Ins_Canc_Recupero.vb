Imports System.Web.Services
Imports System.ServiceModel
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.Mail
Imports System.Xml.Serialization
Imports System.Web.Script.Serialization
Imports WcfAldelix2022.modCommonFun
Imports WcfAldelix2022.clsModelli

Partial Public Class clsWebClass

    ''' <summary>
    ''' Runs one of two operations, chosen by op: "1" records a make-up lesson for the client,
    ''' sometimes with an extra Gestione_Aggiunte row, and "2" deletes such a record. Datarif is the
    ''' lesson date checked against the subscription's validity. Data1 and Data2 become Data_Inizio
    ''' and Data_Fine of the new rows. The reply is always the RECUPERO envelope built in Finally,
    ''' whether the code finishes, stops at a validation failure or throws. Any other op value
    ''' writes nothing and returns the envelope with TuttoOK still 1.
    ''' </summary>
    Public Function Ins_Canc_Recupero(ByRef op As String, ByRef Cliente As String, ByRef Attivita As String, ByRef Datarif As String, ByRef IDOrario As String, ByRef ID_Iscrizione As String, ByRef ID_Aggiunta As String, ByRef Data1 As String, ByRef Data2 As String) As String '3.0.0.7 del 18/04/2022 (1)
        Dim NomeFunzione As String = "Ins_Canc_Recupero" '3.0.0.7 del 18/04/2022 (1)
        Dim MsgRis As Object, XMLRis As String, DT As Object, RDR As SqlDataReader, MxProg As Object, SQL As String '3.0.0.7 del 18/04/2022 (1)
        Dim ValProg As Object, IDRec As Object, Nome_Cli As Object, Txt As String
        Dim CodAcq As Object, CodGen As Object, MyStruct As Object, MM As Object, DOrario As Object
        Dim DInst As String, OraInst As String
        Dim CodI As Object, CodS As Object, CodSost As Object, DInizioA As Object, DFineA As Object
        Dim MaxR As Object, LimR As Object

        ' Txt is opened before the Try so the Finally block can always close the same envelope,
        ' even when the first database call throws.
        Txt = "<RECUPERO>" '3.0.0.7 del 18/04/2022 (1)
        Try
            ' cnGlob is a shared connection that Finally closes at the end of every call, so each
            ' call has to reopen it here before the first query.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' TuttoOK and MsgErrore are shared state, not locals, so they must be reset on every
            ' call. Each check below sets TuttoOK to 0 and MsgErrore to a message, and Finally
            ' writes both into the reply.
            TuttoOK = 1
            MsgErrore = Nothing

            ' The client's name is used only as Dati_Cliente in the Log_Operatore rows. If no row
            ' matches, Nome_Cli stays Nothing and the log is still written.
            SQL = "SELECT TOP 1 Cognome, Nome " & _
                  " FROM Anagrafica_Clienti " & _
                  " WHERE Codice_Cliente=" & CChrQ(Cliente) '3.0.0.7 del 18/04/2022 (1)
            RDR = GetReaderFromSQL(SQL)
            If RDR.HasRows Then
                Do While RDR.Read = True '3.0.0.7 del 18/04/2022 (1)
                    Nome_Cli = RDR.Item("Cognome") + " " + RDR.Item("Nome") '3.0.0.7 del 18/04/2022 (1)
                    Exit Do
                Loop
            End If
            RDR.Close()

            ' Corso_Piscina and Attivita_Generica are read from the settings table. They serve as
            ' extra Codice_Struttura values when looking up recovery limits, so a subscription row
            ' can match either of them as well as the client's own structure.
            SQL = "SELECT Corso_Piscina, Attivita_Generica " & _
                  " FROM Impostazioni_Funzionamento" '3.0.0.7 del 18/04/2022 (1)
            RDR = GetReaderFromSQL(SQL)
            If RDR.HasRows Then
                Do While RDR.Read = True '3.0.0.7 del 18/04/2022 (1)
                    CodAcq = RDR.Item("Corso_Piscina")
                    CodGen = RDR.Item("Attivita_Generica")
                    Exit Do
                Loop
            End If
            RDR.Close()

            ' MM (course description) and DOrario (start time of the timetable slot) are used only
            ' to build the MsgRis text written to Log_Operatore, in both branches.
            MM = ParamSQL(1, "SELECT Descrizione FROM Anagrafica_Corsi WHERE Codice_Corso=@p0", Attivita)
            DOrario = ParamSQL(1, "SELECT DaOre FROM Orario_Istruttori_Corsi WHERE ID=@p0", ZeroSeNullo(IDOrario))
            ' DInst and OraInst are taken once, so the Data_Acquisto of a new Gestione_Aggiunte
            ' row and the log date and time all share the same instant.
            DInst = Format(Today, "dd/MM/yyyy")
            OraInst = Format(Now, "HH:mm")
            Select Case op
                Case "1"
                    ' A positive ID_Iscrizione takes precedence, and the add-on path is tried only
                    ' when it is zero or less. CDbl on an empty or non-numeric string throws,
                    ' which ends in Catch with ESITO 0.
                    If CDbl(ID_Iscrizione) > 0 Then
                        Dim CodA As Object = Nothing
                        SQL = "SELECT TOP 1 Codice_Abbonamento, Codice_Iscrizione, Codice_Struttura, Codice_Struttura_Sost, Data_Inizio, Data_Fine, Data_Scadenza " & _
                              " FROM Iscrizioni_Strutture " & _
                              " WHERE ID=" & Num_SqlQ(ID_Iscrizione) '3.0.0.7 del 18/04/2022 (1)
                        DT = GetReaderFromSQL(SQL)
                        If DT.HasRows Then
                            Do While DT.Read = True
                                CodA = DT.Item("Codice_Abbonamento")
                                CodI = DT.Item("Codice_Iscrizione")
                                CodS = DT.Item("Codice_Struttura")
                                MyStruct = CodS
                                CodSost = DT.Item("Codice_Struttura_Sost")
                                DInizioA = DT.Item("Data_Inizio")
                                ' Data_Scadenza overrides Data_Fine as the end of validity unless
                                ' Nullo_Vuoto flags it. Otherwise the plain Data_Fine is used.
                                If Nullo_Vuoto(DT.Item("Data_Scadenza")) Then
                                    DFineA = DT.Item("Data_Fine")
                                Else
                                    DFineA = DT.Item("Data_Scadenza")
                                End If
                                Exit Do
                            Loop
                        End If
                        DT.Close()
                        If Not Nullo_Vuoto(CodA) Then
                            ' The limits come from the subscription row whose structure is the
                            ' enrolment's own, its substitute, or one of the two settings codes.
                            ' TOP 1 with no ORDER BY takes whichever matching row is returned
                            ' first.
                            SQL = "SELECT TOP 1 Max_Rec, Limite_Rec " & _
                                  " FROM Abbonamenti_Strutture " & _
                                  " WHERE Codice_Abbonamento=" & CChrQ(CodA) & _
                                  " AND (Codice_Struttura=" & CChrQ(MyStruct) & _
                                  " OR Codice_Struttura=" & CChrQ(CodAcq) & _
                                  " OR Codice_Struttura=" & CChrQ(CodGen) & _
                                  " OR Codice_Struttura=" & CChrQ(CodSost) & ")" '3.0.0.7 del 18/04/2022 (1)
                            DT = GetReaderFromSQL(SQL)
                            If DT.HasRows Then
                                Do While DT.Read = True
                                    MaxR = DT.Item("Max_Rec")
                                    LimR = DT.Item("Limite_Rec")
                                    Exit Do
                                Loop
                            End If
                            DT.Close()
                            ' Limite_Rec extends the end date by that many days. Example: end
                            ' 31/05/2022 plus 10 gives 10/06/2022, so a Datarif of 11/06/2022 is
                            ' refused while 10/06/2022 passes, because the test is strictly
                            ' greater. If no limit row was found, LimR is Nothing, CDbl gives 0
                            ' and the deadline is the end date itself.
                            If Not Nullo_Vuoto(DFineA) Then
                                DFineA = DateAdd("d", CDbl(LimR), DFineA)
                                If CDate(Datarif) > CDate(DFineA) Then
                                    TuttoOK = 0
                                    MsgErrore = "Attenzione! Il cliente selezionato ha superato la data limite dei recuperi consentiti dal suo abbonamento."
                                End If
                            End If
                        End If
                    Else
                        ' The add-on path repeats the same check. Limits come from
                        ' Anagrafica_Pacchetti for a single package, or from
                        ' Strutture_Pacchetti_Multipli, matched by structure, for a multiple
                        ' package. The single package is tested first.
                        If CDbl(ID_Aggiunta) > 0 Then
                            Dim CodP As Object = Nothing, CodPM As Object = Nothing
                            SQL = "SELECT TOP 1 Codice_Pacchetto, Codice_PacchettoM, Codice_Struttura, Codice_Struttura_Sost, Data_Inizio, Data_Fine, Data_Scadenza " & _
                                  " FROM Gestione_Aggiunte " & _
                                  " WHERE ID=" & Num_SqlQ(ID_Aggiunta) '3.0.0.7 del 18/04/2022 (1)
                            DT = GetReaderFromSQL(SQL)
                            If DT.HasRows Then
                                Do While DT.Read = True
                                    CodP = DT.Item("Codice_Pacchetto")
                                    CodPM = DT.Item("Codice_PacchettoM")
                                    CodS = DT.Item("Codice_Struttura")
                                    MyStruct = CodS
                                    CodSost = DT.Item("Codice_Struttura_Sost")
                                    DInizioA = DT.Item("Data_Inizio")
                                    If Nullo_Vuoto(DT.Item("Data_Scadenza")) Then
                                        DFineA = DT.Item("Data_Fine")
                                    Else
                                        DFineA = DT.Item("Data_Scadenza")
                                    End If
                                    Exit Do
                                Loop
                            End If
                            DT.Close()
                            If Not Nullo_Vuoto(CodP) Then
                                SQL = "SELECT TOP 1 Max_Rec, Limite_Rec " & _
                                      " FROM Anagrafica_Pacchetti " & _
                                      " WHERE Codice_Pacchetto=" & CChrQ(CodP) '3.0.0.7 del 18/04/2022 (1)
                                DT = GetReaderFromSQL(SQL)
                                If DT.HasRows Then
                                    Do While DT.Read = True
                                        MaxR = DT.Item("Max_Rec")
                                        LimR = DT.Item("Limite_Rec")
                                        Exit Do
                                    Loop
                                End If
                                DT.Close()
                            ElseIf Not Nullo_Vuoto(CodPM) Then
                                SQL = "SELECT TOP 1 Max_Rec, Limite_Rec " & _
                                      " FROM Strutture_Pacchetti_Multipli " & _
                                      " WHERE Codice_PacchettoM=" & CChrQ(CodPM) & _
                                      " AND (Codice_Struttura=" & CChrQ(MyStruct) & _
                                      " OR Codice_Struttura=" & CChrQ(CodAcq) & _
                                      " OR Codice_Struttura=" & CChrQ(CodGen) & _
                                      " OR Codice_Struttura=" & CChrQ(CodSost) & ")" '3.0.0.7 del 18/04/2022 (1)
                                DT = GetReaderFromSQL(SQL)
                                If DT.HasRows Then
                                    Do While DT.Read = True
                                        MaxR = DT.Item("Max_Rec")
                                        LimR = DT.Item("Limite_Rec")
                                        Exit Do
                                    Loop
                                End If
                                DT.Close()
                            End If
                            If Not Nullo_Vuoto(DFineA) Then
                                DFineA = DateAdd("d", CDbl(LimR), DFineA)
                                If CDate(Datarif) > CDate(DFineA) Then
                                    TuttoOK = 0
                                    MsgErrore = "Attenzione! Il cliente selezionato ha raggiunto il limite dei recuperi consentiti dal suo pacchetto integrativo."
                                End If
                            End If
                        End If
                    End If
                    ' Jumping to OPERAZIONEFALLITA skips every insert below, and Finally still
                    ' returns ESITO and the message set above.
                    If TuttoOK = 0 Then
                        GoTo OPERAZIONEFALLITA
                    End If

                    ' DFineA here already includes the Limite_Rec extension. When the enrolled
                    ' structure is the requested activity and that date is empty or not before
                    ' Datarif, no add-on row is needed: IDRec is 0 and only the recovery row is
                    ' inserted. Otherwise a Tipologia 2 add-on covering Data1 to Data2 is created
                    ' first.
                    If CodS = Attivita Then
                        If Nullo_Vuoto(DFineA) Or DFineA >= Datarif Then
                            IDRec = 0
                            GoTo SkipRecupero
                        Else
                            ' The new Prog_Riga is the DMaxQ result for this client plus 1, or 1
                            ' when Nullo_Vuoto flags the result. Example: a result of 4 gives 5.
                            ValProg = DMaxQ("Prog_Riga", "Gestione_Aggiunte", "Codice_Cliente=" & CChrQ(Cliente)) '3.0.0.7 del 18/04/2022 (1)
                            If Not Nullo_Vuoto(ValProg) Then
                                MxProg = ValProg + 1
                            Else
                                MxProg = 1
                            End If
                            SQL = "INSERT INTO Gestione_Aggiunte (Codice_Cliente,Tipologia,Codice_Struttura,Data_Inizio,Data_Fine,Data_Fine_Orig,Pagato,Data_Acquisto,Prog_Riga,Codice_Operatore,Fatto,Costo_Aggiunta,Web_Pren) " & _
                                  " VALUES (" & CChrQ(Cliente) & ",2," & CChrQ(Attivita) & "," & Data_SqlQ(Data1) & "," & Data_SqlQ(Data2) & "," & Data_SqlQ(Data2) & ",-1," & Data_SqlQ(DInst) & "," & Num_SqlQ(MxProg) & ",'WEB',1,0,1)" '3.0.0.7 del 18/04/2022 (1)
                            RunCommandFromSQL(SQL)
                            ' The ID read back here is stored as ID_Aggiunta2 in the recovery row,
                            ' which is how op "2" later finds this add-on row and deletes it.
                            IDRec = DMaxQ("ID", "Gestione_Aggiunte", "Codice_Cliente=" & CChrQ(Cliente)) '3.0.0.7 del 18/04/2022 (1)
                        End If
                    Else
                        ' When the enrolled structure differs from the requested activity, an
                        ' add-on row is always created, whatever the end date.
                        ValProg = DMaxQ("Prog_Riga", "Gestione_Aggiunte", "Codice_Cliente=" & CChrQ(Cliente)) '3.0.0.7 del 18/04/2022 (1)
                        If Not Nullo_Vuoto(ValProg) Then
                            MxProg = ValProg + 1
                        Else
                            MxProg = 1
                        End If
                        SQL = "INSERT INTO Gestione_Aggiunte (Codice_Cliente,Tipologia,Codice_Struttura,Data_Inizio,Data_Fine,Data_Fine_Orig,Pagato,Data_Acquisto,Prog_Riga,Codice_Operatore,Fatto,Costo_Aggiunta,Web_Pren) " & _
                              " VALUES (" & CChrQ(Cliente) & ",2," & CChrQ(Attivita) & "," & Data_SqlQ(Data1) & "," & Data_SqlQ(Data2) & "," & Data_SqlQ(Data2) & ",-1," & Data_SqlQ(DInst) & "," & Num_SqlQ(MxProg) & ",'WEB',1,0,1)" '3.0.0.7 del 18/04/2022 (1)
                        RunCommandFromSQL(SQL)
                        IDRec = DMaxQ("ID", "Gestione_Aggiunte", "Codice_Cliente=" & CChrQ(Cliente)) '3.0.0.7 del 18/04/2022 (1)
                    End If
' Both paths continue here with IDRec set either to 0 or to the ID of the new add-on row.
SkipRecupero:
                    ' CodI is assigned only on the enrolment path, so after the add-on path it is
                    ' still Nothing when passed to CChrQ.
                    SQL = "INSERT INTO Clienti_Recuperi_Corsi (Codice_Corso, ID_Corso, Codice_Cliente, Data_Inizio, Data_Fine, Codice_Iscrizione, ID_Iscrizione, ID_Aggiunta, ID_Aggiunta2) " & _
                          " VALUES (" & CChrQ(Attivita) & "," & Num_SqlQ(IDOrario) & "," & CChrQ(Cliente) & "," & Data_SqlQ(Data1) & "," & Data_SqlQ(Data2) & "," & CChrQ(CodI) & "," & Num_SqlQ(ID_Iscrizione) & "," & Num_SqlQ(ID_Aggiunta) & "," & Num_SqlQ(IDRec) & ")" '3.0.0.7 del 18/04/2022 (1)
                    RunCommandFromSQL(SQL)
                    MsgRis = "Recupero su " & MM & " del " & Format(CDate(Datarif), "dd/MM/yyyy") & " alle " & Format(CDate(DOrario), "HH:mm") '3.0.0.7 del 18/04/2022 (1)
                    ' Operation code 56 marks an inserted make-up lesson in the operator log, and
                    ' 57 below marks a deleted one.
                    SQL = "INSERT INTO Log_Operatore (Codice_Operatore, Dati_Operatore, Codice_Cliente, Dati_Cliente, Op, Descrizi, Data_Log, Ora_Log) " & _
                          " VALUES ('WEB', 'SERVER WEB', " & CChrQ(Cliente) & ", " & CChrQ(Nome_Cli) & ", 56, " & CChrQ(MsgRis) & ", " & Data_SqlQ(DInst) & ", " & Ora_SqlQ(OraInst) & ")" '3.0.0.7 del 18/04/2022 (1)
                    RunCommandFromSQL(SQL)
                Case "2"
                    ' Deletion covers every recovery row for this client, course and timetable
                    ' slot whose date range contains Datarif. The enrolment and add-on filters are
                    ' appended only when those IDs are given.
                    SQL = "DELETE FROM Clienti_Recuperi_Corsi " & _
                          " WHERE Codice_Cliente=" & CChrQ(Cliente) & _
                          " AND Codice_Corso=" & CChrQ(Attivita) & _
                          " AND ID_Corso=" & Val(IDOrario) & _
                          " AND Data_Inizio<=" & Data_SqlQ(Datarif) & _
                          " AND Data_Fine>=" & Data_SqlQ(Datarif) '3.0.0.7 del 18/04/2022 (1)
                    If Not Nullo_Vuoto(ID_Iscrizione) Then SQL = SQL & " AND ID_Iscrizione=" & Val(ID_Iscrizione) '3.0.0.7 del 18/04/2022 (1)
                    If Not Nullo_Vuoto(ID_Aggiunta) Then SQL = SQL & " AND ID_Aggiunta=" & Val(ID_Aggiunta) '3.0.0.7 del 18/04/2022 (1)
                    ' ID_Aggiunta2 is read with the same filters before the DELETE runs, because
                    ' it cannot be read once the row is gone. All six values are always passed,
                    ' but @p4 and @p5 appear in the query text only when their IDs are present.
                    IDRec = ZeroSeNullo(ParamSQL(1, "SELECT ID_Aggiunta2 FROM Clienti_Recuperi_Corsi WHERE Codice_Cliente=@p0 AND Codice_Corso=@p1 AND ID_Corso=@p2" &
                                                 " AND Data_Inizio<=@p3 AND Data_Fine>=@p3" & IIf(Nullo_Vuoto(ID_Iscrizione), "", " AND ID_Iscrizione=@p4") & IIf(Nullo_Vuoto(ID_Aggiunta), "", " AND ID_Aggiunta=@p5"),
                                                 Cliente, Attivita, Val(IDOrario), CDate(Datarif).Date, Val(ID_Iscrizione), Val(ID_Aggiunta)))
                    RunCommandFromSQL(SQL)
                    MsgRis = "Recupero su " & MM & " del " & Format(CDate(Datarif), "dd/MM/yyyy") & " alle " & Format(CDate(DOrario), "HH:mm") '3.0.0.7 del 18/04/2022 (1)
                    SQL = "INSERT INTO Log_Operatore (Codice_Operatore, Dati_Operatore, Codice_Cliente, Dati_Cliente, Op, Descrizi, Data_Log, Ora_Log) " & _
                          " VALUES ('WEB', 'SERVER WEB', " & CChrQ(Cliente) & ", " & CChrQ(Nome_Cli) & ", 57, " & CChrQ(MsgRis) & ", " & Data_SqlQ(DInst) & ", " & Ora_SqlQ(OraInst) & ")" '3.0.0.7 del 18/04/2022 (1)
                    RunCommandFromSQL(SQL)
                    ' Only an add-on row linked through ID_Aggiunta2 is removed. When the lookup
                    ' returned 0, no Gestione_Aggiunte row is touched.
                    If IDRec > 0 Then
                        SQL = "DELETE FROM Gestione_Aggiunte " & _
                              " WHERE ID=" & Num_SqlQ(IDRec) '3.0.0.7 del 18/04/2022 (1)
                        RunCommandFromSQL(SQL)
                    End If
                Case Else
            End Select

' A validation failure lands on this label at the end of the Try, so control falls straight into
' Finally without running Catch.
OPERAZIONEFALLITA:
        Catch ex As Exception
            ' Any exception marks the call as failed and puts the exception text into ERRMSG.
            ' Statements already run before the exception are not rolled back here.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore) '3.0.0.7 del 18/04/2022 (1)
        Finally

RITQUERY:
            ' ESITO carries TuttoOK through BW_CStr. ERRMSG wraps MsgErrore in CDATA, so a message
            ' with quotes or angle brackets does not break the envelope.
            Txt = Txt & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            Txt = Txt & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
            Txt = Txt & "</RECUPERO>" '3.0.0.7 del 18/04/2022 (1)

            Ins_Canc_Recupero = Txt
            RDR = Nothing
            ' Closing here pairs with the open at the start, so the next call always finds the
            ' shared connection closed.
            If cnGlob.State = ConnectionState.Open Then cnGlob.Close()
        End Try
    End Function

End Class
