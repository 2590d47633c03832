' Produces the next code in a per-type sequence kept in the Contatori table, where op selects both
' the row (Cd_Tipo) and the code format. The flow marks Semaphore(op, 1), reads the stored value
' through Num_Contatore, then either picks a fixed starting code or advances the stored one
' odometer-style, writes the result back with an INSERT or an UPDATE, and calls Semaphore(op, 0)
' before returning it. Every exit path, including overflow and errors after the semaphore is set,
' calls Semaphore(op, 0). Overflow and errors return Nothing, and errors also set TuttoOK and
' MsgErrore.
Imports System.Web
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.ServiceModel.Web
Imports System.Web.UI
Imports System.Web.Mail
Imports System.Security.Cryptography
Imports MimeKit
Imports MailKit
Imports MailKit.Net
Imports MailKit.Net.Smtp
Imports MailKit.Search
Imports MailKit.Security
Imports MailKit.Net.Imap
Imports System.Web.Script.Serialization
Imports System.Data
Imports System.Data.SqlClient

Partial Public Class clsWebClass

    ''' <summary>
    ''' Returns the new code, or Nothing when the sequence has run out or any step throws. The
    ''' counter row is only written when a code is produced, so a Nothing result leaves the stored
    ''' value as it was. Each call advances the stored counter by one, so two calls return two
    ''' different codes.
    ''' </summary>
    Private Function Generazione_Codice_Singolo(ByRef op) As String

        Dim NomeFunzione As String = "Generazione_Codice_Singolo"
        ' iStep records how far the method got, so the Catch block knows whether Semaphore(op, 1)
        ' has already run and needs its matching Semaphore(op, 0).
        Dim iStep As Short

        Try
            Dim stringa As String
            Dim Cat As String
            Dim Char3 As Object
            Dim Char4 As Object
            Dim Char5 As Object
            Dim Char6 As Object
            Dim Char7 As Object
            Dim Char8 As Object
            Dim Char9 As Object
            Dim CharNuovo As Object
            Dim cc As String

            iStep = 1
            'Imposto indice semaforo
            Ritorno = Semaphore(op, 1)
            ' From here on, an exception must release the semaphore, which the Catch block does
            ' when iStep is 2.
            iStep = 2

            'Devo leggere il contatore aggiornato
            stringa = Num_Contatore(1, op)

            ' recordcari chooses the write at the end: 1 means INSERT a new Contatori row with the
            ' starting code, 0 means UPDATE the existing row.
            Dim recordcari As Short
            recordcari = 0

            ' The shared connection cnGlob is opened with strConnection only if it is not already
            ' open, and it is left open after the method returns.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' When Nullo_Vuoto flags the value read, no increment takes place: the fixed starting
            ' code for op is returned as is and stored as a new row.
            If Nullo_Vuoto(stringa) <> 0 Then
                recordcari = 1

                ' The starting codes come in three layouts: seven characters of letters ending in
                ' a digit, eight characters with six digits, or nine characters with seven digits
                ' (op 9). The branches below use the same three layouts.
                Select Case op
                    Case 1
                        Cat = "CLAAAA1"
                    Case 2
                        Cat = "COAAAA1"
                    Case 3
                        Cat = "ISAAAA1"
                    Case 4
                        Cat = "CT000001"
                    Case 5
                        Cat = "ST000001"
                    Case 6
                        Cat = "CS000001"
                    Case 7
                        Cat = "AT000001"
                    Case 8
                        Cat = "AB000001"
                    Case 9
                        Cat = "IS0000001"
                    Case 10
                        Cat = "PR000001"
                    Case 11
                        Cat = "PU000001"
                    Case 12
                        Cat = "MEAAAA1"
                    Case 13
                        Cat = "FIAAAA1"
                    Case 15
                        Cat = "SE000001"
                    Case 16
                        Cat = "OPAAAA1"
                    Case 18
                        Cat = "ESAAAA1"
                    Case 19
                        Cat = "NF000001"
                    Case 20
                        Cat = "AR000001"
                    Case 21
                        Cat = "BD000001"
                    Case 24
                        Cat = "FOAAAA1"
                    Case 25
                        Cat = "BA000001"
                    Case 27
                        Cat = "VS000001"
                    Case 32
                        Cat = "MC000001"
                    Case 35
                        Cat = "EFAAAA1"
                    Case 36
                        Cat = "CR000001"
                    Case 37
                        Cat = "CM000001"
                    Case 38
                        Cat = "BI000001"
                    Case 41
                        Cat = "ETAAAA1"
                    Case 42
                        Cat = "MA000001"
                    ' op 43 and op 46 start from the same code, but each keeps its own Contatori
                    ' row because Cd_Tipo is op.
                    Case 43, 46
                        Cat = "PA000001"
                    Case 44
                        Cat = "VI000001"

                End Select


            Else
                ' The stored code is advanced from its last position leftward. A position that
                ' overflows is reset and carries into the one on its left, and the two-character
                ' prefix is never touched.
                Cat = stringa

                Select Case op
                    ' Layout for these ops: prefix, letters in positions 3 to 6, and a single
                    ' digit in position 7. The digit runs from 1 to 9 and wraps back to 1, not 0.
                    Case 1, 2, 3, 12, 13, 16, 18, 24, 35, 41
                        ' Solo Caratteri alfa
                        Char7 = Mid(Cat, 7, 1)
                        Char6 = Mid(Cat, 6, 1)
                        Char5 = Mid(Cat, 5, 1)
                        Char4 = Mid(Cat, 4, 1)
                        Char3 = Mid(Cat, 3, 1)

                        'Verifico che non sia una lettera
                        If Asc(Char7) < 57 Then
                            CharNuovo = Chr(Asc(Char7) + 1)
                            Cat = Left(Cat, 6) & CharNuovo
                        Else
                            CharNuovo = "1"c
                            Cat = Left(Cat, 6) & CharNuovo
                            'Verifico che non sia una lettera
                            If Asc(Char6) < 90 Then
                                CharNuovo = Chr(Asc(Char6) + 1)
                                Cat = Left(Cat, 5) & CharNuovo & Right(Cat, 1)
                            Else
                                CharNuovo = "A"c
                                Cat = Left(Cat, 5) & CharNuovo & Right(Cat, 1)
                                'Verifico che non sia una lettera
                                If Asc(Char5) < 90 Then
                                    CharNuovo = Chr(Asc(Char5) + 1)
                                    Cat = Left(Cat, 4) & CharNuovo & Right(Cat, 2)
                                Else
                                    CharNuovo = "A"c
                                    Cat = Left(Cat, 4) & CharNuovo & Right(Cat, 2)
                                    'Verifico che non sia una lettera
                                    If Asc(Char4) < 90 Then
                                        CharNuovo = Chr(Asc(Char4) + 1)
                                        Cat = Left(Cat, 3) & CharNuovo & Right(Cat, 3)
                                    Else
                                        CharNuovo = "A"c
                                        Cat = Left(Cat, 3) & CharNuovo & Right(Cat, 3)
                                        'Verifico che non sia una lettera
                                        If Asc(Char3) < 90 Then
                                            CharNuovo = Chr(Asc(Char3) + 1)
                                            Cat = Left(Cat, 2) & CharNuovo & Right(Cat, 4)
                                        Else
                                            ' The semaphore is released before the early return,
                                            ' and no write happens, so the stored counter stays at
                                            ' its last value.
                                            Ritorno = Semaphore(op, 0)
                                            Return Nothing
                                        End If

                                    End If
                                End If
                            End If
                        End If

                    ' Layout for op 9: nine characters with decimal digits in positions 3 to 9,
                    ' each wrapping from 9 back to 0. The code runs from "IS0000001" up to the
                    ' last prefix followed by seven nines.
                    Case 9
                        Char9 = Mid(Cat, 9, 1)
                        ' A flagged character in position 9 or 8 is replaced by "0" so that Asc
                        ' below always has a character to work on.
                        If Nullo_Vuoto(Char9) <> 0 Then
                            Char9 = "0"
                        End If

                        Char8 = Mid(Cat, 8, 1)
                        If Nullo_Vuoto(Char8) <> 0 Then
                            Char8 = "0"
                        End If

                        Char7 = Mid(Cat, 7, 1)
                        Char6 = Mid(Cat, 6, 1)
                        Char5 = Mid(Cat, 5, 1)
                        Char4 = Mid(Cat, 4, 1)
                        Char3 = Mid(Cat, 3, 1)

                        'Verifico che non sia una lettera
                        If Asc(Char9) < 57 Then
                            CharNuovo = Chr(Asc(Char9) + 1)
                            Cat = Left(Cat, 8) & CharNuovo
                        Else
                            CharNuovo = "0"c
                            Cat = Left(Cat, 8) & CharNuovo
                            'Verifico che non sia una lettera
                            If Asc(Char8) < 57 Then
                                CharNuovo = Chr(Asc(Char8) + 1)
                                Cat = Left(Cat, 7) & CharNuovo & Right(Cat, 1)
                            Else
                                CharNuovo = "0"c
                                Cat = Left(Cat, 7) & CharNuovo & Right(Cat, 1)
                                'Verifico che non sia una lettera
                                If Asc(Char7) < 57 Then
                                    CharNuovo = Chr(Asc(Char7) + 1)
                                    Cat = Left(Cat, 6) & CharNuovo & Right(Cat, 2)
                                Else
                                    CharNuovo = "0"c
                                    Cat = Left(Cat, 6) & CharNuovo & Right(Cat, 2)
                                    'Verifico che non sia una lettera
                                    If Asc(Char6) < 57 Then
                                        CharNuovo = Chr(Asc(Char6) + 1)
                                        Cat = Left(Cat, 5) & CharNuovo & Right(Cat, 3)
                                    Else
                                        CharNuovo = "0"c
                                        Cat = Left(Cat, 5) & CharNuovo & Right(Cat, 3)
                                        'Verifico che non sia una lettera
                                        If Asc(Char5) < 57 Then
                                            CharNuovo = Chr(Asc(Char5) + 1)
                                            Cat = Left(Cat, 4) & CharNuovo & Right(Cat, 4)
                                        Else
                                            CharNuovo = "0"c
                                            Cat = Left(Cat, 4) & CharNuovo & Right(Cat, 4)
                                            'Verifico che non sia una lettera
                                            If Asc(Char4) < 57 Then
                                                CharNuovo = Chr(Asc(Char4) + 1)
                                                Cat = Left(Cat, 3) & CharNuovo & Right(Cat, 5)
                                            Else
                                                CharNuovo = "0"c
                                                Cat = Left(Cat, 3) & CharNuovo & Right(Cat, 5)
                                                'Verifico che non sia una lettera
                                                If Asc(Char3) < 57 Then
                                                    CharNuovo = Chr(Asc(Char3) + 1)
                                                    Cat = Left(Cat, 2) & CharNuovo & Right(Cat, 6)
                                                Else
                                                    ' All seven digits were 9, so the sequence is
                                                    ' exhausted. The semaphore is released and Nothing
                                                    ' is returned without writing.
                                                    Ritorno = Semaphore(op, 0)
                                                    Return Nothing
                                                End If

                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If


                    ' Every op not listed above, including ops with no starting code of their own,
                    ' is treated as eight characters with decimal digits in positions 3 to 8.
                    Case Else


                        Char8 = Mid(Cat, 8, 1)
                        ' Position 8 gets the same "0" substitution as op 9 so that Asc has a
                        ' character to read.
                        If Nullo_Vuoto(Char8) <> 0 Then
                            Char8 = "0"
                        End If

                        Char7 = Mid(Cat, 7, 1)
                        Char6 = Mid(Cat, 6, 1)
                        Char5 = Mid(Cat, 5, 1)
                        Char4 = Mid(Cat, 4, 1)
                        Char3 = Mid(Cat, 3, 1)

                        'Verifico che non sia una lettera
                        If Asc(Char8) < 57 Then
                            CharNuovo = Chr(Asc(Char8) + 1)
                            Cat = Left(Cat, 7) & CharNuovo
                        Else
                            CharNuovo = "0"c
                            Cat = Left(Cat, 7) & CharNuovo
                            'Verifico che non sia una lettera
                            If Asc(Char7) < 57 Then
                                CharNuovo = Chr(Asc(Char7) + 1)
                                Cat = Left(Cat, 6) & CharNuovo & Right(Cat, 1)
                            Else
                                CharNuovo = "0"c
                                Cat = Left(Cat, 6) & CharNuovo & Right(Cat, 1)
                                'Verifico che non sia una lettera
                                If Asc(Char6) < 57 Then
                                    CharNuovo = Chr(Asc(Char6) + 1)
                                    Cat = Left(Cat, 5) & CharNuovo & Right(Cat, 2)
                                Else
                                    CharNuovo = "0"c
                                    Cat = Left(Cat, 5) & CharNuovo & Right(Cat, 2)
                                    'Verifico che non sia una lettera
                                    If Asc(Char5) < 57 Then
                                        CharNuovo = Chr(Asc(Char5) + 1)
                                        Cat = Left(Cat, 4) & CharNuovo & Right(Cat, 3)
                                    Else
                                        CharNuovo = "0"c
                                        Cat = Left(Cat, 4) & CharNuovo & Right(Cat, 3)
                                        'Verifico che non sia una lettera
                                        If Asc(Char4) < 57 Then
                                            CharNuovo = Chr(Asc(Char4) + 1)
                                            Cat = Left(Cat, 3) & CharNuovo & Right(Cat, 4)
                                        Else
                                            CharNuovo = "0"c
                                            Cat = Left(Cat, 3) & CharNuovo & Right(Cat, 4)
                                            'Verifico che non sia una lettera
                                            If Asc(Char3) < 57 Then
                                                CharNuovo = Chr(Asc(Char3) + 1)
                                                Cat = Left(Cat, 2) & CharNuovo & Right(Cat, 5)
                                            Else
                                                ' Overflow on position 3 ends the sequence. The
                                                ' semaphore is cleared and Nothing is returned, with
                                                ' no write.
                                                Ritorno = Semaphore(op, 0)
                                                Return Nothing
                                            End If

                                        End If
                                    End If
                                End If
                            End If
                        End If


                End Select


            End If

            ' Only one of the two statements runs, chosen by recordcari, and each is sent through
            ' RunCommandFromSQL.
            If recordcari <> 0 Then
                'Devo azzerare il contatore
                cc = "INSERT INTO Contatori (Cd_Tipo, Contatore) "
                ' op is inserted unquoted as the numeric Cd_Tipo, and the new code is inserted
                ' quoted as text.
                cc = cc & "VALUES (" & op & ", '" & Cat & "')"

                RunCommandFromSQL(cc, Nothing, 30)

            Else

                'Aggiorno Contatori
                cc = "UPDATE Contatori SET Contatore='" & Cat & "'"
                ' The row is matched on Cd_Tipo alone, so the update assumes one Contatori row per
                ' op.
                cc = cc & " WHERE Cd_Tipo=" & op
                RunCommandFromSQL(cc, Nothing, 30)

            End If

            'Imposto indice semaforo
            Ritorno = Semaphore(op, 0)
            ' iStep goes back to 1 after the release, so the Catch block cannot release the
            ' semaphore a second time.
            iStep = 1

            ' The result is assigned to the function name and returned when End Function is
            ' reached.
            Generazione_Codice_Singolo = Cat

        Catch ex As Exception
            ' On failure, the class-wide flags TuttoOK and MsgErrore are set for callers to
            ' inspect, since the return value alone is the same Nothing as on overflow.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            ' The release runs only when Semaphore(op, 1) had already completed. If that call
            ' itself threw, iStep is still 1 and nothing is released.
            If iStep = 2 Or iStep = 3 Then
                Ritorno = Semaphore(op, 0)
            End If
            Dim strLog As String
            ' The log line records the function name, Err.Number and the exception message, so
            ' failures of this method can be told apart in the shared log.
            strLog = "Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore
            WriteLog(strLog)
            ' Callers get Nothing on error, the same value they get when the sequence is
            ' exhausted.
            Return Nothing
        End Try
    End Function
End Class
