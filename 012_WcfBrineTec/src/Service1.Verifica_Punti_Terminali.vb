Imports System.Data.SqlClient
Imports System.Web.Script.Serialization

Partial Public Class Service1
    Implements IService1

    ''' <summary>
    ''' Connection whose connection string and state Check_Connection reports.
    ''' </summary>
    Dim dbConnection As System.Data.SqlClient.SqlConnection
    ''' <summary>
    ''' Read by Ora_SqlG: the value "7" selects the 1900-1-1 base day for time literals, and any
    ''' other value, Nothing included, selects 1899-12-30.
    ''' </summary>
    Dim Versione_Aldelix As String

    ''' <summary>
    ''' Works out the points to charge a member at the terminal with address Indirizzo, trying three
    ''' kinds of Tipo 1 rule in order until one applies: rules tied to an entry terminal, then rules
    ''' needing a qualifying booking, then plain rules. A non-zero Punti_NoScalare can then waive
    ''' the charge inside a grace period. On an exception the error is appended to sError_Glo and
    ''' the result stays 0.
    ''' </summary>
    Private Function Verifica_Punti_Terminali(ByVal Indirizzo, ByVal Cliente) As Long

        Try

            Dim rs As SqlDataReader
            Dim rs2 As SqlDataReader

            Dim Giorno As Object
            Dim Giorno_Festivo_Uso As Object
            Dim Fasce_Orarie_Ingressi_Internet As Object

            Dim Trovato As Object
            Dim Punti As Object
            Dim Valore_Prenotazioni As Object

            Dim Ora_Presenza_Cl As Object

            Dim Codice_Struttura As Object
            Dim Punti_No_Scalare As Object

            Dim ID_Terminale_Entrata As Integer

            ' With Monday as the first day, Monday gives 1 and Sunday gives 7, which must match
            ' the numbering stored in DDSettimana.
            Giorno = Weekday(Today(), FirstDayOfWeek.Monday)
            Giorno_Festivo_Uso = Giorno_Festivo(0, Today(), Nothing, Nothing)
            ' This value is the time of day used for the time-band checks and for the grace-period
            ' test at the end.
            Fasce_Orarie_Ingressi_Internet = TimeBW()

            Trovato = 0
            Punti = 0
            Valore_Prenotazioni = 0

            Punti_No_Scalare = 0

            ID_Terminale_Entrata = 0

            ' Every rule query shares these filters: this terminal, today's weekday, a band
            ' containing the current time, and a validity range covering today. The newest
            ' Data_Validita comes first, so the most recent matching rule is tried first.
            SQL = "SELECT Dettaglio_Terminali_Punti.Punti, Dettaglio_Terminali_Punti.ID_Terminale_Entrata, Dettaglio_Terminali_Punti.Punti_NoScalare " _
                & " FROM Dettaglio_Terminali_Punti INNER JOIN Dettaglio_Terminali ON Dettaglio_Terminali_Punti.ID_Terminale=Dettaglio_Terminali.ID " _
                & " WHERE Dettaglio_Terminali_Punti.Tipo=1 AND Dettaglio_Terminali.Indirizzo=" & Num_SqlQ(Indirizzo) _
                & " AND Dettaglio_Terminali_Punti.DDSettimana=" & Num_SqlQ(Giorno) _
                & " AND Dettaglio_Terminali_Punti.Fascia_Ini<=" & Ora_SqlG(Fasce_Orarie_Ingressi_Internet) _
                & " AND Dettaglio_Terminali_Punti.Fascia_Fin>=" & Ora_SqlG(Fasce_Orarie_Ingressi_Internet) _
                & " AND Dettaglio_Terminali_Punti.ID_Terminale_Entrata>0" _
                & " AND Dettaglio_Terminali_Punti.Data_Validita<=" & Data_SqlQ(Today()) _
                & " AND (Dettaglio_Terminali_Punti.Fine_Validita Is Null OR Dettaglio_Terminali_Punti.Fine_Validita>=" & Data_SqlQ(Today()) & ") " _
                & " ORDER BY Dettaglio_Terminali_Punti.Data_Validita DESC "
            rs = GetReaderFromSQL(SQL, 30)
            If rs.HasRows Then
                ' Once Trovato is 1, the next check ends the loop without running the body, so
                ' Punti and Punti_No_Scalare keep the values of the rule that matched.
                Do While rs.Read() = True And Trovato = 0

                    ID_Terminale_Entrata = rs.Item("ID_Terminale_Entrata")
                    Punti_No_Scalare = rs.Item("Punti_NoScalare")

                    ' Takes only the member's latest presence today on the rule's entry terminal,
                    ' found by its ID, not by the address being checked.
                    SQL = "SELECT TOP 1 Dettaglio_Terminali.Codice_Struttura, Log_Terminali_Presenze.Ora_Presenza " _
                        & " FROM Dettaglio_Terminali INNER JOIN Log_Terminali_Presenze ON Dettaglio_Terminali.Indirizzo=Log_Terminali_Presenze.IndTerminale " _
                        & " WHERE Log_Terminali_Presenze.Codice_Cliente=" & CChrQ(Cliente) & " AND Dettaglio_Terminali.ID=" & Num_SqlQ(ID_Terminale_Entrata) _
                        & " AND Log_Terminali_Presenze.Data_Presenza=" & Data_SqlQ(Today()) _
                        & " ORDER BY Log_Terminali_Presenze.Ora_Presenza DESC"
                    rs2 = GetReaderFromSQL(SQL, 30)
                    If rs2.HasRows Then
                        Do While rs2.Read() = True
                            ' The rule applies only if a log row with Op=1004 and positive points
                            ' exists today for the same member and structure.
                            If DExistsQ("*", "Log_Punti_Clienti", "Op=1004 And Codice_Cliente=" & CChrQ(Cliente) _
                                        & " And Codice_Struttura=" & CChrQ(rs2.Item("Codice_Struttura")) _
                                        & " And Punti>0" _
                                        & " And Data_Log=" & Data_SqlQ(Today())) > 0 Then

                                ' Punti comes from the outer rule row, not from the presence row.
                                Punti = rs.Item("Punti")
                                Trovato = 1

                            End If
                        Loop
                    End If
                    rs2.Close()

                Loop
            End If
            rs.Close()

            'verifica biglietto chiuso
            If Trovato = 0 Then

                ' This rule kind has no entry terminal and needs a booking (Punti_Pren<>0), and
                ' TOP 1 keeps only the newest matching rule.
                SQL = "SELECT TOP 1 Dettaglio_Terminali_Punti.Punti, Dettaglio_Terminali_Punti.Punti_NoScalare " _
                    & " FROM Dettaglio_Terminali_Punti INNER JOIN Dettaglio_Terminali ON Dettaglio_Terminali_Punti.ID_Terminale=Dettaglio_Terminali.ID " _
                    & " WHERE Dettaglio_Terminali_Punti.Tipo=1 AND Dettaglio_Terminali.Indirizzo=" & Num_SqlQ(Indirizzo) _
                    & " AND Dettaglio_Terminali_Punti.DDSettimana=" & Num_SqlQ(Giorno) _
                    & " AND Dettaglio_Terminali_Punti.Fascia_Ini<=" & Ora_SqlG(Fasce_Orarie_Ingressi_Internet) _
                    & " AND Dettaglio_Terminali_Punti.Fascia_Fin>=" & Ora_SqlG(Fasce_Orarie_Ingressi_Internet) _
                    & " AND Dettaglio_Terminali_Punti.ID_Terminale_Entrata=0 AND Dettaglio_Terminali_Punti.Punti_Pren<>0" _
                    & " AND Dettaglio_Terminali_Punti.Data_Validita<=" & Data_SqlQ(Today()) _
                    & " AND (Dettaglio_Terminali_Punti.Fine_Validita Is Null OR Dettaglio_Terminali_Punti.Fine_Validita>=" & Data_SqlQ(Today()) & ") " _
                    & " ORDER BY Dettaglio_Terminali_Punti.Data_Validita DESC"
                rs = GetReaderFromSQL(SQL, 30)
                If rs.HasRows Then
                    Do While rs.Read() = True

                        ' Looks for any course, service or facility booking of the member today
                        ' that has already started (DaOre at or before now) and used points. One
                        ' such row is enough to apply the rule.
                        SQL = "SELECT Gestione_Prenotazioni_Corsi.Punti_Uti " _
                            & " FROM Gestione_Prenotazioni_Corsi INNER JOIN Orario_Istruttori_Corsi ON Gestione_Prenotazioni_Corsi.ID_Corso=Orario_Istruttori_Corsi.ID " _
                            & " WHERE Gestione_Prenotazioni_Corsi.Codice_Cliente=" & CChrQ(Cliente) _
                            & " AND Gestione_Prenotazioni_Corsi.Data_Prenotazione=" & Data_SqlQ(Today()) _
                            & " AND Orario_Istruttori_Corsi.DaOre<=" & Ora_SqlG(Fasce_Orarie_Ingressi_Internet) _
                            & " AND Gestione_Prenotazioni_Corsi.Punti_Uti>0 " _
                            & " UNION ALL SELECT Gestione_Prenotazioni_Servizi.Punti_Uti " _
                            & " FROM Gestione_Prenotazioni_Servizi INNER JOIN Orario_Servizi ON Gestione_Prenotazioni_Servizi.ID_Servizio=Orario_Servizi.ID " _
                            & " WHERE Gestione_Prenotazioni_Servizi.Codice_Cliente=" & CChrQ(Cliente) _
                            & " AND Gestione_Prenotazioni_Servizi.Data_Prenotazione=" & Data_SqlQ(Today()) _
                            & " AND Orario_Servizi.DaOre<=" & Ora_SqlG(Fasce_Orarie_Ingressi_Internet) _
                            & " AND Gestione_Prenotazioni_Servizi.Punti_Uti>0 " _
                            & " UNION ALL SELECT Booking_Clienti.Punti_Uti " _
                            & " FROM Booking_Clienti INNER JOIN Gestione_Prenotazioni ON Booking_Clienti.ID_PivotPrenotazione=Gestione_Prenotazioni.ID " _
                            & " WHERE Booking_Clienti.Codice_Cliente=" & CChrQ(Cliente) _
                            & " AND Gestione_Prenotazioni.Data_Prenotazione=" & Data_SqlQ(Today()) _
                            & " AND Gestione_Prenotazioni.DaOre<=" & Ora_SqlG(Fasce_Orarie_Ingressi_Internet) _
                            & " AND Booking_Clienti.Punti_Uti>0"
                        rs2 = GetReaderFromSQL(SQL, 30)
                        If rs2.HasRows Then
                            Do While rs2.Read() = True
                                ' Each booking row read assigns the same rule values, so several
                                ' matching bookings still give one result.
                                Punti = rs.Item("Punti")
                                Punti_No_Scalare = rs.Item("Punti_NoScalare")
                                Trovato = 1
                            Loop
                        End If
                        rs2.Close()

                    Loop
                End If
                rs.Close()

            End If

            If Trovato = 0 Then

                ' This is the fallback rule kind with no entry terminal and no booking needed, and
                ' it applies whenever a row matches.
                SQL = "SELECT TOP 1 Dettaglio_Terminali_Punti.Punti, Dettaglio_Terminali_Punti.Punti_NoScalare " _
                    & " FROM Dettaglio_Terminali_Punti INNER JOIN Dettaglio_Terminali ON Dettaglio_Terminali_Punti.ID_Terminale=Dettaglio_Terminali.ID " _
                    & " WHERE Dettaglio_Terminali_Punti.Tipo=1 AND Dettaglio_Terminali.Indirizzo=" & Num_SqlQ(Indirizzo) _
                    & " AND Dettaglio_Terminali_Punti.DDSettimana=" & Num_SqlQ(Giorno) _
                    & " AND Dettaglio_Terminali_Punti.Fascia_Ini<=" & Ora_SqlG(Fasce_Orarie_Ingressi_Internet) _
                    & " AND Dettaglio_Terminali_Punti.Fascia_Fin>=" & Ora_SqlG(Fasce_Orarie_Ingressi_Internet) _
                    & " AND Dettaglio_Terminali_Punti.ID_Terminale_Entrata=0 AND Dettaglio_Terminali_Punti.Punti_Pren=0" _
                    & " AND Dettaglio_Terminali_Punti.Data_Validita<=" & Data_SqlQ(Today()) _
                    & " AND (Dettaglio_Terminali_Punti.Fine_Validita Is Null OR Dettaglio_Terminali_Punti.Fine_Validita>=" & Data_SqlQ(Today()) & ") " _
                    & " ORDER BY Dettaglio_Terminali_Punti.Data_Validita DESC"
                rs = GetReaderFromSQL(SQL, 30)
                If rs.HasRows Then
                    Do While rs.Read() = True

                        ' TOP 1 gives at most one row, so this body runs at most once.
                        Punti = rs.Item("Punti")
                        Punti_No_Scalare = rs.Item("Punti_NoScalare")
                        Trovato = 1

                    Loop
                End If
                rs.Close()

            End If

            ' Punti_No_Scalare is a grace period in minutes, and zero or less skips the waiver
            ' check.
            If Trovato = 1 Then
                If Punti_No_Scalare > 0 Then

                    '---Verifica se è ancora in tempo per il bonus - dopo la data di uscita si resetta
                    SQL = "SELECT TOP 1 Dettaglio_Terminali.Codice_Struttura, Log_Terminali_Presenze.Ora_Presenza " _
                        & " FROM Dettaglio_Terminali INNER JOIN Log_Terminali_Presenze ON Dettaglio_Terminali.Indirizzo=Log_Terminali_Presenze.IndTerminale " _
                        & " WHERE Log_Terminali_Presenze.Codice_Cliente=" & CChrQ(Cliente) _
                        & " AND Dettaglio_Terminali.Indirizzo=" & Num_SqlQ(Indirizzo) _
                        & " AND Log_Terminali_Presenze.Data_Presenza=" & Data_SqlQ(Today()) _
                        & " ORDER BY Log_Terminali_Presenze.Ora_Presenza DESC"
                    ' Unlike the first stage, this looks up the latest presence by the terminal's
                    ' address Indirizzo.
                    rs = GetReaderFromSQL(SQL, 30)
                    If rs.HasRows Then
                        Do While rs.Read() = True

                            ' Finds the latest positive Op=1004 points log for that structure
                            ' today, at or before that presence time.
                            SQL = "SELECT TOP 1 Log_Punti_Clienti.Ora_Log " _
                                & " FROM Log_Punti_Clienti " _
                                & " WHERE Log_Punti_Clienti.Op=1004 AND Log_Punti_Clienti.Codice_Cliente=" & CChrQ(Cliente) _
                                & " AND Log_Punti_Clienti.Codice_Struttura=" & CChrQ(rs.Item("Codice_Struttura")) _
                                & " AND Log_Punti_Clienti.Punti>0" _
                                & " AND Log_Punti_Clienti.Data_Log=" & Data_SqlQ(Today()) _
                                & " AND Log_Punti_Clienti.Ora_Log<=" & Ora_SqlG(rs.Item("Ora_Presenza")) _
                                & " ORDER BY Log_Punti_Clienti.Ora_Log DESC"
                            rs2 = GetReaderFromSQL(SQL, 30)
                            If rs2.HasRows Then
                                Do While rs2.Read() = True

                                    ' Example: a log at 10:00 with a 30-minute grace gives 10:30.
                                    ' If the current time is 10:20, 10:30 is still later, so Punti
                                    ' becomes 0. At 10:45 the charge stands.
                                    If DateAddBW("n", Punti_No_Scalare, rs2.Item("Ora_Log")) >= Fasce_Orarie_Ingressi_Internet Then

                                        'bonus ancora valido
                                        Punti = 0
                                    End If

                                Loop
                            End If
                            rs2.Close()

                        Loop
                    End If
                    rs.Close()

                End If

            End If

            ' Assigned only after every stage has succeeded, so an exception above leaves the Long
            ' default of 0.
            Verifica_Punti_Terminali = Punti

            rs = Nothing
            rs2 = Nothing

        Catch ex As Exception
            ' Errors are appended to the shared sError_Glo instead of being thrown, so callers
            ' must check it.
            sError_Glo = sError_Glo & GetErrorLog(ex)
        End Try

    End Function

    ''' <summary>
    ''' Returns a diagnostic line with the application directory, the connection state and the
    ''' connection string without its password.
    ''' </summary>
    Public Function Check_Connection() As String Implements IService1.Check_Connection

        Try

            Dim Stringa_Connessione As New SqlConnectionStringBuilder(dbConnection.ConnectionString)
            ' Removing the Password key keeps the password out of the returned text.
            Stringa_Connessione.Remove("Password")

            Check_Connection = My.Application.Info.DirectoryPath.ToString & " Stato connessione: " & dbConnection.State & " - stringa connessione: " & Stringa_Connessione.ConnectionString

        Catch ex As Exception
            ' Unlike the other methods here, the error text is returned to the caller and is not
            ' added to sError_Glo.
            Check_Connection = GetErrorLog(ex)
        End Try

    End Function

    ''' <summary>
    ''' True for DBNull and for any value that is blank after trimming, so "   " counts as empty. On
    ''' an exception it returns False.
    ''' </summary>
    Private Function Nullo_Vuoto(ByVal NomeVar) As Boolean

        Try

            Nullo_Vuoto = False

            If IsDBNull(NomeVar) Then

                Nullo_Vuoto = True
                Exit Function

            End If

            ' Trim converts non-string values to text first, so numbers are judged by their text
            ' form.
            If Trim(NomeVar) = "" Then
                Nullo_Vuoto = True
            End If

        Catch ex As Exception
            sError_Glo = sError_Glo & GetErrorLog(ex)
        End Try

    End Function

    ''' <summary>
    ''' Builds an ODBC date escape literal for concatenation into SQL. Nothing or DBNull gives the
    ''' bare keyword Null, which makes an equality comparison match no rows.
    ''' </summary>
    Private Function Data_SqlQ(ByVal Dat) As Object

        Try

            If IsNothing(Dat) Or IsDBNull(Dat) Then
                Data_SqlQ = "Null"
                Exit Function
            End If

            ' Only the date part is kept. Any time part of Dat is dropped, so the comparison is
            ' for the whole day.
            Data_SqlQ = "{d '" & Format(Dat, "yyyy") & "-" & Format(Dat, "MM") & "-" & Format(Dat, "dd") & "'}"

        Catch ex As Exception
            sError_Glo = sError_Glo & GetErrorLog(ex)
        End Try

    End Function

    ''' <summary>
    ''' Builds a quoted date-time literal that holds only the time of day on a fixed base day, so it
    ''' can be compared with time values stored on that same day. For example, 18:05:00 gives
    ''' '1899-12-30 18:05:00'. Nothing or DBNull gives Null.
    ''' </summary>
    Private Function Ora_SqlG(Orario As Object) As Object

        Try

            If IsNothing(Orario) Or IsDBNull(Orario) Then
                Ora_SqlG = "Null"
                Exit Function
            End If

            ' The two base days are not interchangeable. A literal on the wrong one would fall
            ' outside the stored times and break every BETWEEN or <= comparison.
            If Versione_Aldelix = "7" Then
                Ora_SqlG = "'1900-1-1 " & Format(Orario, "HH") & ":" & Format(Orario, "mm") & ":" & Format(Orario, "ss") & "'"
            Else
                Ora_SqlG = "'1899-12-30 " & Format(Orario, "HH") & ":" & Format(Orario, "mm") & ":" & Format(Orario, "ss") & "'"
            End If

        Catch ex As Exception
            sError_Glo = sError_Glo & GetErrorLog(ex)
        End Try

    End Function

    ''' <summary>
    ''' Quotes a value for SQL. DBNull becomes an empty quoted string '' instead of Null, so a
    ''' DBNull code matches only empty stored codes.
    ''' </summary>
    Private Function CChrQ(ByVal c As Object) As String

        Try

            If IsDBNull(c) Then
                CChrQ = "''"
                Exit Function
            End If
            CChrQ = SqlFieldQuoteQ(c)

        Catch ex As Exception
            sError_Glo = sError_Glo & GetErrorLog(ex)
        End Try

    End Function

    ''' <summary>
    ''' Wraps a value in single quotes. Non-strings are turned to text with Format first.
    ''' </summary>
    Private Function SqlFieldQuoteQ(ByVal vBuffer As Object) As Object

        Try

            If VarType(vBuffer) <> vbString Then
                SqlFieldQuoteQ = "'" & Format(vBuffer) & "'"
            Else
                ' Each single quote in the text becomes a double-quote character so it cannot end
                ' the literal early. For example, l'ora becomes 'l"ora'.
                SqlFieldQuoteQ = "'" & StringReplace(vBuffer, "'", """") & "'"
            End If

        Catch ex As Exception
            sError_Glo = sError_Glo & GetErrorLog(ex)
        End Try

    End Function

    ''' <summary>
    ''' Replaces every occurrence of sSearch. An empty sString or sSearch returns sString unchanged.
    ''' </summary>
    Private Function StringReplace(sString, sSearch, sReplace) As String

        Try

            Dim nl As Integer
            If sString <> "" And sSearch <> "" Then
                nl = InStr(sString, sSearch)
                Do While nl > 0
                    sString = Left(sString, nl - 1) + sReplace + Mid(sString, nl + Len(sSearch))
                    ' The next search starts just after the inserted replacement, so a replacement
                    ' that contains sSearch is never scanned again and the loop ends.
                    nl = InStr(nl + Len(sReplace), sString, sSearch)
                Loop
            End If
            StringReplace = (sString)

        Catch ex As Exception
            sError_Glo = sError_Glo & GetErrorLog(ex)
        End Try

    End Function

    ''' <summary>
    ''' Formats a number as a Convert(Float, ...) SQL expression. Nothing gives the plain number 0.
    ''' </summary>
    Private Function Num_SqlQ(ByVal Numero As Object) As Object

        Try

            Dim Num As String
            Dim p As Integer

            If IsNothing(Numero) Then
                Num_SqlQ = 0
                Exit Function
            End If

            ' Str always writes a period as the decimal separator and adds a leading space for
            ' non-negative values. For example, 12.5 gives " 12.5".
            Num = Str(Numero)

            p = InStr(Num, ",")
            If p > 0 Then
                Mid(Num, p, 1) = "."
            End If

            ' Example: 12.5 becomes Convert(Float,  12.5), and the extra space comes from Str.
            Num_SqlQ = "Convert(Float, " & Num & ")"

        Catch ex As Exception
            sError_Glo = sError_Glo & GetErrorLog(ex)
        End Try

    End Function


End Class
