' Serves partner and offer data for the web front end as XML strings, and records click and
' feedback events in the database. Both functions share the class-level connection cnGlob and the
' TuttoOK/MsgErrore outcome fields. Each call opens the connection if needed, resets the outcome,
' does its queries, and closes the connection in Finally. Any exception is caught and logged, so
' callers always receive XML that ends with an ESITO flag (1 success, 0 failure) and an ERRMSG
' section.
Imports System.Data.SqlClient

Partial Public Class clsWebClass

    ''' <summary>
    ''' Dispatches on op: "1" lists active partners, "2" returns one partner with its current
    ''' offers, "3" counts a partner click, "4" counts an offer click. Any other op matches no case
    ''' and returns an empty ELENCO with ESITO 1. ID_Partner and ID_Offerta go through CLng, so a
    ''' non-numeric value throws and the Catch turns it into ESITO 0.
    ''' </summary>
    Public Function Gestione_Partner(ByRef op As String, ByRef Cliente As String, ByRef ID_Partner As String, ByRef ID_Offerta As String) As String
        Dim Listino As String
        Dim DaData As Date
        Dim impo As String
        Dim nomeFunzione As String = "Gestione_Partner"

        ' A new session id is generated on every call and written to the interface log before any
        ' database work.
        ID_Sessione = Genera_Random()
        LogInterfaceQ(" ID_Sessione=" & ID_Sessione)

        ' Today's date, without a time part, is the cutoff for offers that are still valid, and it
        ' is also the registration and read date written in cases 3 and 4.
        DaData = Today


        Dim rsApp As SqlDataReader
        Dim rsApp1 As SqlDataReader

        ' The root tag is opened before the Try so the Finally block can always close it. Text
        ' appended before a failure stays in the returned string, ahead of ESITO.
        impo = "<ELENCO>"
        Try
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            TuttoOK = 1
            MsgErrore = Nothing


            Select Case op
                Case "1"
                    Listino = "SELECT ID, Nome_Partner " _
                            & " FROM Partner_WebCom " _
                            & " WHERE Attivo<>0 " _
                            & " ORDER BY Nome_Partner"

                    rsApp = GetReaderFromSQL(Listino, Nothing, 30)
                    If rsApp.HasRows Then
                        While rsApp.Read
                            impo = impo & "<PARTNER>"
                            impo = impo & "<IDPARTNER>" & BW_CStr(rsApp("ID")) & "</IDPARTNER>"
                            impo = impo & "<NOMEPARTNER><![CDATA[" & StringaZeroSeNullo(rsApp("Nome_Partner")) & "]]></NOMEPARTNER>"

                            Dim Risultato As Object
                            ' OFFERTEPARTNER is 1 when the partner has at least one offer with no
                            ' end date or an end date on or after today, and 0 otherwise. The same
                            ' date rule filters the offer list in case 2.
                            If DExistsQ("*", "Partner_Offerte_WebCom", "ID_Partner=" & Num_SqlQ(rsApp("ID")) & " And (AData Is Null Or AData>=" & Data_SqlQ(DaData) & ")") = 0 Then
                                Risultato = 0
                            Else
                                Risultato = 1
                            End If
                            impo = impo & "<OFFERTEPARTNER>" & BW_CStr(Risultato) & "</OFFERTEPARTNER>"
                            impo = impo & "</PARTNER>"
                        End While
                    End If

                    rsApp.Close()

                Case "2"
                    Dim immagine As Object
                    Dim posiz As Object
                    Dim DataFine As Object
                    Dim DataInizio As Object

                    Listino = "SELECT ID, Nome_Partner, Descrizi, PartnerLink, Immagine " _
                            & " FROM Partner_WebCom " _
                            & " WHERE ID=" & CLng(ID_Partner)
                    rsApp = GetReaderFromSQL(Listino, Nothing, 30)
                    If rsApp.HasRows Then
                        While rsApp.Read
                            If Not Nullo_Vuoto(rsApp("Immagine")) Then
                                ' Keeps only the file name after the last backslash. For
                                ' "C:\img\logo.png", InStrRev gives 7 and Mid(s, 8, 15-7) gives
                                ' "logo.png". With no backslash, posiz is 0 and the whole string
                                ' is kept.
                                immagine = rsApp("Immagine")
                                posiz = InStrRev(immagine, "\")
                                immagine = Mid(immagine, posiz + 1, Len(immagine) - posiz)
                            Else
                                immagine = Nothing
                            End If

                            impo = impo & "<PARTNER>"
                            impo = impo & "<IDPARTNER>" & BW_CStr(rsApp("ID")) & "</IDPARTNER>"
                            impo = impo & "<NOMEPARTNER><![CDATA[" & StringaZeroSeNullo(rsApp("Nome_Partner")) & "]]></NOMEPARTNER>"
                            impo = impo & "<DESCRIZIPARTNER><![CDATA[" & StringaZeroSeNullo(rsApp("Descrizi")) & "]]></DESCRIZIPARTNER>"
                            impo = impo & "<IMMAGINE><![CDATA[" & StringaZeroSeNullo(immagine) & "]]></IMMAGINE>"
                            impo = impo & "<LINKPARTNER><![CDATA[" & LinkZeroSeNullo(rsApp("PartnerLink")) & "]]></LINKPARTNER>"
                            impo = impo & "<OFFERTE>"

                            ' The offer query filters on the requested ID_Partner, which matches
                            ' the row just read because the outer query selected by that ID.
                            ' Offers are ordered by start date, then by title.
                            Listino = "SELECT ID, Titolo_Offerta, DaData, AData, Descrizi, OffertaLink " _
                                    & " FROM Partner_Offerte_WebCom " _
                                    & " WHERE ID_Partner=" & CLng(ID_Partner) & " AND (AData Is Null OR AData>=" & Data_SqlQ(DaData) & ") " _
                                    & " ORDER BY DaData, Titolo_Offerta"
                            rsApp1 = GetReaderFromSQL(Listino, Nothing, 30)
                            If rsApp1.HasRows Then
                                While rsApp1.Read
                                    ' Dates are sent as dd/MM/yyyy text inside CDATA rather than
                                    ' as XML date values.
                                    DataInizio = Format(rsApp1("DaData"), "dd/MM/yyyy")
                                    DataFine = Format(rsApp1("AData"), "dd/MM/yyyy")

                                    impo = impo & "<OFFERTA>"
                                    impo = impo & "<IDOFFERTA>" & BW_CStr(rsApp1("ID")) & "</IDOFFERTA>"
                                    impo = impo & "<NOMEOFFERTA><![CDATA[" & StringaZeroSeNullo(rsApp1("Titolo_Offerta")) & "]]></NOMEOFFERTA>"
                                    impo = impo & "<DESCRIZIOFFERTA><![CDATA[" & StringaZeroSeNullo(rsApp1("Descrizi")) & "]]></DESCRIZIOFFERTA>"
                                    impo = impo + "<INIZIO><![CDATA[" + DataInizio + "]]></INIZIO>"
                                    impo = impo + "<FINE><![CDATA[" + DataFine + "]]></FINE>"
                                    impo = impo & "<LINKOFFERTA><![CDATA[" & LinkZeroSeNullo(rsApp1("OffertaLink")) & "]]></LINKOFFERTA>"
                                    impo = impo & "</OFFERTA>"
                                End While
                            End If
                            ' The inner reader is closed before the partner tags are closed and
                            ' before the outer reader is closed.
                            rsApp1.Close()
                            impo = impo & "</OFFERTE>"
                            impo = impo & "</PARTNER>"
                            ' Stops after the first row, so at most one PARTNER element is emitted
                            ' even if the query returned more than one.
                            Exit While
                        End While
                    End If
                    rsApp.Close()

                Case "3"
                    ' When Nullo_Vuoto is true for the ID, nothing is written and the result holds
                    ' only the outcome tags.
                    If Not Nullo_Vuoto(ID_Partner) Then
                        ' The partner's own click total goes up on every call. The per-customer
                        ' counter below is tracked separately.
                        Listino = "UPDATE Partner_WebCom " _
                                & " SET Click_WebCom=Click_WebCom+1 " _
                                & " WHERE ID=" & CLng(ID_Partner)
                        RunCommandFromSQL(Listino, Nothing, 30)

                        ' One Clienti_WebCom row per customer and partner, with Tipologia 5 and
                        ' Tipo_WebCom holding the partner ID. The first click inserts it with
                        ' Click_WebCom 1 and Letto -1; later clicks add 1 and move Data_Lettura to
                        ' today.
                        If DExistsQ("*", "Clienti_WebCom", "Tipologia=5 And Codice_Cliente=" & CChrQ(Cliente) & " And Tipo_WebCom=" & CLng(ID_Partner)) = 0 Then
                            Listino = "INSERT INTO Clienti_WebCom (Tipologia, Tipo_WebCom, Codice_Cliente, Data_Reg, Letto, Data_Lettura, Click_WebCom, Codice_Operatore) " _
                                    & " VALUES (5, " & CLng(ID_Partner) & ", " & CChrQ(Cliente) & ", " & Data_SqlQ(DaData) & ", -1, " & Data_SqlQ(DaData) & ", 1, 'WEB')"
                            RunCommandFromSQL(Listino, Nothing, 30)
                        Else
                            Listino = "UPDATE Clienti_WebCom " _
                                    & " SET Data_Lettura=" & Data_SqlQ(DaData) & ", Click_WebCom=Click_WebCom+1 " _
                                    & " WHERE Tipologia=5 AND Codice_Cliente=" & CChrQ(Cliente) & " AND Tipo_WebCom=" & CLng(ID_Partner)
                            RunCommandFromSQL(Listino, Nothing, 30)
                        End If
                    End If

                Case "4"
                    ' Same pattern as case 3, but for a single offer. Tipologia 6 marks offer
                    ' clicks in Clienti_WebCom, and Tipo_WebCom holds the offer ID instead of the
                    ' partner ID.
                    If Not Nullo_Vuoto(ID_Offerta) Then
                        Listino = "UPDATE Partner_Offerte_WebCom " _
                                & " SET Click_WebCom=Click_WebCom+1 " _
                                & " WHERE ID=" & CLng(ID_Offerta)
                        RunCommandFromSQL(Listino, Nothing, 30)

                        If DExistsQ("*", "Clienti_WebCom", "Tipologia=6 And Codice_Cliente=" & CChrQ(Cliente) & " And Tipo_WebCom=" & CLng(ID_Offerta)) = 0 Then
                            Listino = "INSERT INTO Clienti_WebCom (Tipologia, Tipo_WebCom, Codice_Cliente, Data_Reg, Letto, Data_Lettura, Click_WebCom, Codice_Operatore) " _
                                    & " VALUES (6, " & CLng(ID_Offerta) & ", " & CChrQ(Cliente) & ", " & Data_SqlQ(DaData) & ", -1, " & Data_SqlQ(DaData) & ", 1, 'WEB')"
                            RunCommandFromSQL(Listino, Nothing, 30)
                        Else
                            Listino = "UPDATE Clienti_WebCom " _
                                    & " SET Data_Lettura=" & Data_SqlQ(DaData) & ", Click_WebCom=Click_WebCom+1 " _
                                    & " WHERE Tipologia=6 AND Codice_Cliente=" & CChrQ(Cliente) & " AND Tipo_WebCom=" & CLng(ID_Offerta)
                            RunCommandFromSQL(Listino, Nothing, 30)
                        End If
                    End If
            End Select

        Catch ex As Exception
            ' Err.Number is read from the VB error object, which the Catch of a .NET exception
            ' also fills, so the log gets both a number and the message.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & nomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
        Finally
            ' Runs on success and failure alike. ESITO reflects TuttoOK as set at the top of the
            ' Try or in the Catch, and ERRMSG is empty after a successful run.
            impo = impo & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            impo = impo & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
            impo = impo & "</ELENCO>"

            Gestione_Partner = impo

            rsApp = Nothing
            rsApp1 = Nothing

            ' The shared connection is closed after every call, so the next call reopens it with
            ' strConnection.
            If cnGlob.State = ConnectionState.Open Then
                cnGlob.Close()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Stores one feedback row for a customer and activity, stamped with today's date. FeedB and
    ''' ID_Feed pass through Num_SqlQ, while the customer and activity codes pass through CChrQ.
    ''' Returns a FEEDWEB element holding only the outcome.
    ''' </summary>
    Public Function Registra_Feedback(ByRef Cliente As String, ByRef Attivita As String, ByRef ID_Feed As String, ByRef FeedB As String) As String
        Dim sSQL As String
        Dim DaData As Date
        Dim nomeFunzione As String = "Registra_Feedback"

        DaData = Today


        Try
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            TuttoOK = 1
            MsgErrore = Nothing

            sSQL = "INSERT INTO Feedback_Analisi (Codice_Cliente, Codice_Attivita, Datarif, FeedB, ID_Feed) " _
                 & " VALUES (" & CChrQ(Cliente) & ", " & CChrQ(Attivita) & ", " & Data_SqlQ(DaData) & ", " & Num_SqlQ(FeedB) & ", " & Num_SqlQ(ID_Feed) & ")"
            RunCommandFromSQL(sSQL, Nothing, 30)

        Catch ex As Exception
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & nomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
        Finally
            ' The reply is built in Finally so failures still return ESITO 0 with the exception
            ' text in ERRMSG.
            Registra_Feedback = "<FEEDWEB>" _
                                & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>" _
                                & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>" _
                                & "</FEEDWEB>"

            If cnGlob.State = ConnectionState.Open Then
                cnGlob.Close()
            End If
        End Try
    End Function

End Class
