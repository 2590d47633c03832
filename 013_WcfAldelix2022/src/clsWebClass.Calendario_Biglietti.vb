' Builds an XML calendar string saying, day by day, whether at least one ticket can be issued
' around a requested month. It first reads a day limit from the settings table, expires stale cart
' rows, and then walks a date range one day at a time. For each day it reads the active tickets
' and applies their Tipo_Gestione time-window rules until one ticket qualifies. The shared
' connection cnGlob is opened on entry and closed in Finally, and TuttoOK and MsgErrore carry the
' outcome into the closing ESITO and ERRMSG elements.
Imports System.Data.SqlClient
Imports MimeKit
Imports System.Web.Script.Serialization

Partial Public Class clsWebClass


    ''' <summary>
    ''' Mese and Anno arrive as strings and are converted with CShort, so non-numeric input raises
    ''' an exception and is reported through the Catch block. The result is a CALENDARIO element
    ''' holding one GIORNO per processed day, followed by ESITO and ERRMSG.
    ''' </summary>
    Public Function Calendario_Biglietti(ByRef Mese As String, ByRef Anno As String) As String
        Dim Funzione As String = "Calendario_Biglietti"
        Dim Risposta As String

        ID_Sessione = Genera_Random()
        Dim SessioneID As String = " ID_Sessione=" & ID_Sessione


        Dim dtrLeggo As SqlDataReader
        Dim dtrLeggoBiglietti As SqlDataReader

        Risposta = "<CALENDARIO>"
        Try
            ' Reuses the shared connection if it is already open; otherwise it sets the connection
            ' string and opens it, and Finally closes it again.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' Today's date, the current time and today's weekday are taken once, and every day in
            ' the loop is checked against them: time-window rules always use the current clock,
            ' not the day being listed.
            Dim WW_Data_Daily As String = Format(Today(), "dd/MM/yyyy")
            Dim WW_Ora_Daily As String = Format(Now(), "HH:mm")
            ' With FirstDayOfWeek.Monday, Weekday returns 1 for Monday through 7 for Sunday, the
            ' numbering compared with DDSettimana below.
            Dim WW_Giorno As Integer = Weekday(WW_Data_Daily, FirstDayOfWeek.Monday)

            Dim WW_FestivoOggi As Integer

            WW_FestivoOggi = Giorno_Festivo(3, WW_Data_Daily, "", "", 0, 0)

            Dim strSQL As String
            Dim DaElaborare As Object

            ' The success flag is reset before any work, so a stale error from an earlier call
            ' does not reach ESITO.
            modCommonFun.TuttoOK = 1
            modCommonFun.MsgErrore = Nothing

            Dim WW_FestivoDomani As Integer

            Dim WW_DomaniData_Daily As Object
            Dim WW_DomaniGiorno As Integer

            Dim WW_Disponibilita As Int16

            Dim WW_Codice_Biglietto As String
            Dim WW_Tipo_Gestione As Integer
            Dim WW_Emissione_Da As Object
            Dim WW_Emissione_A As Object

            Dim wwDati As Object
            Dim wwGiorni As Integer

            Dim WW_FasceOrarieSpecifiche As Integer

            DaElaborare = 0

            strSQL = "SELECT Biglietti_Giorni " _
                    & " FROM Impostazioni_Funzionamento"
            ' Only the first row of Impostazioni_Funzionamento is used; if the table is empty,
            ' DaElaborare stays 0 and the range is not capped.
            dtrLeggo = GetReaderFromSQL(strSQL, Nothing, 30)

            If dtrLeggo.HasRows = True Then
                While dtrLeggo.Read
                    DaElaborare = dtrLeggo("Biglietti_Giorni")
                    Exit While
                End While
            End If

            dtrLeggo.Close()

            'Variabile di risposta


            If Nullo_Vuoto(Anno) Or Nullo_Vuoto(Mese) Then
                ' With an empty month or year, the calendar gets no GIORNO elements; the Finally
                ' block still runs.
                Return Risposta
            End If

            Dim WW_Data_Da As Object
            Dim WW_Data_A As Object
            ' Picks the last day of the month: February has 29 days when Anno is divisible by 4,
            ' months 4, 6, 9 and 11 have 30, and any other value has 31.
            Select Case CShort(Mese)
                Case 2
                    If CShort(Anno) Mod 4 = 0 Then
                        WW_Data_Da = CDate("01/02/" & Anno)
                        WW_Data_A = CDate("29/02/" & Anno)
                    Else
                        WW_Data_Da = CDate("01/02/" & Anno)
                        WW_Data_A = CDate("28/02/" & Anno)
                    End If
                Case 4, 6, 9, 11
                    WW_Data_Da = CDate("01/" & Mese & "/" & Anno)
                    WW_Data_A = CDate("30/" & Mese & "/" & Anno)
                Case Else
                    WW_Data_Da = CDate("01/" & Mese & "/" & Anno)
                    WW_Data_A = CDate("31/" & Mese & "/" & Anno)
            End Select

            ' The range is widened by 10 days on each side, so for Mese 4 it runs from 22/03 to
            ' 10/05 and covers the days a month grid shows from the neighbouring months.
            WW_Data_Da = DateAdd(DateInterval.Day, -10, CDate(WW_Data_Da))
            WW_Data_A = DateAdd(DateInterval.Day, 10, CDate(WW_Data_A))

            ' A positive Biglietti_Giorni caps the end at today plus that many days; for example,
            ' with 30 and the month end still further away, the loop stops 30 days from today. The
            ' start is not moved, so past days are listed too.
            If DaElaborare > 0 Then
                wwDati = DateAdd(DateInterval.Day, CDbl(DaElaborare), CDate(WW_Data_Daily))
                If CDate(wwDati) > CDate(WW_Data_A) Then
                    wwDati = WW_Data_A
                End If
            Else
                wwDati = WW_Data_A
            End If

            WW_DomaniData_Daily = Format(CDate(WW_Data_Da), "dd/MM/yyyy")

            ' Before availability is computed, cart rows still at Stato 1 whose sale date and time
            ' are more than 15 minutes old are moved to Stato 3.
            strSQL = "UPDATE Bigliettazione_Carrello " _
                   & " SET Stato=3 " _
                   & " WHERE Stato=1 AND DATEADD(minute,15,Data_Vendita + ' ' + Ora_Vendita)<GETDATE()"

            RunCommandFromSQL(strSQL, Nothing, 30)

            ' The loop is inclusive of wwDati; each pass writes exactly one GIORNO and then moves
            ' one day forward.
            Do Until CDate(WW_DomaniData_Daily) > CDate(wwDati)

                WW_DomaniGiorno = Weekday(CDate(WW_DomaniData_Daily), FirstDayOfWeek.Monday)

                ' The holiday check for the listed day decides whether DDSettimana 8 rows are also
                ' accepted in the Tipo=2 check further down.
                WW_FestivoDomani = Giorno_Festivo(3, WW_DomaniData_Daily, "", "", 0, 0)

                WW_Disponibilita = 0

                ' Selects the tickets flagged EasyT that are either always valid (Validita 1) or
                ' valid on the listed day (Validita 2 with Valido_Da on or before it and Valido_A
                ' empty or on or after it).
                strSQL = "SELECT Anagrafica_Biglietti.Codice_Biglietto, " _
                        & "Anagrafica_Biglietti.Descrizione, " _
                        & "Anagrafica_Biglietti.Descrizione_E, " _
                        & "Anagrafica_Strutture.Max_Biglietti, " _
                        & "Anagrafica_Biglietti.Tipo_Gestione, " _
                        & "Anagrafica_Biglietti.Importo, " _
                        & "Anagrafica_Biglietti.Emissione_Da, " _
                        & "Anagrafica_Biglietti.Emissione_A, " _
                        & "Anagrafica_Biglietti.MaxClienti, " _
                        & "Anagrafica_Biglietti.Fascia_Ingresso " _
                        & " FROM Anagrafica_Biglietti INNER JOIN Anagrafica_Strutture On Anagrafica_Biglietti.Codice_Struttura=Anagrafica_Strutture.Codice_Struttura " _
                        & " WHERE Anagrafica_Biglietti.EasyT<>0 And ((Anagrafica_Biglietti.Validita=1) Or (Anagrafica_Biglietti.Validita=2 And Anagrafica_Biglietti.Valido_Da<=" & Data_SqlQ(WW_DomaniData_Daily) & " And (Anagrafica_Biglietti.Valido_A Is Null Or Anagrafica_Biglietti.Valido_A>=" & Data_SqlQ(WW_DomaniData_Daily) & ")))"

                dtrLeggoBiglietti = GetReaderFromSQL(strSQL, Nothing, 30)

                If dtrLeggoBiglietti.HasRows Then

                    While dtrLeggoBiglietti.Read

                        WW_Codice_Biglietto = dtrLeggoBiglietti("Codice_Biglietto")

                        WW_Tipo_Gestione = dtrLeggoBiglietti("Tipo_Gestione")
                        ' Emission limits are reduced to HH:mm text so they can be compared as
                        ' times of day with the current time.
                        WW_Emissione_Da = Format(dtrLeggoBiglietti("Emissione_Da"), "HH:mm")
                        WW_Emissione_A = Format(dtrLeggoBiglietti("Emissione_A"), "HH:mm")

                        WW_FasceOrarieSpecifiche = 0

                        ' WW_FasceOrarieSpecifiche becomes 1 when a ticket is blocked; any
                        ' Tipo_Gestione other than 1 or 2 leaves it at 0, so such a ticket makes
                        ' the day available at once.
                        Select Case WW_Tipo_Gestione

                            Case 1
                                ' Type 1 is blocked when the current time is before Emission_Da or
                                ' after Emission_A; both limits count as allowed.
                                If CDate(WW_Ora_Daily) < CDate(WW_Emissione_Da) Or CDate(WW_Ora_Daily) > CDate(WW_Emissione_A) Then
                                    WW_FasceOrarieSpecifiche = 1
                                End If

                            Case 2
                                Dim dtrFasce As SqlDataReader

                                wwGiorni = 0
                                ' Type 2 first needs a Tipo=1 time band for today's weekday that
                                ' contains the current time; when today is a holiday, a
                                ' DDSettimana 8 band may satisfy it instead.
                                strSQL = "SELECT TOP 1 Anagrafica_Biglietti.Codice_Biglietto, Biglietti_FasceOrarie.Importo " _
                                            & " FROM Anagrafica_Biglietti INNER JOIN Biglietti_FasceOrarie ON Anagrafica_Biglietti.Codice_Biglietto=Biglietti_FasceOrarie.Codice_Biglietto " _
                                            & " WHERE Anagrafica_Biglietti.Codice_Biglietto = " & CChrQ(WW_Codice_Biglietto) & " AND Biglietti_FasceOrarie.Tipo=1 AND Biglietti_FasceOrarie.DDSettimana=" & Num_SqlQ(WW_Giorno) & " AND (Biglietti_FasceOrarie.Emissione_Da<=" & Ora_SqlQ(WW_Ora_Daily) & " AND Biglietti_FasceOrarie.Emissione_A>=" & Ora_SqlQ(WW_Ora_Daily) & ")"
                                dtrFasce = GetReaderFromSQL(strSQL, Nothing, 30)
                                If dtrFasce.HasRows = True Then
                                    wwGiorni = 1
                                End If
                                dtrFasce.Close()

                                If WW_FestivoOggi <> 0 Then
                                    strSQL = "SELECT TOP 1 Anagrafica_Biglietti.Codice_Biglietto, Biglietti_FasceOrarie.Importo " _
                                                & " FROM Anagrafica_Biglietti INNER JOIN Biglietti_FasceOrarie ON Anagrafica_Biglietti.Codice_Biglietto=Biglietti_FasceOrarie.Codice_Biglietto " _
                                                & " WHERE Anagrafica_Biglietti.Codice_Biglietto = " & CChrQ(WW_Codice_Biglietto) & " AND Biglietti_FasceOrarie.Tipo=1 AND Biglietti_FasceOrarie.DDSettimana=8 AND (Biglietti_FasceOrarie.Emissione_Da<=" & Ora_SqlQ(WW_Ora_Daily) & " AND Biglietti_FasceOrarie.Emissione_A>=" & Ora_SqlQ(WW_Ora_Daily) & ")"
                                    dtrFasce = GetReaderFromSQL(strSQL, Nothing, 30)
                                    If dtrFasce.HasRows = True Then
                                        wwGiorni = 1
                                    End If
                                    dtrFasce.Close()
                                End If

                                If wwGiorni = 0 Then
                                    WW_FasceOrarieSpecifiche = 1
                                End If


                                ' Only when the current-time check passed is the listed day itself
                                ' checked. It needs any Tipo=2 row for that day's weekday, or a
                                ' DDSettimana 8 row when the listed day is a holiday.
                                If WW_FasceOrarieSpecifiche = 0 Then
                                    wwGiorni = 0

                                    strSQL = "SELECT TOP 1 Codice_Biglietto " _
                                            & " FROM Biglietti_FasceOrarie " _
                                            & " WHERE Codice_Biglietto = " & CChrQ(WW_Codice_Biglietto) & " AND Tipo=2 AND DDSettimana=" & Num_SqlQ(WW_DomaniGiorno)
                                    dtrFasce = GetReaderFromSQL(strSQL, Nothing, 30)

                                    If dtrFasce.HasRows = True Then
                                        wwGiorni = 1
                                    End If

                                    dtrFasce.Close()

                                    If WW_FestivoDomani <> 0 Then
                                        strSQL = "SELECT TOP 1 Codice_Biglietto " _
                                                & " FROM Biglietti_FasceOrarie " _
                                                & " WHERE Codice_Biglietto = " & CChrQ(WW_Codice_Biglietto) & " AND Tipo=2 AND DDSettimana=8"
                                        dtrFasce = GetReaderFromSQL(strSQL, Nothing, 30)

                                        If dtrFasce.HasRows = True Then
                                            wwGiorni = 1
                                        End If

                                        dtrFasce.Close()
                                    End If

                                    If wwGiorni = 0 Then
                                        WW_FasceOrarieSpecifiche = 1
                                    End If

                                End If

                        End Select

                        ' One qualifying ticket is enough: the day is marked available and the
                        ' remaining tickets are not read.
                        If WW_FasceOrarieSpecifiche = 0 Then
                            WW_Disponibilita = 1
                            Exit While
                        End If

                    End While

                End If

                dtrLeggoBiglietti.Close()

                ' DATA is written from the loop variable. It is dd/MM/yyyy text on the first pass
                ' and a Date value after DateAdd on later passes.
                Risposta = Risposta & "<GIORNO>"
                Risposta = Risposta & "<DATA>" & WW_DomaniData_Daily & "</DATA>"
                Risposta = Risposta & "<DISP>" & BW_CStr(WW_Disponibilita) & "</DISP>"
                Risposta = Risposta & "</GIORNO>"

                WW_DomaniData_Daily = DateAdd(DateInterval.Day, 1, CDate(WW_DomaniData_Daily))

            Loop

        Catch ex As Exception
            ' Errors are logged together with the function name, and the loop stops. The GIORNO
            ' elements already built stay in the response, followed by the error outcome.
            TuttoOK = False
            MsgErrore = ex.Message.ToString

            Dim wwMsg As String

            wwMsg = "Funzione: " & Funzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore
            WriteLog(wwMsg)
        Finally

            'Salvo quanto è avvenuto
            Risposta = Risposta & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            ' The message is wrapped in CDATA so that characters such as < or & in an exception
            ' text do not break the XML.
            Risposta = Risposta & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"

            Risposta = Risposta & "</CALENDARIO>"

            Calendario_Biglietti = Risposta

            '---------------------------------------------------------------------

            dtrLeggo = Nothing
            dtrLeggoBiglietti = Nothing

            ' The shared connection is closed on every exit path, so the next call to a method of
            ' the class opens it again.
            If cnGlob.State = ConnectionState.Open Then
                cnGlob.Close()
            End If

        End Try

    End Function

End Class
