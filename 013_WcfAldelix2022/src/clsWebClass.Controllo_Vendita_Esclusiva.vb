' Checks whether a customer may buy a subscription as a new enrollment, renewal or reactivation,
' and also holds a random-number helper and a mobile-number cleaner. The sale check first makes
' sure the shared connection cnGlob is open, then reads day limits from Impostazioni_Funzionamento
' and the area code and level of the requested subscription. It then takes the latest reference
' date of the customer's enrollments and measures it against today. On an exception, each function
' sets TuttoOK to 0, stores the message in MsgErrore and writes a line with WriteLog.
Imports System.Data.SqlClient
Imports System.ServiceModel
Imports System.Web.Script.Serialization
Imports Microsoft.VisualBasic.FileIO
Imports MailKit
Imports MailKit.Net.Pop3
Imports MailKit.Net.Smtp
Imports MimeKit

Partial Public Class clsWebClass

    ''' <summary>
    ''' Returns "1", "2" or "3" when op 1, 2 or 3 finds its case, "-1" when none applies, and "0" on
    ''' an exception. Callers can therefore tell a blocked case from a failure by its string code.
    ''' </summary>
    Private Function Controllo_Vendita_Esclusiva(ByRef op As Object, ByRef Cliente As Object,
                                                 ByRef Codice_Abbonamento As Object, ByRef Datarif As Object) As String

        ' Scad_Vend_Rinnovo holds Giorni_Rinnovo and Scad_Vend_Nuova_Iscr holds Giorni_Riac; both
        ' are day counts used as windows around the reference date.
        Dim Scad_Vend_Rinnovo As Object
        Dim Scad_Vend_Nuova_Iscr As Object


        Dim rec As SqlDataReader
        Dim strSQL As String
        Dim NomeFunzione As String = "Capienza_Attivita"


        Try

            ' The connection is opened here only when it is not already open, so repeated calls
            ' reuse it.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            Dim Adesso As Object = DateAndTime.Today
            Format(Adesso, "dd/MM/yyyy")

            ' Only the first settings row is used, because Exit Do leaves the loop after one Read.
            strSQL = "SELECT Giorni_Riac, Giorni_Rinnovo " &
                     " FROM Impostazioni_Funzionamento"
            rec = GetReaderFromSQL(strSQL, Nothing, 30)
            If rec.HasRows Then
                Do While rec.Read
                    Scad_Vend_Nuova_Iscr = rec("Giorni_Riac")
                    Scad_Vend_Rinnovo = rec("Giorni_Rinnovo")
                    Exit Do
                Loop
            End If
            rec.Close()


            Dim DataRifIscr As Object = Nothing
            Dim CodAreaRes As Object = Nothing
            Dim LivAreaR As Object = 0

            ' CodAreaRes and LivAreaR keep their defaults, Nothing and 0, when the subscription
            ' code matches no row; ops 2 and 3 then filter with those values.
            strSQL = "SELECT TOP 1 Codice_AreaR, Liv_AreaR " &
                     " FROM Anagrafica_Abbonamenti " &
                     " WHERE Codice_Abbonamento=" & CChrQ(Codice_Abbonamento)
            rec = GetReaderFromSQL(strSQL, Nothing, 30)
            If rec.HasRows Then
                Do While rec.Read
                    CodAreaRes = rec("Codice_AreaR")
                    LivAreaR = rec("Liv_AreaR")

                    Exit Do
                Loop
            End If
            rec.Close()

            Select Case op
                Case 1 '- Nuova Iscrizione

                    ' The reference date per enrollment is Data_Fine while it is not expired and
                    ' Data_Scadenza once expired. MAX takes the latest of them, counting only
                    ' enrollments with Pass=0 that were not replaced by a change.
                    strSQL = "SELECT Gestione_Iscrizioni.Codice_Cliente, MAX(CASE WHEN Scaduta = 0 THEN Data_Fine ELSE Data_Scadenza END) AS DataRif " &
                      " FROM Gestione_Iscrizioni INNER JOIN Anagrafica_Abbonamenti ON Gestione_Iscrizioni.Codice_Abbonamento = Anagrafica_Abbonamenti.Codice_Abbonamento " &
                      " WHERE Gestione_Iscrizioni.Codice_Cliente=" & CChrQ(Cliente) &
                      " AND Anagrafica_Abbonamenti.Pass=0" &
                      " AND (Gestione_Iscrizioni.Cambio_Iscrizione Is Null) " &
                      " GROUP BY Gestione_Iscrizioni.Codice_Cliente"
                    rec = GetReaderFromSQL(strSQL, Nothing, 30)
                    If rec.HasRows Then
                        Do While rec.Read
                            DataRifIscr = rec("Datarif")
                            Exit Do
                        Loop
                    End If
                    rec.Close()

                    ' Any such date means the customer already has an enrollment history, so op 1
                    ' returns "1"; a customer with none falls through to "-1".
                    If Not Nullo_Vuoto(DataRifIscr) Then

                        Return "1"

                    End If

                Case 2 'Rinnovo

                    ' Any row in Anagrafica_Aree_Rinnovi turns on the area filter. Then only
                    ' enrollments in the same area, or at a lower area level, count toward the
                    ' renewal date.
                    Dim ScartaAreaRes As Object =
                          DCountQ("*",
                              "Anagrafica_Aree_Rinnovi",
                              "(1=1)",
                              0
                              )

                    If ScartaAreaRes > 0 Then
                        strSQL = "SELECT Gestione_Iscrizioni.Codice_Cliente, MAX(CASE WHEN Scaduta = 0 THEN Data_Fine ELSE Data_Scadenza END) AS DataRif " &
                              " FROM Gestione_Iscrizioni INNER JOIN Anagrafica_Abbonamenti ON Gestione_Iscrizioni.Codice_Abbonamento = Anagrafica_Abbonamenti.Codice_Abbonamento " &
                              " WHERE Gestione_Iscrizioni.Codice_Cliente=" & CChrQ(Cliente) &
                              " AND Anagrafica_Abbonamenti.Pass=0" &
                              " AND (Gestione_Iscrizioni.Cambio_Iscrizione Is Null) " &
                            " AND (Anagrafica_Abbonamenti.Codice_AreaR=" & Num_SqlQ(CodAreaRes) &
                            " OR Anagrafica_Abbonamenti.Liv_AreaR<" & Num_SqlQ(LivAreaR) & ")"
                    Else
                        strSQL = "SELECT Gestione_Iscrizioni.Codice_Cliente, MAX(CASE WHEN Scaduta = 0 THEN Data_Fine ELSE Data_Scadenza END) AS DataRif " &
                              " FROM Gestione_Iscrizioni INNER JOIN Anagrafica_Abbonamenti ON Gestione_Iscrizioni.Codice_Abbonamento = Anagrafica_Abbonamenti.Codice_Abbonamento " &
                              " WHERE Gestione_Iscrizioni.Codice_Cliente=" & CChrQ(Cliente) &
                              " AND Anagrafica_Abbonamenti.Pass=0" &
                            " AND (Gestione_Iscrizioni.Cambio_Iscrizione Is Null) "

                    End If

                    ' The GROUP BY is appended after the branch so that both query forms share it.
                    strSQL = strSQL & " GROUP BY Gestione_Iscrizioni.Codice_Cliente"
                    rec = GetReaderFromSQL(strSQL, Nothing, 30)
                    If rec.HasRows Then
                        Do While rec.Read
                            DataRifIscr = rec("Datarif")
                            Exit Do
                        Loop
                    End If
                    rec.Close()

                    ' With no matching enrollment there is nothing to renew, so "2" is returned.
                    If Nullo_Vuoto(DataRifIscr) Then

                        Return "2"

                    Else
                        ' dDiff counts days from the reference date to today. It is positive when
                        ' the date has passed and negative when it is still ahead.
                        Dim dDiff As Object = DateAndTime.DateDiff("d", CDate(DataRifIscr), Adesso)
                        ' Example: a date 40 days ago with Giorni_Riac 30 gives dDiff 40 > 30, so
                        ' "2". The same date only 10 days ago falls through to "-1". A limit of 0
                        ' or less skips this check.
                        If dDiff >= 0 Then
                            If Scad_Vend_Nuova_Iscr > 0 Then
                                If dDiff > Scad_Vend_Nuova_Iscr Then
                                    Return "2"
                                End If
                            End If
                        Else
                            ' Example: an end date 20 days ahead gives dDiff -20. With
                            ' Giorni_Rinnovo 15, 20 > 15 gives "2". With Giorni_Rinnovo 0 or less,
                            ' any future date gives "2".
                            If Scad_Vend_Rinnovo > 0 Then
                                If -dDiff > Scad_Vend_Rinnovo Then
                                    Return "2"
                                End If
                            Else
                                Return "2"
                            End If
                        End If
                    End If

                Case 3 'Riattivazione

                    ' A reactivation window of 0 or less days returns "3" before any enrollment is
                    ' read.
                    If Scad_Vend_Nuova_Iscr <= 0 Then
                        Return "3"
                    End If

                    Dim ScartaAreaRes As Object =
                          DCountQ("*",
                              "Anagrafica_Aree_Rinnovi",
                              "(1=1)",
                              0
                              )

                    If ScartaAreaRes > 0 Then
                        strSQL = "SELECT Gestione_Iscrizioni.Codice_Cliente, MAX(CASE WHEN Scaduta = 0 THEN Data_Fine ELSE Data_Scadenza END) AS DataRif " &
                                " FROM Gestione_Iscrizioni INNER JOIN Anagrafica_Abbonamenti ON Gestione_Iscrizioni.Codice_Abbonamento = Anagrafica_Abbonamenti.Codice_Abbonamento " &
                                " WHERE Gestione_Iscrizioni.Codice_Cliente=" & CChrQ(Cliente) &
                                " AND Anagrafica_Abbonamenti.Pass=0" &
                                " AND (Gestione_Iscrizioni.Cambio_Iscrizione Is Null) " &
                              " AND (Anagrafica_Abbonamenti.Codice_AreaR=" & Num_SqlQ(CodAreaRes) &
                              " OR Anagrafica_Abbonamenti.Liv_AreaR<" & Num_SqlQ(LivAreaR) & ")"
                    Else
                        strSQL = "SELECT Gestione_Iscrizioni.Codice_Cliente, MAX(CASE WHEN Scaduta = 0 THEN Data_Fine ELSE Data_Scadenza END) AS DataRif " &
                               " FROM Gestione_Iscrizioni INNER JOIN Anagrafica_Abbonamenti ON Gestione_Iscrizioni.Codice_Abbonamento = Anagrafica_Abbonamenti.Codice_Abbonamento " &
                               " WHERE Gestione_Iscrizioni.Codice_Cliente=" & CChrQ(Cliente) &
                               " AND Anagrafica_Abbonamenti.Pass=0" &
                               " AND (Gestione_Iscrizioni.Cambio_Iscrizione Is Null) "

                    End If

                    strSQL = strSQL & " GROUP BY Gestione_Iscrizioni.Codice_Cliente"
                    rec = GetReaderFromSQL(strSQL, Nothing, 30)
                    If rec.HasRows Then
                        Do While rec.Read
                            DataRifIscr = rec("Datarif")
                            Exit Do
                        Loop
                    End If
                    rec.Close()

                    If Nullo_Vuoto(DataRifIscr) Then

                        Return "3"

                    Else

                        Dim dDiff As Object = DateAndTime.DateDiff("d", CDate(DataRifIscr), Adesso)
                        ' Example: Giorni_Riac 30 and a date 10 days ago give 10 <= 30, so "3". A
                        ' future date gives a negative dDiff and also returns "3". A date 45 days
                        ' ago falls through to "-1".
                        If dDiff <= Scad_Vend_Nuova_Iscr Then
                            Return "3"
                        End If

                    End If

            End Select

            ' Reached when op matched no case, or when the chosen case found no reason to return
            ' its own code.
            Return "-1"

        Catch ex As Exception

            ' The log line carries the name set in NomeFunzione at the start of this method,
            ' together with Err.Number.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            Dim Msg As String = "Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore
            WriteLog(Msg)
            Return "0"

        Finally

            ' Only the variable is cleared here; each reader was already closed right after its
            ' own query.
            rec = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Randomize reseeds from the system timer on each call.
    ''' </summary>
    Private Function Genera_Random() As Integer

        Dim NomeFunzione As String = "Genera_Random"
        Try

            Randomize()
            ' Rnd lies in [0,1), so 1000000*Rnd+1 lies in [1,1000001) and Int gives 1 to 1000000.
            ' After an exception the function ends without Return and yields the Integer default
            ' 0.
            Return CInt(Int((1000000 * Rnd()) + 1))

        Catch ex As Exception
            TuttoOK = 0

            MsgErrore = ex.Message.ToString
            Dim Msg As String = "Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore
            WriteLog(Msg)

        End Try

    End Function

    ''' <summary>
    ''' Returns the digits-only number, or Nothing when its prefix is unknown, its length is wrong
    ''' or an exception occurs. Ending without Return leaves the Object default, Nothing.
    ''' </summary>
    Private Function CheckCellulare(ByRef Cellulare As Object) As Object

        Dim SingChr As String
        Dim Chr As String
        Dim Originale As String
        Dim Result As String
        Dim iChr As Int16
        Dim Esito As Object
        Dim NomeFunzione As String = "CheckCellulare"

        Try
            Chr = CStr(Cellulare)
            Chr = TrimSpace(Chr)

            Originale = Chr
            ' Every non-numeric character found in the trimmed original is passed to StringReplace
            ' to remove it from Chr. For example, "333 123-4567" becomes "3331234567".
            For iChr = 0 To Len(Originale)
                SingChr = Mid(Originale, iChr + 1, 1)
                If Not IsNumeric(SingChr) Then
                    Result = StringReplace(Chr, SingChr, "")
                    Chr = Result
                End If
            Next

            ' The first three remaining digits must appear in Tabella_PrefissiCell; otherwise the
            ' If below is skipped and Nothing is returned.
            Dim Prefisso As String = Left(Chr, 3)
            Esito = DLookUpQ("Prefisso",
                   "Tabella_PrefissiCell",
                   "Prefisso=" & CChrQ(Prefisso)
                   )

            If Not Nullo_Vuoto(Esito) Then

                ' Only 9 or 10 digits pass. For example, "3331234567" (10 digits) is returned when
                ' its prefix is in the table, and a 12-digit string gives Nothing.
                If Len(Chr) < 9 Or Len(Chr) > 10 Then

                    Return Nothing
                Else

                    Return Chr

                End If

            End If

        Catch ex As Exception

            ' Uses the same error path as the other functions; the caller then receives Nothing.
            TuttoOK = 0

            MsgErrore = ex.Message.ToString
            Dim Msg As String = "Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore
            WriteLog(Msg)


        End Try

    End Function

End Class
