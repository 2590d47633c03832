' Stores access-display records and a per-terminal message queue in SQL tables, building each
' statement as text with the Num_SqlQ, CChrQ, Data_SqlQ and Ora_SqlG helpers and running it
' through RunCommandFromSQL or GetReaderFromSQL. VisualizzaDatiForm writes one row into
' wTmp_DatiAccessi_SQL. Buffer_Terminali queues rows into Stato_Terminali with a send time in
' Ora_Invio (op 1 and op 3). Later calls with op 0 drain the queue: each due message goes through
' BWSendMsg, is flagged Inviato, and flagged rows are then deleted. Both methods share the
' class-level SQL field and append caught exceptions to sError_Glo instead of rethrowing.
Imports System.Data.SqlClient
Imports System.Threading
Imports RestSharp

Partial Public Class Service1
    Implements IService1

    ''' <summary>
    ''' Collects the error-log text of every exception caught below; it is only appended to in this
    ''' code and never cleared.
    ''' </summary>
    Dim sError_Glo As String
    ''' <summary>
    ''' Shared statement buffer: each step overwrites it just before running it, so one statement's
    ''' text never outlives the next step.
    ''' </summary>
    Dim SQL As String
    ''' <summary>
    ''' Chooses the send path in op 0. Only 3 and 4 send anything; with any other value due rows are
    ''' never marked Inviato and so are never deleted.
    ''' </summary>
    Dim TipoDispositivo As Integer
    Dim Monitor_Aggiuntivo

    Private Function VisualizzaDatiForm(Completo, Codice_Tessera, Codice, Cognome, Nome, Indirizzo, Data_Entrata, Ora_Entrata, Data_Ultima_Entrata, Ora_Ultima_Entrata, Codice_Abbonamento, DesAbbonamento, Stato, Foto, Scadenza, DesStato, Codice_Iscrizione, TestoIrr, Codice_Consulente, Sem1, Sem2, Sem3, Sospeso, Messaggio, ASeduta, Struttura_Ingresso, TestoEntrata, Terminale, Optional CheckOut = 0, Optional Monitor_AggiuntivoVar = 0, Optional TestoIrr_Push = "")
        Try

            ' Caps the description at 255 characters, e.g. a 300-character text is stored as its
            ' first 255.
            DesAbbonamento = Left(DesAbbonamento, 255)
            SQL = "INSERT INTO wTmp_DatiAccessi_SQL ( Completo, Codice_Tessera, Codice, Cognome, Nome, Indirizzo, Data_Entrata, " &
                                                  " Ora_Entrata, Data_Ultima_Entrata, Ora_Ultima_Entrata, Codice_Abbonamento, " &
                                                  " DesAbbonamento , Stato, Foto, Scadenza, DesStato, Codice_Iscrizione, " &
                                                  " TestoIrr , Codice_Consulente, Sem1, Sem2, Sem3, Sospeso, Messaggio, ASeduta , Struttura_Ingresso, Entrata, Terminale, CheckOut, Monitor_Aggiuntivo, TestoIrr_Push) " &
                                                  " VALUES (" & Num_SqlQ(Completo) & "," & CChrQ(Codice_Tessera) & ", " & CChrQ(Codice) & ", " & CChrQ(Cognome) & ", " & CChrQ(Nome) & ", " & CChrQ(Indirizzo) & ", " & Data_SqlQ(Data_Entrata) & ", " & Ora_SqlG(Ora_Entrata) & ", " & Data_SqlQ(Data_Ultima_Entrata) & ", " & Ora_SqlG(Ora_Ultima_Entrata) & ", " & CChrQ(Codice_Abbonamento) & "," & CChrQ(DesAbbonamento) & ", " & Num_SqlQ(Stato) & ", " & _
                                                   CChrQ(Foto) & ", " & Data_SqlQ(Scadenza) & ", " & CChrQ(DesStato) & ", " & CChrQ(Codice_Iscrizione) & "," & CChrQ(TestoIrr) & ", " & CChrQ(Codice_Consulente) & ", " & Num_SqlQ(Sem1) & ", " & Num_SqlQ(Sem2) & ", " & Num_SqlQ(Sem3) & ", " & Num_SqlQ(Sospeso) & ", " & Num_SqlQ(Messaggio) & ", " & Num_SqlQ(ASeduta) & ", " & _
                                                   CChrQ(Struttura_Ingresso) & ", " & CChrQ(TestoEntrata) & ", " & Num_SqlQ(Terminale) & ", " & Num_SqlQ(CheckOut) & ", " & Num_SqlQ(Monitor_AggiuntivoVar) & ", " & CChrQ(TestoIrr_Push) & ")"
            ' No return value is ever assigned, so callers receive Nothing; a failed insert shows
            ' up only as text added to sError_Glo.
            RunCommandFromSQL(SQL, 30)
        Catch ex As Exception
            sError_Glo = sError_Glo & ModErrorLog.GetErrorLog(ex)
        End Try
    End Function

    ''' <summary>
    ''' op 0 sends queued messages, op 1 queues one at a computed time, op 3 queues one behind the
    ''' last for that address; any other op does nothing.
    ''' </summary>
    Private Function Buffer_Terminali(op As Integer, Optional Indirizzo As Object = Nothing, Optional msg As Object = Nothing, Optional Tempo As Object = Nothing, Optional OraInizio As Object = Nothing, Optional ID_Prenotazione As Object = 0, Optional Cd_SubStruttura As Object = 0)
        Dim DataOra As Date
        Try
            Select Case op
                Case 0 'Invio messaggi
                    ' Lists each address that has at least one due message. Ora_Invio is compared
                    ' with the time of day only, and address 0 or below is never served.
                    SQL = "SELECT DISTINCT Indirizzo " &
                          " FROM Stato_Terminali " &
                          " WHERE Ora_Invio<=" & Ora_SqlG(TimeOfDay) & " AND Indirizzo > 0 AND Not Messaggio Is Null " &
                          " ORDER BY Indirizzo"
                    Dim tReader_Indirizzi As SqlDataReader = GetReaderFromSQL(SQL, 30)
                    If tReader_Indirizzi.HasRows Then
                        While tReader_Indirizzi.Read
                            ' TOP 1 with ORDER BY ID picks the oldest due message for this
                            ' address. Each op 0 call therefore sends at most one message per
                            ' terminal, and later messages wait for the next call.
                            SQL = "SELECT TOP 1 ID, Indirizzo, Inviato, Messaggio, Ora_Invio " &
                                          " FROM Stato_Terminali " &
                                          " WHERE Ora_Invio<=" & Ora_SqlG(TimeOfDay) & " AND Indirizzo > 0 AND Not Messaggio Is Null " &
                                          " AND Indirizzo=" & Num_SqlQ(tReader_Indirizzi.Item("Indirizzo")) &
                                          " ORDER BY ID "
                            Dim tReader_BufferTerminali As SqlDataReader = GetReaderFromSQL(SQL, 30)
                            If tReader_BufferTerminali.HasRows Then
                                While tReader_BufferTerminali.Read
                                    Select Case TipoDispositivo
                                        Case 3 'Monitor Bistar
                                            ' A result of 0 counts as delivered. Any other result
                                            ' leaves Inviato unset, so the same row is retried on
                                            ' the next op 0 call.
                                            If BWSendMsg(tReader_BufferTerminali.Item("Indirizzo"), tReader_BufferTerminali.Item("Messaggio"), 0) = 0 Then
                                                SQL = "UPDATE Stato_Terminali " &
                                                      " SET Inviato=1 " &
                                                      " WHERE ID=" & tReader_BufferTerminali.Item("ID")
                                                RunCommandFromSQL(SQL, 30)
                                            End If
                                        ' Same handling as type 3: the same send call, and the row
                                        ' is marked only on success.
                                        Case 4 'Monitor IdTech
                                            If BWSendMsg(tReader_BufferTerminali.Item("Indirizzo"), tReader_BufferTerminali.Item("Messaggio"), 0) = 0 Then
                                                SQL = "UPDATE Stato_Terminali " &
                                                      " SET Inviato=1 " &
                                                      " WHERE ID=" & tReader_BufferTerminali.Item("ID")
                                                RunCommandFromSQL(SQL, 30)
                                            End If
                                    End Select
                                End While
                            End If
                            tReader_BufferTerminali.Close()
                        End While
                    End If
                    tReader_Indirizzi.Close()
                    ' Runs once after all addresses are handled and removes every delivered row,
                    ' whatever its address.
                    SQL = "DELETE FROM Stato_Terminali " &
                          " WHERE Inviato <> 0 "
                    RunCommandFromSQL(SQL, 30)
                Case 1 'Inserimento Messaggio
                    ' Send time = start + Tempo seconds. With no start given, the start is
                    ' TimeBW(); e.g. OraInizio 10:00:00 and Tempo 30 give Ora_Invio 10:00:30.
                    If Nullo_Vuoto(OraInizio) Then
                        DataOra = DateAddBW("s", Tempo, TimeBW())
                    Else
                        DataOra = DateAddBW("s", Tempo, OraInizio)
                    End If
                    SQL = "INSERT INTO Stato_Terminali (Indirizzo, Messaggio, Ora_Invio, ID_Prenotazione, Cd_SubStruttura) " &
                          " VALUES (" & Num_SqlQ(Indirizzo) & ", " & CChrQ(msg) & "," & Ora_SqlG(DataOra) & ", " & Num_SqlQ(ID_Prenotazione) & ", " & Num_SqlQ(Cd_SubStruttura) & ")"
                    RunCommandFromSQL(SQL, 30)
                ' The new row takes the Ora_Invio of the newest row (highest ID) for the address
                ' unchanged, with no Tempo added. Because op 0 sends in ID order, it goes out
                ' right after that row.
                Case 3 'Inserimento messaggio dopo l'ultimo in coda
                    SQL = "SELECT TOP 1 Ora_Invio " &
                          " FROM Stato_Terminali " &
                          " WHERE Indirizzo=" & Num_SqlQ(Indirizzo) & " AND Not Messaggio Is Null " &
                           " ORDER BY ID DESC"
                    Dim tReader As SqlDataReader = GetReaderFromSQL(SQL, 30)
                    If tReader.HasRows Then
                        ' TOP 1 means this loop reads at most one row.
                        While tReader.Read
                            OraInizio = tReader.Item("Ora_Invio")
                            DataOra = OraInizio
                        End While
                    Else
                        ' With nothing queued for the address, the message is due at once, at
                        ' TimeBW().
                        DataOra = TimeBW()
                    End If
                    tReader.Close()
                    SQL = "INSERT INTO Stato_Terminali (Indirizzo, Messaggio, Ora_Invio, ID_Prenotazione, Cd_SubStruttura) " &
                          " VALUES (" & Num_SqlQ(Indirizzo) & ", " & CChrQ(msg) & "," & Ora_SqlG(DataOra) & ", " & Num_SqlQ(ID_Prenotazione) & ", " & Num_SqlQ(Cd_SubStruttura) & ")"
                    RunCommandFromSQL(SQL, 30)
            End Select
        Catch ex As Exception
            ' As in VisualizzaDatiForm, the error is recorded in sError_Glo, nothing is returned,
            ' and any reader still open at the failure point is not closed by this handler.
            sError_Glo = sError_Glo & ModErrorLog.GetErrorLog(ex)
        End Try
    End Function

End Class
