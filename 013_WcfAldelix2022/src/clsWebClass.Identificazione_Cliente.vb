Imports System.Web.HttpUtility
Imports System.Security.Cryptography
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.ServiceModel.Channels
Imports System.Data.SqlClient
Imports System.Web.Script.Serialization
Imports MailKit.Net.Smtp
Imports MailKit
Imports MimeKit
Imports MimeKit.Text

Partial Public Class clsWebClass

#Region "Autenticazione"
    ''' <summary>
    ''' Checks the credentials against one account table after another and returns an ACCESS XML
    ''' fragment for the first match. The ByRef parameters are never assigned here. The order of the
    ''' lookups sets priority: when the same user and password exist in Anagrafica_Clienti and
    ''' Anagrafica_Consulenti, the client row wins, because each later lookup runs only while
    ''' Tipo_Cliente is still 0.
    ''' </summary>
    Public Function Identificazione_Cliente(ByRef UserID As String, ByRef Pwd As String) As String
        Dim myReader As SqlDataReader
        Dim strSQL As String
        Dim Tipo_Cliente As Object
        Dim OutAdmin As Object
        Dim strEsito As String = "<ACCESS>"
        ' ID_Sessione is replaced on every call before any credential check, so it changes even
        ' when access is then denied or the lookup fails.
        ID_Sessione = Genera_Random()
        Try
            ' cnGlob is shared and is opened only when it is not already open. The Finally block
            ' closes it, so each call leaves it closed.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' TuttoOK and MsgErrore are shared and are reset on each call. TuttoOK stays 1 unless
            ' the pending-registration branch, the denial branch or the exception handler sets it
            ' to 0. The Finally block writes both into the result.
            MsgErrore = vbNullString
            TuttoOK = 1

            ' 0 means no account has matched yet. Each lookup below is guarded by this test and
            ' sets it to 1 on a match.
            Tipo_Cliente = 0

            strEsito = "<ACCESS>"

            ' The LEFT JOINs keep the client row when it has no linked operator or permission row.
            ' Admin then comes back NULL and is reported as 0.
            strSQL = "SELECT TOP 1 Anagrafica_Clienti.Codice_Cliente AS Codice, Anagrafica_Clienti.PrimoAcc_Web, Permessi_Utenti.Admin " &
                " FROM Anagrafica_Clienti LEFT JOIN Anagrafica_Operatori ON Anagrafica_Clienti.Codice_Cliente=Anagrafica_Operatori.Codice" &
                " LEFT JOIN Permessi_Utenti ON Anagrafica_Operatori.Codice_Operatore=Permessi_Utenti.Codice_Operatore " &
                " WHERE Anagrafica_Clienti.Cliente_User=@UserID AND Anagrafica_Clienti.Cliente_Pwd=@Pwd"
            ' User and password are sent as command parameters rather than spliced into the SQL
            ' text.
            myReader = GetReaderLogin(strSQL, UserID, Pwd)
            If myReader.HasRows Then
                Do While myReader.Read()
                    Tipo_Cliente = 1

                    ' Every branch, including the denial, appends ISAUTH, USERID, ADMIN, EMAIL,
                    ' ATTIVAZ and PRIMOACC in this order. Keep that shape when adding an account
                    ' type.
                    strEsito = strEsito & "<ISAUTH>1</ISAUTH>"
                    strEsito = strEsito & "<USERID>" + myReader("Codice") + "</USERID>"
                    ' When Nullo_Vuoto reports the Admin value, for example NULL from a missing
                    ' permission row, ADMIN is 0. Otherwise the value is tested as a Boolean.
                    If Nullo_Vuoto(myReader("Admin")) Then
                        OutAdmin = 0
                    Else
                        ' A bit column gives True or False here. A nonzero number also converts to
                        ' True and gives ADMIN 1.
                        If myReader("Admin") Then
                            OutAdmin = 1
                        Else
                            OutAdmin = 0
                        End If
                    End If
                    strEsito = strEsito & "<ADMIN>" & BW_CStr(OutAdmin) & "</ADMIN>" '21c
                    strEsito = strEsito & "<EMAIL></EMAIL>"
                    strEsito = strEsito & "<ATTIVAZ></ATTIVAZ>"
                    ' PRIMOACC is 1 when Nullo_Vuoto reports PrimoAcc_Web, and 0 whenever that
                    ' check finds a value.
                    If Nullo_Vuoto(myReader("PrimoAcc_Web")) Then
                        strEsito = strEsito & "<PRIMOACC>1</PRIMOACC>" '40a o 41a

                    Else
                        strEsito = strEsito & "<PRIMOACC>0</PRIMOACC>" '40a
                    End If

                    ' TOP 1 already limits the result to one row, and Exit Do leaves right after
                    ' it.
                    Exit Do
                Loop
            End If
            ' Each reader is closed before the next query. The shared connection carries one open
            ' reader at a time unless its connection string enables multiple active result sets.
            myReader.Close()


            ' Reached only when no client matched. A row here with TipoOp 1 is a registration
            ' still awaiting confirmation, reported with ISAUTH 0, the stored email and ATTIVAZ 1.
            If Tipo_Cliente = 0 Then
                strSQL = "SELECT TOP 1 Registrazioni_Web.EMail, Registrazioni_Web.ID_Web " &
                    " FROM Registrazioni_Web " &
                    " WHERE Registrazioni_Web.TipoOp=1 AND Registrazioni_Web.Cliente_User=@UserID AND Registrazioni_Web.Cliente_Pwd=@Pwd"
                myReader = GetReaderLogin(strSQL, UserID, Pwd)
                If myReader.HasRows Then
                    Do While myReader.Read()


                        Tipo_Cliente = 1

                        ' ISAUTH 0 and an empty USERID: the credentials match only a registration,
                        ' not an account.
                        strEsito = strEsito & "<ISAUTH>0</ISAUTH>"
                        strEsito = strEsito & "<USERID></USERID>"
                        strEsito = strEsito & "<ADMIN>0</ADMIN>"

                        ' The email sits inside CDATA, so characters such as & or < in the stored
                        ' value do not break the XML.
                        strEsito = strEsito & "<EMAIL><![CDATA[" & StringaZeroSeNullo(myReader("EMail")) & "]]></EMAIL>"  '29a
                        strEsito = strEsito & "<ATTIVAZ>1</ATTIVAZ>"

                        strEsito = strEsito & "<PRIMOACC>0</PRIMOACC>"  '40a

                        ' ESITO becomes 0 and carries the confirmation message. Tipo_Cliente is
                        ' already 1, though, so no staff table is searched for these credentials.
                        TuttoOK = 0
                        MsgErrore = "Attenzione! Dati utente in attesa di conferma. Controllare nella posta in arrivo la ricezione della mail di conferma."
                        Exit Do
                    Loop
                End If
                myReader.Close()
            End If

            ' The Anagrafica_Consulenti, Anagrafica_Istruttori, Anagrafica_Medici,
            ' Anagrafica_Fisioterapisti and Anagrafica_Estetisti blocks share one shape. Each
            ' matches on Web_User and Web_Pwd instead of the Cliente_ columns, then emits the same
            ' tags as the client block.
            If Tipo_Cliente = 0 Then
                strSQL = "SELECT TOP 1 Anagrafica_Consulenti.Codice_Consulente AS Codice, Anagrafica_Consulenti.PrimoAcc_Web, Permessi_Utenti.Admin " &
                " FROM Anagrafica_Consulenti LEFT JOIN Anagrafica_Operatori ON Anagrafica_Consulenti.Codice_Consulente=Anagrafica_Operatori.Codice" &
                " LEFT JOIN Permessi_Utenti ON Anagrafica_Operatori.Codice_Operatore=Permessi_Utenti.Codice_Operatore " &
                " WHERE Anagrafica_Consulenti.Web_User=@UserID AND Anagrafica_Consulenti.Web_Pwd=@Pwd"
                myReader = GetReaderLogin(strSQL, UserID, Pwd)

                If myReader.HasRows Then
                    Do While myReader.Read()
                        Tipo_Cliente = 1

                        strEsito = strEsito & "<ISAUTH>1</ISAUTH>"
                        strEsito = strEsito & "<USERID>" + myReader("Codice") + "</USERID>"
                        If Nullo_Vuoto(myReader("Admin")) Then
                            OutAdmin = 0
                        Else
                            If myReader("Admin") Then
                                OutAdmin = 1
                            Else
                                OutAdmin = 0
                            End If
                        End If
                        strEsito = strEsito & "<ADMIN>" & BW_CStr(OutAdmin) & "</ADMIN>" '21c
                        strEsito = strEsito & "<EMAIL></EMAIL>"
                        strEsito = strEsito & "<ATTIVAZ></ATTIVAZ>"
                        If Nullo_Vuoto(myReader("PrimoAcc_Web")) Then
                            strEsito = strEsito & "<PRIMOACC>1</PRIMOACC>" '40a

                        Else
                            strEsito = strEsito & "<PRIMOACC>0</PRIMOACC>" '40a
                        End If

                        Exit Do
                    Loop
                End If
                myReader.Close()
            End If

            ' Runs only when neither a client, a pending registration nor a consultant matched.
            If Tipo_Cliente = 0 Then
                strSQL = "SELECT TOP 1 Anagrafica_Istruttori.Codice_Istruttore AS Codice, Anagrafica_Istruttori.PrimoAcc_Web, Permessi_Utenti.Admin " &
               " FROM Anagrafica_Istruttori LEFT JOIN Anagrafica_Operatori ON Anagrafica_Istruttori.Codice_Istruttore=Anagrafica_Operatori.Codice" &
               " LEFT JOIN Permessi_Utenti ON Anagrafica_Operatori.Codice_Operatore=Permessi_Utenti.Codice_Operatore " &
               " WHERE Anagrafica_Istruttori.Web_User=@UserID AND Anagrafica_Istruttori.Web_Pwd=@Pwd"
                myReader = GetReaderLogin(strSQL, UserID, Pwd)
                If myReader.HasRows Then
                    Do While myReader.Read()
                        Tipo_Cliente = 1

                        strEsito = strEsito & "<ISAUTH>1</ISAUTH>"
                        strEsito = strEsito & "<USERID>" + myReader("Codice") + "</USERID>"
                        If Nullo_Vuoto(myReader("Admin")) Then
                            OutAdmin = 0
                        Else
                            If myReader("Admin") Then
                                OutAdmin = 1
                            Else
                                OutAdmin = 0
                            End If
                        End If
                        strEsito = strEsito & "<ADMIN>" & BW_CStr(OutAdmin) & "</ADMIN>" '21c
                        strEsito = strEsito & "<EMAIL></EMAIL>"
                        strEsito = strEsito & "<ATTIVAZ></ATTIVAZ>"

                        If Nullo_Vuoto(myReader("PrimoAcc_Web")) Then
                            strEsito = strEsito & "<PRIMOACC>1</PRIMOACC>" '40a

                        Else
                            strEsito = strEsito & "<PRIMOACC>0</PRIMOACC>" '40a
                        End If

                        Exit Do
                    Loop
                End If
                myReader.Close()
            End If

            ' Searched only when every earlier table missed. This query differs from the
            ' consultant one only in its table and key column.
            If Tipo_Cliente = 0 Then
                strSQL = "SELECT TOP 1 Anagrafica_Medici.Codice_Medico AS Codice, Anagrafica_Medici.PrimoAcc_Web, Permessi_Utenti.Admin " &
                " FROM Anagrafica_Medici LEFT JOIN Anagrafica_Operatori ON Anagrafica_Medici.Codice_Medico=Anagrafica_Operatori.Codice" &
                " LEFT JOIN Permessi_Utenti ON Anagrafica_Operatori.Codice_Operatore=Permessi_Utenti.Codice_Operatore " &
                " WHERE Anagrafica_Medici.Web_User=@UserID AND Anagrafica_Medici.Web_Pwd=@Pwd"
                myReader = GetReaderLogin(strSQL, UserID, Pwd)
                If myReader.HasRows Then
                    Do While myReader.Read()
                        Tipo_Cliente = 1

                        strEsito = strEsito & "<ISAUTH>1</ISAUTH>"
                        strEsito = strEsito & "<USERID>" + myReader("Codice") + "</USERID>"
                        If Nullo_Vuoto(myReader("Admin")) Then
                            OutAdmin = 0
                        Else
                            If myReader("Admin") Then
                                OutAdmin = 1
                            Else
                                OutAdmin = 0
                            End If
                        End If
                        strEsito = strEsito & "<ADMIN>" & BW_CStr(OutAdmin) & "</ADMIN>" '21c
                        strEsito = strEsito & "<EMAIL></EMAIL>"
                        strEsito = strEsito & "<ATTIVAZ></ATTIVAZ>"

                        If Nullo_Vuoto(myReader("PrimoAcc_Web")) Then
                            strEsito = strEsito & "<PRIMOACC>1</PRIMOACC>" '40a

                        Else
                            strEsito = strEsito & "<PRIMOACC>0</PRIMOACC>" '40a
                        End If

                        Exit Do
                    Loop
                End If
                myReader.Close()
            End If

            If Tipo_Cliente = 0 Then
                strSQL = "SELECT TOP 1 Anagrafica_Fisioterapisti.Codice_Fisioterapista AS Codice, Anagrafica_Fisioterapisti.PrimoAcc_Web, Permessi_Utenti.Admin " &
                " FROM Anagrafica_Fisioterapisti LEFT JOIN Anagrafica_Operatori ON Anagrafica_Fisioterapisti.Codice_Fisioterapista=Anagrafica_Operatori.Codice" &
                " LEFT JOIN Permessi_Utenti ON Anagrafica_Operatori.Codice_Operatore=Permessi_Utenti.Codice_Operatore " &
                " WHERE Anagrafica_Fisioterapisti.Web_User=@UserID AND Anagrafica_Fisioterapisti.Web_Pwd=@Pwd"
                myReader = GetReaderLogin(strSQL, UserID, Pwd)
                If myReader.HasRows Then
                    Do While myReader.Read()
                        Tipo_Cliente = 1

                        strEsito = strEsito & "<ISAUTH>1</ISAUTH>"
                        strEsito = strEsito & "<USERID>" + myReader("Codice") + "</USERID>"
                        If Nullo_Vuoto(myReader("Admin")) Then
                            OutAdmin = 0
                        Else
                            If myReader("Admin") Then
                                OutAdmin = 1
                            Else
                                OutAdmin = 0
                            End If
                        End If
                        strEsito = strEsito & "<ADMIN>" & BW_CStr(OutAdmin) & "</ADMIN>" '21c
                        strEsito = strEsito & "<EMAIL></EMAIL>"
                        strEsito = strEsito & "<ATTIVAZ></ATTIVAZ>"

                        If Nullo_Vuoto(myReader("PrimoAcc_Web")) Then
                            strEsito = strEsito & "<PRIMOACC>1</PRIMOACC>" '40a

                        Else
                            strEsito = strEsito & "<PRIMOACC>0</PRIMOACC>" '40a
                        End If

                        Exit Do
                    Loop
                End If
                myReader.Close()
            End If

            ' Last table searched before the operator check. A miss here leads to the admin-only
            ' operator lookup.
            If Tipo_Cliente = 0 Then
                strSQL = "SELECT TOP 1 Anagrafica_Estetisti.Codice_Estetista AS Codice, Anagrafica_Estetisti.PrimoAcc_Web, Permessi_Utenti.Admin " &
                " FROM Anagrafica_Estetisti LEFT JOIN Anagrafica_Operatori ON Anagrafica_Estetisti.Codice_Estetista=Anagrafica_Operatori.Codice" &
                " LEFT JOIN Permessi_Utenti ON Anagrafica_Operatori.Codice_Operatore=Permessi_Utenti.Codice_Operatore " &
                " WHERE Anagrafica_Estetisti.Web_User=@UserID AND Anagrafica_Estetisti.Web_Pwd=@Pwd"
                myReader = GetReaderLogin(strSQL, UserID, Pwd)
                If myReader.HasRows Then
                    Do While myReader.Read()
                        Tipo_Cliente = 1

                        strEsito = strEsito & "<ISAUTH>1</ISAUTH>"
                        strEsito = strEsito & "<USERID>" + myReader("Codice") + "</USERID>"
                        If Nullo_Vuoto(myReader("Admin")) Then
                            OutAdmin = 0
                        Else
                            If myReader("Admin") Then
                                OutAdmin = 1
                            Else
                                OutAdmin = 0
                            End If
                        End If
                        strEsito = strEsito & "<ADMIN>" & BW_CStr(OutAdmin) & "</ADMIN>" '21c
                        strEsito = strEsito & "<EMAIL></EMAIL>"
                        strEsito = strEsito & "<ATTIVAZ></ATTIVAZ>"

                        If Nullo_Vuoto(myReader("PrimoAcc_Web")) Then
                            strEsito = strEsito & "<PRIMOACC>1</PRIMOACC>" '40a

                        Else
                            strEsito = strEsito & "<PRIMOACC>0</PRIMOACC>" '40a
                        End If

                        Exit Do
                    Loop
                End If
                myReader.Close()
            End If

            ' The condition Admin<>0 on the joined table drops operators with no permission row or
            ' with Admin 0. Only operators with admin rights pass; everyone else reaches the
            ' denial branch below.
            If Tipo_Cliente = 0 Then
                strSQL = "SELECT TOP 1 Anagrafica_Operatori.Codice_Operatore AS Codice, Anagrafica_Operatori.PrimoAcc_Web, Permessi_Utenti.Admin " &
                " FROM Anagrafica_Operatori LEFT JOIN Permessi_Utenti ON Anagrafica_Operatori.Codice_Operatore=Permessi_Utenti.Codice_Operatore " &
                " WHERE Anagrafica_Operatori.Web_User=@UserID AND Anagrafica_Operatori.Web_Pwd=@Pwd AND Permessi_Utenti.Admin<>0"
                myReader = GetReaderLogin(strSQL, UserID, Pwd)
                If myReader.HasRows Then
                    ' Tipo_Cliente is left at 0 in this branch, so any lookup added after this
                    ' block would also run after a successful operator match.
                    Do While myReader.Read()

                        strEsito = strEsito & "<ISAUTH>1</ISAUTH>"
                        strEsito = strEsito & "<USERID>" + myReader("Codice") + "</USERID>"
                        If Nullo_Vuoto(myReader("Admin")) Then
                            OutAdmin = 0
                        Else
                            If myReader("Admin") Then
                                OutAdmin = 1
                            Else
                                OutAdmin = 0
                            End If
                        End If
                        strEsito = strEsito & "<ADMIN>" & BW_CStr(OutAdmin) & "</ADMIN>" '21c
                        strEsito = strEsito & "<EMAIL></EMAIL>"
                        strEsito = strEsito & "<ATTIVAZ></ATTIVAZ>"

                        If Nullo_Vuoto(myReader("PrimoAcc_Web")) Then
                            strEsito = strEsito & "<PRIMOACC>1</PRIMOACC>" '40a

                        Else
                            strEsito = strEsito & "<PRIMOACC>0</PRIMOACC>" '40a
                        End If

                        Exit Do
                    Loop
                Else

                    'NEGA ACCESSO !!!!

                    TuttoOK = 0
                    MsgErrore = "ACCESSO NON CONSENTITO!"


                    ' On denial ISAUTH is 0 and the ADMIN tag is empty, unlike the 0 written for
                    ' pending registrations. ESITO 0 is added in the Finally block.
                    strEsito = strEsito & "<ISAUTH>0</ISAUTH>"
                    strEsito = strEsito & "<USERID></USERID>"
                    strEsito = strEsito & "<ADMIN></ADMIN>"
                    strEsito = strEsito & "<EMAIL></EMAIL>"
                    strEsito = strEsito & "<ATTIVAZ></ATTIVAZ>"
                    strEsito = strEsito & "<PRIMOACC>0</PRIMOACC>" '40a
                End If
                myReader.Close()
            End If


            ' Exit Try jumps straight to the Finally block, which finishes the XML.
            Exit Try
        Catch ex As Exception
            ' On any exception ESITO is 0 and ERRMSG carries the exception message. Both follow
            ' whatever tags were already appended, and the error detail is also written to the
            ' log.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            Call WriteLog(GetErrorLog(ex))
        Finally
            ' Runs on every path, so the caller always receives a closed ACCESS element. A
            ' consultant with no permission row and an empty PrimoAcc_Web gives
            ' <ACCESS><ISAUTH>1</ISAUTH><USERID>code</USERID><ADMIN>0</ADMIN><EMAIL></EMAIL><ATTIVAZ></ATTIVAZ><PRIMOACC>1</PRIMOACC><ESITO>1</ESITO><ERRMSG><![CDATA[]]></ERRMSG></ACCESS>.
            strEsito = strEsito & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            strEsito = strEsito & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
            strEsito = strEsito & "</ACCESS>"
            Identificazione_Cliente = strEsito
            myReader = Nothing
            ' The shared connection is closed on every path, so the next call through this class
            ' reopens it with strConnection.
            If cnGlob.State = ConnectionState.Open Then cnGlob.Close()
        End Try
    End Function 'Public Function Identificazione_Cliente

    Private Function GetReaderLogin(ByVal strSQL As String, ByVal UserID As String, ByVal Pwd As String) As SqlDataReader
        Dim cmd As New SqlCommand(strSQL, cnGlob)
        cmd.CommandTimeout = 30
        ' Nothing is sent as DBNull. Under the default ANSI_NULLS setting a comparison with NULL
        ' is never true, so a missing user or password matches no row and ends in the denial
        ' branch.
        cmd.Parameters.AddWithValue("@UserID", If(UserID Is Nothing, CObj(DBNull.Value), CObj(UserID)))
        cmd.Parameters.AddWithValue("@Pwd", If(Pwd Is Nothing, CObj(DBNull.Value), CObj(Pwd)))
        Return cmd.ExecuteReader()
    End Function
#End Region

End Class
