' Builds an XML-style text reply for video operations chosen by op. With op "1" it lists active
' videos dated up to today, newest first. Each entry has its group label, link, email and a VISTO
' flag saying whether this customer already has an access record. With op "2" it records one
' access by the customer to one video. Both paths share cnGlob, which is opened on demand and
' closed at the end, and the class fields TuttoOK and MsgErrore, which become the closing ESITO
' and ERRMSG elements.
Imports WcfAldelix2022.modCommonFun
Imports WcfAldelix2022.modCentr
Imports WcfAldelix2022.modMagazzino
Imports WcfAldelix2022.modVERSION
Imports System.Web
Partial Public Class clsWebClass
    'Dichiarazioni di ADO per accedere alla base dati

    'Dichiarazione di variabili private della classe

    Public Function Gestione_Video(ByRef op As String, ByRef Cliente As String, ByRef ID_Video As String) As String
        Const NomeFunzione As String = "Gestione_Video"
        Dim sSQL As String
        Dim Rs1 As SqlClient.SqlDataReader

        ' ID_Sessione is a class-level field given a fresh value on each call; this Logga text is
        ' replaced before it is ever written.
        ID_Sessione = Genera_Random()
        Dim Logga As String
        Logga = " ID_Sessione=" & ID_Sessione
        Dim Adesso As Date
        Dim wDescMotivo As Object
        Dim wDataReg As Object
        Dim wVisto As Object

        ' Today has no time part, so the list takes rows with Data_Reg up to today's date, and op
        ' "2" stores dates without a time.
        Adesso = Today


        ' The root element is opened here and closed in Finally, so every reply, including failed
        ' ones and unknown op values, carries ESITO and ERRMSG.
        Gestione_Video = "<ELENCO>"
        Try
            ' An already open connection is reused as it is.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If
            ' The shared status is reset on each call; only the Catch block sets it back to 0.
            TuttoOK = 1
            MsgErrore = vbNullString
            Select Case op
                Case "1" 'ELENCO
                    sSQL = "SELECT ID, Cd_Motivo, Titolo_Video, Descrizione, VideoLink, Data_Reg, Email " & _
                    " FROM Video_WebCom " & _
                    " WHERE Attivo<>0 AND Data_Reg<=" & Data_SqlQ(Adesso) & " ORDER BY Data_Reg DESC"
                    Rs1 = GetReaderFromSQL(sSQL, Nothing, 30)
                    If Rs1.HasRows Then
                        Do While Rs1.Read()
                            Gestione_Video = Gestione_Video & "<VIDEO>"
                            wDataReg = Format(Rs1("Data_Reg"), "dd/MM/yyyy")
                            ' Cd_Motivo 0 gets the fixed label GENERICO; any other code takes its
                            ' description from Tabella_Motivi rows with Tipo 11.
                            If Rs1("Cd_Motivo") = 0 Then
                                wDescMotivo = "GENERICO"
                            Else
                                wDescMotivo = DLookUpQ("Descrizione", "Tabella_Motivi", "Tipo=11 And Cd_Motivo=" & Rs1("Cd_Motivo"))
                            End If
                            Gestione_Video = Gestione_Video & "<ID>" & BW_CStr(Rs1("ID")) & "</ID>"
                            Gestione_Video = Gestione_Video & "<GRUPPO><![CDATA[" & StringaZeroSeNullo(wDescMotivo) & "]]></GRUPPO>"
                            Gestione_Video = Gestione_Video & "<DATAREG><![CDATA[" & StringaZeroSeNullo(wDataReg) & "]]></DATAREG>"
                            Gestione_Video = Gestione_Video & "<TITOLO><![CDATA[" & StringaZeroSeNullo(Rs1("Titolo_Video")) & "]]></TITOLO>"
                            Gestione_Video = Gestione_Video & "<DESCRIZI><![CDATA[" & StringaZeroSeNullo(Rs1("Descrizione")) & "]]></DESCRIZI>"
                            Gestione_Video = Gestione_Video & "<VIDEOLINK><![CDATA[" & LinkZeroSeNullo(Rs1("VideoLink")) & "]]></VIDEOLINK>"
                            Gestione_Video = Gestione_Video & "<EMAIL><![CDATA[" & LinkZeroSeNullo(Rs1("Email")) & "]]></EMAIL>"

                            ' VISTO is 1 only when a Clienti_WebCom row with Tipologia 3 exists
                            ' for this customer and video; such rows are created by op "2".
                            If DExistsQ("*", "Clienti_WebCom", "Tipologia=3 And Codice_Cliente=" & CChrQ(Cliente) & " And Tipo_WebCom=" & Rs1("ID")) = False Then
                                wVisto = 0
                            Else
                                wVisto = 1
                            End If
                            Gestione_Video = Gestione_Video & "<VISTO>" & BW_CStr(wVisto) & "</VISTO>"

                            Gestione_Video = Gestione_Video & "</VIDEO>"

                        Loop
                    End If
                    Rs1.Close()
                Case "2" 'ACCESSO VIDEO
                    ' An empty ID_Video records nothing, yet the reply still reports ESITO 1.
                    If Not Nullo_Vuoto(ID_Video) Then
                        ' A non-numeric ID such as "abc" makes CLng throw, so the call ends in the
                        ' Catch block with ESITO 0.
                        Dim wIdVideo As Long = CLng(ID_Video)
                        sSQL = "UPDATE Video_WebCom " & _
                            " SET Click_WebCom=Click_WebCom+1 " & _
                            " WHERE ID=" & wIdVideo
                        ' The video's total counter grows on every access, whether or not this
                        ' customer was seen before.
                        RunCommandFromSQL(sSQL, Nothing, 30)
                        ' On a first access a row is inserted with Letto -1, one click and today
                        ' as both dates. Later accesses only add a click and refresh Data_Lettura.
                        If DExistsQ("*", "Clienti_WebCom", "Tipologia=3 And Codice_Cliente=" & CChrQ(Cliente) & " And Tipo_WebCom=" & wIdVideo) = False Then
                            sSQL = "INSERT INTO Clienti_WebCom (Tipologia, Tipo_WebCom, Codice_Cliente, Data_Reg, Letto, Data_Lettura, Click_WebCom, Codice_Operatore)  VALUES (3, " & wIdVideo & ", " & CChrQ(Cliente) & ", " & Data_SqlQ(Adesso) & ", -1, " & Data_SqlQ(Adesso) & ", 1, 'WEB')"
                            RunCommandFromSQL(sSQL, Nothing, 30)
                        Else
                            sSQL = "UPDATE Clienti_WebCom " & _
                                " SET Data_Lettura=" & Data_SqlQ(Adesso) & ", Click_WebCom=Click_WebCom+1 " & _
                                " WHERE Tipologia=3 AND Codice_Cliente=" & CChrQ(Cliente) & " AND Tipo_WebCom=" & wIdVideo
                            RunCommandFromSQL(sSQL, Nothing, 30)
                        End If
                    End If
            End Select

        Catch ex As Exception
            ' Errors are not rethrown; the caller sees them only as ESITO 0 plus the message.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString()
            Logga = "Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore
            WriteLog(Logga)
        Finally
            ' Any VIDEO entries appended before a failure stay in the reply ahead of these status
            ' elements.
            Gestione_Video = Gestione_Video & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            Gestione_Video = Gestione_Video & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
            Gestione_Video = Gestione_Video & "</ELENCO>"
            Rs1 = Nothing
            If cnGlob.State = ConnectionState.Open Then cnGlob.Close()
        End Try
    End Function
End Class
