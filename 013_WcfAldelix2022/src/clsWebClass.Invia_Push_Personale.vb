' Sends a push message to each staff member booked on a given activity, date and slot or pivot.
' Invia_Push_Personale opens the shared connection cnGlob if needed. It then queries four agenda
' tables in turn: Agenda_Istruttore, Agenda_Medico, Agenda_Fisioterapista and Agenda_Estetista,
' each joined to its registry table and all using the same filter. Every matching row that passes
' both credential checks gets an Invia_Push call with its code. The outcome goes into the shared
' TuttoOK flag, and errors are written to the log.
Imports System.ServiceModel.Web
Imports System.Data.SqlClient
Imports System.Web.Script.Serialization
Imports MimeKit
Imports MimeKit.Text
Imports MailKit
Imports MailKit.Net.Smtp
Imports System.Security.Authentication
Imports System.Web
Imports MailKit.Search

Partial Public Class clsWebClass

#Region "Funzioni Private"


    ''' <summary>
    ''' Returns 1 when all four passes finish and 0 when any step throws. Each Invia_Push result is
    ''' stored in Ritorno, so only the last one remains there. Testo_Messaggio is ByRef and may come
    ''' back changed by those calls.
    ''' </summary>
    Private Function Invia_Push_Personale(ByRef Attivita As Object, ByRef DataPren As Object, ByRef IDOrario As Object, ByRef IDPivot As Object, ByRef Testo_Messaggio As Object) As Integer

        Dim SQLQuery As String
        Dim sWhere As String
        Dim sMsg As String
        Dim dbLoc As SqlDataReader
        Dim myValue As Object
        Dim myCod As String
        Dim nretVal As Integer


        Const NomeFunzione As String = "Invia_Push_Personale"

        Try
            'test se db aperto
            If cnGlob.State <> ConnectionState.Open Then
                ' Opens the shared connection only when it is not already open, so repeated calls
                ' reuse it.
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' Set before any query so the Finally block reports success unless the Catch resets it
            ' to 0.
            TuttoOK = 1

            ' A positive IDOrario selects by IDProv; zero or a negative value falls back to
            ' ID_PivotPrenotazione.
            If IDOrario > 0 Then
                sWhere = " And IDProv=" & Num_SqlQ(IDOrario)
            Else
                sWhere = " And ID_PivotPrenotazione=" & Num_SqlQ(IDPivot)
            End If

            ' Only agenda rows with Sostituto=0 match. All four queries reuse the same sWhere
            ' filter, so every agenda table is searched for the same IDProv or
            ' ID_PivotPrenotazione.
            SQLQuery = "Select Anagrafica_Istruttori.Codice_Istruttore, Anagrafica_Istruttori.Web_User, Anagrafica_Istruttori.Web_Pwd " _
                       & " FROM Anagrafica_Istruttori INNER JOIN Agenda_Istruttore On " _
                       & "Anagrafica_Istruttori.Codice_Istruttore=Agenda_Istruttore.Codice_Istruttore " _
                       & " WHERE Agenda_Istruttore.Codice2=" & CChrQ(Attivita) _
                       & " And Agenda_Istruttore.Data_Appuntamento=" & Data_SqlQ(DataPren) _
                       & sWhere _
                       & " And Agenda_Istruttore.Sostituto=0"
            dbLoc = GetReaderFromSQL(SQLQuery, Nothing, 30)

            ' With no rows the loop is skipped and nothing is sent for this table.
            If dbLoc.HasRows Then
                Do While dbLoc.Read()
                    myValue = dbLoc("Web_User")
                    ' Both Nullo_Vuoto checks must come back False for the row to be used. With
                    ' Boolean results, Not stores True as -1 and False as 0 in nretVal, and And
                    ' keeps -1 only when both are -1. For example, -1 And 0 gives 0 and the row is
                    ' skipped.
                    nretVal = Not Nullo_Vuoto(myValue)
                    myValue = dbLoc("Web_Pwd")
                    nretVal = nretVal And Not Nullo_Vuoto(myValue)
                    If nretVal <> 0 Then
                        myCod = dbLoc("Codice_Istruttore")
                        ' The message passes through sMsg and is copied back afterwards. Whatever
                        ' Invia_Push leaves in it becomes the text for the next recipient and the
                        ' value the caller gets back.
                        sMsg = Testo_Messaggio
                        Ritorno = Invia_Push(myCod, sMsg)
                        Testo_Messaggio = sMsg
                    End If
                Loop
            End If
            ' Closed before dbLoc is reassigned to the next query's reader.
            dbLoc.Close()

            ' Same pass against Agenda_Medico, keyed on Codice_Medico.
            SQLQuery = "Select Anagrafica_Medici.Codice_Medico, Anagrafica_Medici.Web_User, Anagrafica_Medici.Web_Pwd " _
                       & " FROM Anagrafica_Medici INNER JOIN Agenda_Medico On " _
                       & "Anagrafica_Medici.Codice_Medico=Agenda_Medico.Codice_Medico " _
                       & " WHERE Agenda_Medico.Codice2=" & CChrQ(Attivita) _
                       & " And Agenda_Medico.Data_Appuntamento=" & Data_SqlQ(DataPren) _
                       & sWhere _
                       & " And Agenda_Medico.Sostituto=0"
            dbLoc = GetReaderFromSQL(SQLQuery, Nothing, 30)

            If dbLoc.HasRows Then
                Do While dbLoc.Read()
                    myValue = dbLoc("Web_User")
                    nretVal = Not Nullo_Vuoto(myValue)
                    myValue = dbLoc("Web_Pwd")
                    nretVal = nretVal And Not Nullo_Vuoto(myValue)
                    If nretVal <> 0 Then
                        myCod = dbLoc("Codice_Medico")
                        sMsg = Testo_Messaggio
                        Ritorno = Invia_Push(myCod, sMsg)
                        Testo_Messaggio = sMsg
                    End If
                Loop
            End If
            dbLoc.Close()

            ' Same pass against Agenda_Fisioterapista, keyed on Codice_Fisioterapista.
            SQLQuery = "Select Anagrafica_Fisioterapisti.Codice_Fisioterapista, Anagrafica_Fisioterapisti.Web_User, Anagrafica_Fisioterapisti.Web_Pwd " _
                       & " FROM Anagrafica_Fisioterapisti INNER JOIN Agenda_Fisioterapista On " _
                       & "Anagrafica_Fisioterapisti.Codice_Fisioterapista=Agenda_Fisioterapista.Codice_Fisioterapista " _
                       & " WHERE Agenda_Fisioterapista.Codice2=" & CChrQ(Attivita) _
                       & " And Agenda_Fisioterapista.Data_Appuntamento=" & Data_SqlQ(DataPren) _
                       & sWhere _
                       & " And Agenda_Fisioterapista.Sostituto=0"
            dbLoc = GetReaderFromSQL(SQLQuery, Nothing, 30)

            If dbLoc.HasRows Then
                Do While dbLoc.Read()
                    myValue = dbLoc("Web_User")
                    nretVal = Not Nullo_Vuoto(myValue)
                    myValue = dbLoc("Web_Pwd")
                    nretVal = nretVal And Not Nullo_Vuoto(myValue)
                    If nretVal <> 0 Then
                        myCod = dbLoc("Codice_Fisioterapista")
                        sMsg = Testo_Messaggio
                        Ritorno = Invia_Push(myCod, sMsg)
                        Testo_Messaggio = sMsg
                    End If
                Loop
            End If
            dbLoc.Close()

            ' Last pass, against Agenda_Estetista; its reader is closed before a normal return.
            SQLQuery = "Select Anagrafica_Estetisti.Codice_Estetista, Anagrafica_Estetisti.Web_User, Anagrafica_Estetisti.Web_Pwd " _
                       & " FROM Anagrafica_Estetisti INNER JOIN Agenda_Estetista On " _
                       & "Anagrafica_Estetisti.Codice_Estetista=Agenda_Estetista.Codice_Estetista " _
                       & " WHERE Agenda_Estetista.Codice2=" & CChrQ(Attivita) _
                       & " And Agenda_Estetista.Data_Appuntamento=" & Data_SqlQ(DataPren) _
                       & sWhere _
                       & " And Agenda_Estetista.Sostituto=0"
            dbLoc = GetReaderFromSQL(SQLQuery, Nothing, 30)

            If dbLoc.HasRows Then
                Do While dbLoc.Read()
                    myValue = dbLoc("Web_User")
                    nretVal = Not Nullo_Vuoto(myValue)
                    myValue = dbLoc("Web_Pwd")
                    nretVal = nretVal And Not Nullo_Vuoto(myValue)
                    If nretVal <> 0 Then
                        myCod = dbLoc("Codice_Estetista")
                        sMsg = Testo_Messaggio
                        Ritorno = Invia_Push(myCod, sMsg)
                        Testo_Messaggio = sMsg
                    End If
                Loop
            End If
            dbLoc.Close()


        Catch ex As Exception
            'ritorna errore
            TuttoOK = 0

            ' The log line combines the function name, Err.Number and the exception message.
            ' MsgErrore is not local, so the message stays available after the function returns.
            MsgErrore = ex.Message.ToString
            sMsg = "Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore
            WriteLog(sMsg)

        Finally
            ' Setting the return value in Finally makes it apply on both the success path and the
            ' error path.
            Invia_Push_Personale = TuttoOK
            dbLoc = Nothing

        End Try

    End Function


#End Region



End Class
