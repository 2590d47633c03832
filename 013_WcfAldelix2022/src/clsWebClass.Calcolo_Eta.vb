' Provides two private date helpers for the shared class. One turns a birth date into completed
' years. The other tells whether a date is closed or blocked for booking by looking it up in
' holiday, excluded-period and non-bookable-period tables. On an exception both clear TuttoOK,
' store the message in MsgErrore, write a log line and return 0, so a 0 result alone does not show
' whether the lookup succeeded. Giorno_Festivo reuses the shared connection cnGlob and opens it
' with strConnection only when it is not already open.
Imports System.Web
Imports System.Web.Configuration
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Security.Cryptography
Imports System.Web.Security
Imports System.Data.SqlClient
Imports MimeKit
Imports MailKit.Security
Imports MailKit.Net.Smtp

Partial Public Class clsWebClass

#Region "Private functions"

	''' <summary>
	''' Returns whole years between Datarif and today only when op is 8. Any other op leaves the
	''' Integer result at its default of 0, and so does an empty Datarif.
	''' </summary>
	Private Function Calcolo_Eta(ByRef op As Object, ByRef Datarif As Object) As Integer
		Dim FTN As String = "Calcolo_Eta"
		Try
			' Today's date, which has no time part.
			Dim dtDataOdierna As Date = Today
			Dim mesi As Integer
			Dim Anni As Integer

			If Nullo_Vuoto(Datarif) Then
				Calcolo_Eta = 0
				Exit Function
			End If

			If op = 8 Then
				' DateDiff counts month boundaries crossed and ignores the day of the month: born
				' 20/03/1950, today 01/03/2020 gives 840 months, so one is taken off for 69 years.
				mesi = DateDiff(DateInterval.Month, CDate(Datarif), dtDataOdierna)
				If dtDataOdierna.Day < CDate(Datarif).Day Then mesi = mesi - 1
				' A birth date in the future, or within the current month, gives zero or negative
				' months and returns 0 rather than a negative age.
				If mesi > 0 Then

					' Int floors the quotient: 839 months gives 69.9, so 69 years.
					Anni = Int(mesi / 12)

					If Anni > 0 Then
						Calcolo_Eta = Anni
					Else
						Calcolo_Eta = 0
					End If


				Else
					Calcolo_Eta = 0
				End If

			End If

		Catch ex As Exception
			TuttoOK = False
			MsgErrore = ex.Message.ToString
			Dim sTmp As String = "Funzione: " & FTN & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore
			WriteLog(sTmp)

			Calcolo_Eta = 0
		End Try

	End Function

    ''' <summary>
    ''' Returns 1 when CampoData is blocked for the chosen op and 0 otherwise. CalId holds that flag
    ''' and is set to 1 only by a query that finds a row.
    ''' </summary>
    Private Function Giorno_Festivo(ByRef op As Object, ByRef CampoData As Object, ByRef Attivita As Object, ByRef CampoOra As Object, ByRef ID_Corso As Object, ByRef ID_Servizio As Object) As Int16
        Dim FTN As String = "Giorno_Festivo"
        Dim TMP_sqlstring As Object
        Dim ODC_Area As Object
        Dim SQLString As String
        Dim CalId As Int16
        Dim GSettimana As Int16

        Dim r As SqlDataReader

        Try
            CalId = 0

            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            Select Case op

                ' Ops 0 and 1 first look for a holiday with the club closed (Club_Open=0), then
                ' for an excluded period whose start and end dates both count as inside.
                Case 0, 1

                    SQLString = "SELECT TOP 1 ID_Festivita " & _
                                " FROM Tabella_Festivi " & _
                                " WHERE ID_Festivita=" & Data_SqlQ(CampoData) & " AND Club_Open=0"


                    r = GetReaderFromSQL(SQLString, Nothing, 30)

                    If r.HasRows Then


                        ' Only whether a row exists matters, so the loop sets the flag on the
                        ' first row and leaves.
                        While r.Read
                            CalId = 1

                            Exit While
                        End While


                    End If


                    r.Close()

                    If CalId <> True Then

                        SQLString = "SELECT TOP 1 ID_Periodo " & _
                                    " FROM Periodi_Esclusi " & _
                                    " WHERE Inizio_Periodo<=" & Data_SqlQ(CampoData) & " AND Fine_Periodo>=" & Data_SqlQ(CampoData)

                        r = GetReaderFromSQL(SQLString, Nothing, 30)

                        If r.HasRows Then


                            While r.Read
                                CalId = 1

                                Exit While
                            End While


                        End If


                        r.Close()

                    End If

                ' Op 2 matches only holidays on which the club stays open, and op 3 matches any
                ' holiday. Other op values run no query and return 0.
                Case 2

                    SQLString = "SELECT TOP 1 ID_Festivita " & _
                                " FROM Tabella_Festivi " & _
                                " WHERE ID_Festivita=" & Data_SqlQ(CampoData) & " AND Club_Open<>0"


                    r = GetReaderFromSQL(SQLString, Nothing, 30)

                    If r.HasRows Then


                        While r.Read
                            CalId = 1

                            Exit While
                        End While


                    End If


                    r.Close()
                Case 3
                    SQLString = "SELECT TOP 1 ID_Festivita " & _
                                " FROM Tabella_Festivi " & _
                                " WHERE ID_Festivita=" & Data_SqlQ(CampoData)


                    r = GetReaderFromSQL(SQLString, Nothing, 30)

                    If r.HasRows Then


                        While r.Read
                            CalId = 1

                            Exit While
                        End While


                    End If


                    r.Close()

                Case Else

            End Select

            ' Op 1 adds a finer check only when the date is not already blocked; False compares as
            ' 0 here.
            If op = 1 And CalId = False Then

                ' With Monday first, Weekday gives 1 for Monday through 7 for Sunday, matching
                ' GiornoSettimana, where 0 means every day.
                GSettimana = Weekday(CampoData, FirstDayOfWeek.Monday)
                ' A row applies when its Codice is the activity, '00000', or the activity's area
                ' code. Without an area code, only the first two are tried.
                ODC_Area = DLookUpQ("Codice_Area", "Q_Attivita_Aree", "Attivita=" & CChrQ(Attivita))
                If Nullo_Vuoto(ODC_Area) Then
                    TMP_sqlstring = "(Codice=" & CChrQ(Attivita) & " OR Codice='00000')"
                Else
                    TMP_sqlstring = "(Codice=" & CChrQ(Attivita) & " OR Codice='00000' OR Codice=" & CChrQ(ODC_Area) & ")"
                End If

                ' Zero in ID_Corso or ID_Servizio matches any course or service. The time test is
                ' half-open: a period from 09:00 to 12:00 blocks 11:59 but not 12:00.
                SQLString = "SELECT TOP 1 ID, Motivo " & _
                            " FROM Periodi_NonPrenotabili " & _
                            " WHERE " & TMP_sqlstring & _
                            " AND (GiornoSettimana=0 OR GiornoSettimana=" & GSettimana & ")" & _
                            " AND Data_Inizio<=" & Data_SqlQ(CampoData) & _
                            " AND Data_Fine>=" & Data_SqlQ(CampoData) & _
                            " AND Ora_Inizio<=" & Ora_SqlQ(CampoOra) & _
                            " AND Ora_Fine>" & Ora_SqlQ(CampoOra) & _
                            " AND (ID_Corso=0 OR ID_Corso=" & Num_SqlQ(ID_Corso) & ")" & _
                            " AND (ID_Servizio=0 OR ID_Servizio=" & Num_SqlQ(ID_Servizio) & ")"

                r = GetReaderFromSQL(SQLString, Nothing, 30)

                If r.HasRows Then


                    While r.Read
                        CalId = 1

                        Exit While
                    End While


                End If


                r.Close()

            End If

            Giorno_Festivo = CalId

        Catch ex As Exception
            TuttoOK = False
            MsgErrore = ex.Message.ToString
            Dim sTmp As String = "Funzione: " & FTN & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore
            WriteLog(sTmp)

            Giorno_Festivo = 0
        Finally
            r = Nothing
        End Try

    End Function

#End Region

End Class
