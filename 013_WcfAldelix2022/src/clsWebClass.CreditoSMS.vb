' Queries an SMS gateway for the remaining credit of an account and parses the gateway's delimited
' text replies. VerificaCreditoSMS sends an HTTP GET to the CREDITS path under the smsGatewayUrl
' app setting and passes the reply text to ElaboraRispostaSMS with op set to 1. ElaboraRispostaSMS
' splits the reply into records and fields, then extracts either a credit value (op 1) or an order
' ID (op 2). On a KO reply it returns -1 and passes the error code and description back through
' ByRef arguments. Both methods handle exceptions by clearing the shared TuttoOK flag, storing the
' message in MsgErrore and writing a line through WriteLog.
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.Web.Script.Serialization
Imports System.Security.Cryptography
Imports System.Web
Imports MimeKit
Imports MailKit.Security
Imports MailKit.Net.Smtp
Imports MailKit
Imports System.Net.Mail
Imports System.Runtime.Serialization.Formatters.Binary


Partial Public Class clsWebClass

    ''' <summary>
    ''' Returns the parsed credit, -1 on a KO reply, or 0 when the reply text is empty or an
    ''' exception occurs before parsing.
    ''' </summary>
    Private Function VerificaCreditoSMS(ByRef IDCliente, ByRef Pwd)
        Try

            ' Preset so that an empty reply, or an exception before a result is assigned, yields
            ' 0.
            VerificaCreditoSMS = 0
            Dim xmlHttp

            xmlHttp = CreateObject("MSXML2.ServerXMLHTTP")

            Dim sRequest As String
            Dim sResponse As String
            sRequest = System.Configuration.ConfigurationManager.AppSettings("smsGatewayUrl") & "/CREDITS?login=" & IDCliente & "&password=" & Pwd
            'Apre la pagina http
            xmlHttp.Open("GET", sRequest)

            xmlHttp.setRequestHeader("Content-Type", "application/x-www-form-urlencoded")
            xmlHttp.Send("")

            Dim CodErrore, DesErrore As String
            Dim op As Int16

            ' The Boolean from Nullo_Vuoto is stored in an Int16 (True becomes -1, False becomes
            ' 0), so Not op still works as a Boolean test; op is then reused as the parse mode.
            op = Nullo_Vuoto(xmlHttp.ResponseText)
            If Not op Then
                sResponse = xmlHttp.ResponseText
                ' Mode 1 tells ElaboraRispostaSMS to look for the credit record.
                op = 1
                VerificaCreditoSMS = ElaboraRispostaSMS(op, sResponse, CodErrore, DesErrore)
                ' CodErrore and DesErrore stay empty unless the gateway sent KO fields.
                If VerificaCreditoSMS <= 0 Then
                    Dim MsgErr As String
                    MsgErr = "Funzione: " & "VerificaCreditoSMS" & " Numero errore: " & CodErrore & " Messaggio errore: " & DesErrore
                    WriteLog(MsgErr)
                End If
            End If
            xmlHttp = Nothing

        Catch ex As Exception
            ' The return value keeps whatever was assigned before the exception, normally the
            ' preset 0.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            Dim MsgErr As String
            MsgErr = "Funzione: " & "VerificaCreditoSMS" & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore
            WriteLog(MsgErr)
        End Try

    End Function

    ''' <summary>
    ''' Parses a gateway reply and returns a value according to op: the credit for 1, or 1 plus
    ''' Order_ID for 2. It returns -1 with CodErrore/DesErrore filled on a KO status.
    ''' </summary>
    Private Function ElaboraRispostaSMS(ByRef op As Int16, ByRef Risposta As String, Optional ByRef CodErrore As String = Nothing, Optional ByRef DesErrore As String = Nothing, Optional ByRef Order_ID As String = Nothing)
        Try

            'qui è string in base al gestore
            Dim Azienda = "GP"
            Dim cod, strTemp As String
            Dim kk As Int16
            Dim Campo As Int16
            Dim i As Int16
            Dim e As String
            Dim TipoArrayRisposta() As TipoArrayRisposta

            'Reply message format status{OK|KO}|answer_id|code_of error|description
            Campo = 1
            i = 0
            ' Creates record 0, so index 0 exists even when the reply is empty.
            ReDim Preserve TipoArrayRisposta(i)
            ' Walks the reply one character at a time. A '|' closes a field, a ';' closes a record
            ' and opens a new one, and the final character closes whatever field is open. Only the
            ' first three fields of a record are kept. For example, "OK;GP|x|250" gives the
            ' records (OK) and (GP, x, 250).
            For kk = 1 To Len(Risposta)
                cod = Mid$(Risposta, kk, 1)
                If cod = "|" Then
                    Select Case Campo
                        Case 1
                            TipoArrayRisposta(i).Campo1 = strTemp
                        Case 2
                            TipoArrayRisposta(i).Campo2 = strTemp
                        Case 3
                            TipoArrayRisposta(i).Campo3 = strTemp
                    End Select
                    strTemp = Nothing
                    Campo = Campo + 1
                ElseIf cod = ";" Then
                    Select Case Campo
                        Case 1
                            TipoArrayRisposta(i).Campo1 = strTemp
                        Case 2
                            TipoArrayRisposta(i).Campo2 = strTemp
                        Case 3
                            TipoArrayRisposta(i).Campo3 = strTemp
                    End Select
                    ' A trailing ';' leaves an empty last record.
                    i = i + 1
                    strTemp = Nothing
                    ReDim Preserve TipoArrayRisposta(i)
                    Campo = 1
                Else
                    ' The last character has no delimiter after it, so the pending field is stored
                    ' here.
                    If kk = Len(Risposta) Then
                        strTemp = strTemp & cod
                        Select Case Campo
                            Case 1
                                TipoArrayRisposta(i).Campo1 = strTemp
                            Case 2
                                TipoArrayRisposta(i).Campo2 = strTemp
                            Case 3
                                TipoArrayRisposta(i).Campo3 = strTemp
                        End Select
                    Else
                        strTemp = strTemp & cod
                    End If
                End If
            Next
            ' If the first record's status is neither OK nor KO, or op is not 1 or 2, no return
            ' value is assigned.
            Select Case op
                Case 1
                    If TipoArrayRisposta(0).Campo1 = "OK" Then
                        For kk = 0 To UBound(TipoArrayRisposta)
                            ' Credit comes from the third field of the first record whose first
                            ' field equals Azienda. With the example above, Val("250") returns
                            ' 250. If no such record has a non-empty third field, nothing is
                            ' assigned.
                            If TipoArrayRisposta(kk).Campo1 = Azienda Then
                                e = TipoArrayRisposta(kk).Campo3
                                If Not Nullo_Vuoto(e) Then
                                    ElaboraRispostaSMS = Val(e) 'Credito

                                    Exit For
                                End If
                            End If
                        Next
                    ElseIf TipoArrayRisposta(0).Campo1 = "KO" Then
                        cod = TipoArrayRisposta(0).Campo2
                        e = TipoArrayRisposta(0).Campo3
                        If Not Nullo_Vuoto(cod) Then CodErrore = TipoArrayRisposta(0).Campo2
                        If Not Nullo_Vuoto(e) Then DesErrore = TipoArrayRisposta(0).Campo3
                        ' StringReplace is called to turn '+' into spaces in the description.
                        If Not Nullo_Vuoto(DesErrore) Then DesErrore = StringReplace(DesErrore, "+", " ")
                        ElaboraRispostaSMS = -1
                    End If
                Case 2
                    If TipoArrayRisposta(0).Campo1 = "OK" Then
                        'Reply message format status{OK|KO}|answer_id|code_of error|description
                        cod = TipoArrayRisposta(0).Campo2
                        ' The second field of an OK reply is passed back to the caller as the
                        ' order ID.
                        Order_ID = cod
                        'conferma l'avvio della procedura d'invio 
                        ElaboraRispostaSMS = 1
                    ElseIf TipoArrayRisposta(0).Campo1 = "KO" Then
                        cod = TipoArrayRisposta(0).Campo2
                        e = TipoArrayRisposta(0).Campo3
                        If Not Nullo_Vuoto(cod) Then CodErrore = TipoArrayRisposta(0).Campo2
                        If Not Nullo_Vuoto(e) Then DesErrore = TipoArrayRisposta(0).Campo3
                        If Not Nullo_Vuoto(DesErrore) Then DesErrore = StringReplace(DesErrore, "+", " ")
                        ElaboraRispostaSMS = -1
                    End If
            End Select
        Catch ex As Exception
            ' Like the caller, this marks failure through the shared TuttoOK and MsgErrore.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            Dim MsgErr As String
            MsgErr = "Funzione: " & "ElaboraRispostaSMS" & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore
            WriteLog(MsgErr)
        End Try
    End Function

End Class
