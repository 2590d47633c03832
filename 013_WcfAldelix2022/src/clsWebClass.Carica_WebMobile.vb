Imports System.ServiceModel.Activation
Imports System.Web.Script.Serialization
Imports System.Security.Cryptography
Imports MailKit
Imports MimeKit

Partial Public Class clsWebClass

#Region "WebApp2"

#Region "Comunicazioni"

    ''' <summary>
    ''' Returns the communications (op "1") or notices (op "2") for Cliente as XML, newest first.
    ''' Only rows whose Data_Inizio to Data_Fine window contains today are included. Both item kinds
    ''' carry the same child tags, with notices given a fixed "AVVISO" type and empty link tags, so
    ''' one reader can handle both lists.
    ''' </summary>
    Function Carica_WebMobile(ByRef op As String, ByRef Cliente As String) As String
        Dim nomefunzione As String = "Carica_WebMobile"
        Dim Risposta As String
        Dim strSQL As String
        Dim myricerca As SqlClient.SqlDataReader

        Dim RsData_Reg As Object
        Dim codice As Object
        Dim DataElab As Date
        Dim Letto As String



        ' The root element is chosen from op before the Try. For any other op value no root is
        ' opened here, Finally appends nothing either, and the result stays Nothing.
        Select Case op
            Case "1"
                Risposta = "<COMUNICAZIONI>"
            Case "2"
                Risposta = "<AVVISI>"
        End Select
        Try
            ' The connection follows the same pattern as Carica_Nominativo: opened on demand and
            ' closed in Finally.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If
            ' DataElab is today's date and serves as both bounds of the validity window.
            DataElab = CStr(Format(DateAndTime.Today, "dd/MM/yyyy"))

            MsgErrore = Nothing
            TuttoOK = 1

            Select Case op
                Case "1"


                    ' Single quotes in Cliente are doubled so the code stays inside the quoted
                    ' literal; for example, AB'1 becomes 'AB''1'. The INNER JOIN with
                    ' Tabella_Motivi drops messages whose Tipo_WebCom has no matching Cd_Motivo.
                    strSQL = "SELECT Clienti_WebCom.ID, Tabella_Motivi.Descrizione, Clienti_WebCom.Testo_WebCom, Clienti_WebCom.Data_Reg, Clienti_WebCom.Letto, Clienti_WebCom.SitoWeb, Clienti_WebCom.VideoLink " &
                    " FROM Clienti_WebCom INNER JOIN Tabella_Motivi ON Clienti_WebCom.Tipo_WebCom=Tabella_Motivi.Cd_Motivo " &
                    " WHERE Clienti_WebCom.Tipologia=1 AND Clienti_WebCom.Codice_Cliente='" & Replace(Cliente, "'", "''") & "' " &
                    " AND Clienti_WebCom.Data_Inizio<=" & Data_SqlQ(DataElab) & " AND Clienti_WebCom.Data_Fine>=" & Data_SqlQ(DataElab) &
                    " ORDER BY Clienti_WebCom.Data_Reg DESC"
                    myricerca = GetReaderFromSQL(strSQL, Nothing, 30)
                    If myricerca.HasRows Then
                        Do While myricerca.Read()
                            Risposta = Risposta & "<COMUNICAZIONE>"

                            codice = BW_CStr(myricerca("ID"))
                            RsData_Reg = Format(myricerca("Data_Reg"), "dd/MM/yyyy")
                            ' Any non-zero Letto, such as -1 or 1, is written as "1" and zero as
                            ' "0", so the client always gets a 0/1 flag.
                            If myricerca("Letto") <> 0 Then
                                Letto = "1"
                            Else
                                Letto = "0"
                            End If

                            Risposta = Risposta & ("<IDCOM>" + codice + "</IDCOM>")
                            Risposta = Risposta & ("<DATA>" + RsData_Reg + "</DATA>")
                            Risposta = Risposta & "<TIPOCOM><![CDATA[" & StringaZeroSeNullo(myricerca("Descrizione")) & "]]></TIPOCOM>"
                            Risposta = Risposta & "<TESTOCOM><![CDATA[" & StringaZeroSeNullo(myricerca("Testo_WebCom")) & "]]></TESTOCOM>"
                            Risposta = Risposta & "<SITOWEB><![CDATA[" & LinkZeroSeNullo(myricerca("SitoWeb")) & "]]></SITOWEB>"
                            Risposta = Risposta & "<VIDEOLINK><![CDATA[" & LinkZeroSeNullo(myricerca("VideoLink")) & "]]></VIDEOLINK>"
                            Risposta = Risposta & "<LETTO>" + Letto & "</LETTO>"

                            Risposta = Risposta & "</COMUNICAZIONE>"
                        Loop
                    End If
                    myricerca.Close()

                Case "2"
                    ' Notices have no motivo join: the description is the constant 'AVVISO', and
                    ' SitoWeb and VideoLink are not selected. The loop therefore writes empty
                    ' SITOWEB and VIDEOLINK tags to keep the item shape.
                    strSQL = "SELECT Clienti_WebCom.ID, 'AVVISO' AS Descrizione, Clienti_WebCom.Testo_WebCom, Clienti_WebCom.Data_Reg, Clienti_WebCom.Letto " &
                    " FROM Clienti_WebCom " &
                    " WHERE Clienti_WebCom.Tipologia=2 AND Clienti_WebCom.Codice_Cliente='" & Replace(Cliente, "'", "''") & "' " &
                    " AND Clienti_WebCom.Data_Inizio<=" & Data_SqlQ(DataElab) & " AND Clienti_WebCom.Data_Fine>=" & Data_SqlQ(DataElab) &
                    " ORDER BY Clienti_WebCom.Data_Reg DESC"
                    myricerca = GetReaderFromSQL(strSQL, Nothing, 30)
                    If myricerca.HasRows Then
                        Do While myricerca.Read()
                            Risposta = Risposta & "<AVVISO>"

                            codice = BW_CStr(myricerca("ID"))
                            RsData_Reg = Format(myricerca("Data_Reg"), "dd/MM/yyyy")
                            If myricerca("Letto") <> 0 Then
                                Letto = "1"
                            Else
                                Letto = "0"
                            End If

                            Risposta = Risposta & ("<IDAVV>" + codice + "</IDAVV>")
                            Risposta = Risposta & ("<DATA>" + RsData_Reg + "</DATA>")
                            Risposta = Risposta & "<TIPOAVV><![CDATA[" & StringaZeroSeNullo(myricerca("Descrizione")) & "]]></TIPOAVV>"
                            Risposta = Risposta & "<TESTOAVV><![CDATA[" & StringaZeroSeNullo(myricerca("Testo_WebCom")) & "]]></TESTOAVV>"
                            Risposta = Risposta & "<LETTO>" + Letto & "</LETTO>"
                            Risposta = Risposta & "<SITOWEB></SITOWEB>"
                            Risposta = Risposta & "<VIDEOLINK></VIDEOLINK>"
                            Risposta = Risposta & "</AVVISO>"
                        Loop
                    End If
                    myricerca.Close()

            End Select

            ' Exit Function still runs the Finally block, which appends ESITO, ERRMSG and the
            ' closing tag and assigns the return value.
            Exit Function


        Catch ex As Exception
            ' On failure, the items already appended are kept, TuttoOK becomes 0 and the error is
            ' logged before Finally closes the list.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & nomefunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
        Finally
            ' The closing tag repeats the op choice so it matches the root opened before the Try.
            Select Case op
                Case "1"
                    Risposta = Risposta & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
                    Risposta = Risposta & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
                    Risposta = Risposta & "</COMUNICAZIONI>"

                Case "2"
                    Risposta = Risposta & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
                    Risposta = Risposta & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
                    Risposta = Risposta & "</AVVISI>"
            End Select
            Carica_WebMobile = Risposta

            myricerca = Nothing
            If cnGlob.State = ConnectionState.Open Then cnGlob.Close()
        End Try

    End Function

#End Region

#Region "Questionari"

    ''' <summary>
    ''' Drives a questionnaire for Cliente one question at a time. Op "0" lists the questionnaires
    ''' still to do, op "1" creates the client's copy on first use and returns the first unanswered
    ''' question with its answer choices, and op "2" stores one answer. A client moves forward by
    ''' alternating op "2" and op "1" until op "1" returns an empty DOMANDA. Every op returns
    ''' QUESTIONARI with ESITO and ERRMSG.
    ''' </summary>
    Function Gestione_Questionari(ByRef op As String, ByRef Cliente As String, ByRef Cd_Q As String, ByRef ID_Domanda As String, ByRef Val_Risposta As String, ByRef Notes As String) As String
        Dim nomefunzione As String = "Gestione_Questionari"
        Dim Risposta As String
        Dim strSQL As String
        Dim myricerca As SqlClient.SqlDataReader
        Dim MyRd As SqlClient.SqlDataReader
        Dim DataElab As Date

        'variabili x richieste
        Dim Mdescrizio As Object
        Dim Adescrizio As Object
        Dim MCd_Risposta As Object
        Dim MID_Domanda As Object
        Dim Val_Der As Object
        Dim ID_Questionario As Object

        Risposta = "<QUESTIONARI>"
        Try
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If
            DataElab = CStr(Format(DateAndTime.Today, "dd/MM/yyyy"))

            MsgErrore = Nothing
            TuttoOK = 1

            Select Case op
                Case "0" 'Lista

                    'INTANTO CONTROLLO SE CE NE SONO DI NUOVI
                    strSQL = "SELECT 1 AS Tipo, Anagrafica_Questionari_Q.Cd_Q, Anagrafica_Questionari_Q.Descrizi " &
                        " FROM Anagrafica_Questionari_Q " &
                        " WHERE Anagrafica_Questionari_Q.Attivo<>0 AND Anagrafica_Questionari_Q.Cd_Q Not In " &
                        " (SELECT Cd_Q FROM Gestione_Questionari_Q WHERE Codice_Cliente=" & CChrQ(Cliente) & ") " &
                        " UNION SELECT 2 AS Tipo, Anagrafica_Questionari_Q.Cd_Q, Anagrafica_Questionari_Q.Descrizi " &
                        " FROM Anagrafica_Questionari_Q " &
                        " WHERE Anagrafica_Questionari_Q.Attivo<>0 AND Anagrafica_Questionari_Q.Cd_Q In " &
                        " (SELECT Gestione_Questionari_Q.Cd_Q " &
                        " FROM Gestione_Questionari_Q INNER JOIN Gestione_Questionari_Righe_Q ON Gestione_Questionari_Q.ID_Questionario=Gestione_Questionari_Righe_Q.ID_Questionario " &
                        " WHERE Gestione_Questionari_Q.Codice_Cliente=" & CChrQ(Cliente) & " AND Gestione_Questionari_Righe_Q.Risposta=0)"
                    ' Tipo 1 rows are active questionnaires this client has never started. Tipo 2
                    ' rows are active ones already started that still have at least one row at
                    ' Risposta=0. A questionnaire with every row answered appears in neither part,
                    ' and UNION removes duplicate rows.
                    myricerca = GetReaderFromSQL(strSQL, Nothing, 30)
                    If myricerca.HasRows Then
                        Do While myricerca.Read()

                            ' Val_Der, MCd_Risposta and Adescrizio are reused here for Tipo, Cd_Q
                            ' and the description; in op "1" they hold other values.
                            Val_Der = myricerca("Tipo")
                            MCd_Risposta = myricerca("Cd_Q")
                            Adescrizio = myricerca("Descrizi")

                            Risposta = Risposta & "<QUESTIONARIO>"
                            Risposta = Risposta & ("<TIPOQ>" & Val_Der & "</TIPOQ>")
                            Risposta = Risposta & ("<IDQ>" & MCd_Risposta & "</IDQ>")
                            Risposta = Risposta & "<DESQ><![CDATA[" & StringaZeroSeNullo(Adescrizio) & "]]></DESQ>"
                            Risposta = Risposta & "</QUESTIONARIO>"

                        Loop
                    End If
                    myricerca.Close()

                Case "1" 'avvio caricamento

                    Risposta = Risposta & "<QUESTIONARIO>"
                    ' The header is looked up by client and Cd_Q, and a new one is created only
                    ' when Nullo_Vuoto reports it missing. Repeated op "1" calls therefore reuse
                    ' the same copy.
                    ID_Questionario = DLookUpQ("ID_Questionario", "Gestione_Questionari_Q", "Codice_Cliente=" & CChrQ(Cliente) & " And Cd_Q=" & Num_SqlQ(Cd_Q))
                    If Nullo_Vuoto(ID_Questionario) Then
                        'devo creare la testata del questionario
                        strSQL = "INSERT INTO Gestione_Questionari_Q (Cd_Q, Data_Reg, Codice_Operatore, Codice_Cliente) " &
                                " SELECT Cd_Q, " & Data_SqlQ((Today)) & ", 'WEB', " & CChrQ(Cliente) &
                                " FROM Anagrafica_Questionari_Q " &
                                " WHERE Cd_Q=" & Num_SqlQ(Cd_Q)
                        ' INSERT ... SELECT copies from Anagrafica_Questionari_Q, so an unknown
                        ' Cd_Q inserts no header.
                        RunCommandFromSQL(strSQL, Nothing, 30)

                        ' The new ID is taken as the highest ID_Questionario for this client and
                        ' Cd_Q. The template rows are copied only when that ID is non-zero, and
                        ' each starts at Risposta=0 (unanswered).
                        ID_Questionario = DMaxQ("ID_Questionario", "Gestione_Questionari_Q", "Codice_Cliente=" & CChrQ(Cliente) & " And Cd_Q=" & Num_SqlQ(Cd_Q))
                        If ID_Questionario <> 0 Then
                            strSQL = "INSERT INTO Gestione_Questionari_Righe_Q (ID_Questionario, Cd_Domanda, Cd_Risposta, Risposta) " &
                                    " SELECT " & Num_SqlQ(ID_Questionario) & ", Cd_Domanda, Cd_Risposta, 0 " &
                                    " FROM Anagrafica_Questionari_Righe_Q " &
                                    " WHERE Cd_Q=" & Num_SqlQ(Cd_Q) & " ORDER BY Ord"
                            RunCommandFromSQL(strSQL, Nothing, 30)
                        End If
                    End If

                    'adesso cerco la prima domanda senza risposta (Risposta = 0)
                    Risposta = Risposta & "<DOMANDA>"
                    ' The current question is the first unanswered row by ID_Domanda. When every
                    ' row is answered, no row comes back and DOMANDA is sent empty.
                    strSQL = "SELECT TOP 1 Gestione_Questionari_Righe_Q.ID_Domanda, Gestione_Questionari_Righe_Q.Cd_Risposta," &
                        " Anagrafica_Domande_Q.Descrizi " &
                        " FROM Gestione_Questionari_Righe_Q INNER JOIN Anagrafica_Domande_Q ON Gestione_Questionari_Righe_Q.Cd_Domanda=Anagrafica_Domande_Q.Cd_Domanda " &
                        " WHERE Gestione_Questionari_Righe_Q.ID_Questionario=" & Num_SqlQ(ID_Questionario) & " AND Gestione_Questionari_Righe_Q.Risposta=0 " &
                        " ORDER BY Gestione_Questionari_Righe_Q.ID_Domanda"
                    myricerca = GetReaderFromSQL(strSQL, Nothing, 30)
                    If myricerca.HasRows Then
                        Do While myricerca.Read()

                            Mdescrizio = myricerca("Descrizi")
                            MID_Domanda = myricerca("ID_Domanda")
                            MCd_Risposta = myricerca("Cd_Risposta")

                            Risposta = Risposta & ("<IDDOM>" & MID_Domanda & "</IDDOM>")
                            Risposta = Risposta & "<DESDOM><![CDATA[" & StringaZeroSeNullo(Mdescrizio) & "]]></DESDOM>"
                            Risposta = Risposta & "<RISPOSTE>"
                            ' The answer choices are the Anagrafica_Risposte_Righe_Q rows sharing
                            ' the question's Cd_Risposta, sorted by value. They are read through a
                            ' second reader, MyRd, while myricerca is still open.
                            strSQL = "SELECT Anagrafica_Risposte_Righe_Q.Des_Risposta, Anagrafica_Risposte_Righe_Q.Val_Risposta " &
                                    " FROM Anagrafica_Risposte_Righe_Q " &
                                    " WHERE Anagrafica_Risposte_Righe_Q.Cd_Risposta=" & MCd_Risposta &
                                    " ORDER BY Anagrafica_Risposte_Righe_Q.Val_Risposta"
                            MyRd = GetReaderFromSQL(strSQL, Nothing, 30)
                            If MyRd.HasRows Then
                                Do While MyRd.Read()

                                    Adescrizio = MyRd("Des_Risposta")
                                    Val_Der = MyRd("Val_Risposta")

                                    Risposta = Risposta & "<RISPOSTA>"
                                    Risposta = Risposta & "<DESRISP><![CDATA[" & StringaZeroSeNullo(Adescrizio) & "]]></DESRISP>"
                                    Risposta = Risposta & ("<VALRISP>" & Val_Der & "</VALRISP>")
                                    Risposta = Risposta & "</RISPOSTA>"

                                Loop
                            End If
                            MyRd.Close()
                            Risposta = Risposta & "</RISPOSTE>"

                            ' Only one question is returned per call: Exit Do leaves after the
                            ' first row.
                            Exit Do
                        Loop
                    End If
                    myricerca.Close()
                    Risposta = Risposta & "</DOMANDA>"
                    Risposta = Risposta & "</QUESTIONARIO>"

                Case "2" 'memoriz risp
                    ' An answer is stored only when Val_Risposta is above zero: the row is flagged
                    ' as answered, and the value with Notes is inserted into
                    ' Gestione_Questionari_Risposte_Q. With 0 or an empty value nothing changes,
                    ' so the next op "1" returns the same question.
                    If ZeroSeNullo(Val_Risposta) > 0 Then
                        strSQL = "UPDATE Gestione_Questionari_Righe_Q " &
                                " SET Risposta=1 " &
                                " WHERE ID_Domanda=" & Num_SqlQ(ID_Domanda)
                        RunCommandFromSQL(strSQL, Nothing, 30)

                        strSQL = "INSERT INTO Gestione_Questionari_Risposte_Q (ID_Domanda, Val_Risposta, Notes) " &
                                " VALUES (" & Num_SqlQ(ID_Domanda) & ", " & Num_SqlQ(Val_Risposta) & ", " & CChrQ(Notes) & ")"
                        RunCommandFromSQL(strSQL, Nothing, 30)

                    End If
            End Select

            ' Exit Function still passes through Finally, which closes QUESTIONARI and sets the
            ' return value.
            Exit Function

        Catch ex As Exception
            ' Whatever XML was built before the error is kept, and TuttoOK 0 and the message go
            ' into ESITO and ERRMSG.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & nomefunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
        Finally
            Risposta = Risposta & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            Risposta = Risposta & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
            Risposta = Risposta & "</QUESTIONARI>"
            Gestione_Questionari = Risposta
            myricerca = Nothing
            MyRd = Nothing
            If cnGlob.State = ConnectionState.Open Then cnGlob.Close()
        End Try
    End Function

#End Region


#End Region


End Class
