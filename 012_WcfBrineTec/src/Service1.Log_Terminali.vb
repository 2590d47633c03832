' Records terminal presence events and works out how many entries a client has left. Both tasks
' build SQL strings through the shared SQL field and the quoting helpers, and run them through
' RunCommandFromSQL, GetReaderFromSQL and DLookupQ. Log_Terminali inserts one row into
' Log_Terminali_Presenze for each event. Visualizza_Ingressi_Residui has two modes. Mode 1 totals
' remaining sessions for a structure and sends them to a terminal through Buffer_Terminali, and
' mode 2 reads the sessions of one record ID and returns the count. Neither method rethrows: any
' exception is appended to sError_Glo.
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.Data.SqlClient
Imports System.Runtime.Serialization.Formatters.Binary
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Web
Imports System.Web.Security
Imports RestSharp

Partial Public Class Service1
    Implements IService1


    ''' <summary>
    ''' Accompagnatore defaults to 0 when the caller omits it, and that 0 is what gets stored.
    ''' </summary>
    Private Function Log_Terminali(ByVal Codice, ByVal Indirizzo, ByVal Codice_Attivita, ByVal Codice_Tessera, ByVal EntrataUscita, Optional ByVal Accompagnatore = 0)

        Try

            ' Only client codes starting with "CL" are logged. A null or empty code, or one such
            ' as "AB001", leaves without writing anything.
            If Nullo_Vuoto(Codice) Or Not Left(Codice, 2) = "CL" Then
                Exit Function
            End If

            ' Date and time come from the server clock at insert time, not from the terminal.
            ' Indirizzo goes to IndTerminale, Codice_Attivita to Codice_Bis and EntrataUscita to
            ' Tipologia.
            SQL = "INSERT INTO Log_Terminali_Presenze (Codice_Cliente, Data_Presenza, Ora_Presenza, IndTerminale, Codice_Bis, Codice_Tessera, Tipologia, Accompagnatore) " &
                  " VALUES (" & CChrQ(Codice) & "," & Data_SqlQ(Today) & "," & Ora_SqlG(TimeOfDay) & "," & Num_SqlQ(Indirizzo) & "," & CChrQ(Codice_Attivita) & "," & CChrQ(Codice_Tessera) & "," & Num_SqlQ(EntrataUscita) & "," & Num_SqlQ(Accompagnatore) & ")"

            RunCommandFromSQL(SQL, 30)

        Catch ex As Exception
            ' On failure no row is written and the caller gets no exception, only the text added
            ' to sError_Glo.
            sError_Glo &= GetErrorLog(ex)
        End Try

    End Function
    ''' <summary>
    ''' An op other than 1 or 2 does nothing. In mode 2, AbbInt picks the table that ID refers to: 1
    ''' for Iscrizioni_Strutture and 2 for Gestione_Aggiunte. Any other AbbInt returns 0.
    ''' </summary>
    Private Function Visualizza_Ingressi_Residui(ByVal op As Integer, ByVal Codice_Cliente As String, ByVal Cognome As Object, ByVal Nome As Object, ByVal Codice_Struttura As Object, Optional ByVal AbbInt As Integer = 0, Optional ByVal ID As Integer = 0)

        Try

            Dim Reader As SqlDataReader
            ' These Integers start at 0, so missing rows or NULL sums leave Residui at 0.
            Dim Residui, Singola, Singola_Corsi, Singola_Servizi, IDISC, IDAGG As Integer
            Dim Nome_Struttura As String

            ' Mode 1 counts only records that are not expired and have already started. From
            ' Iscrizioni_Strutture it counts only TipoSedute=2 rows, and both tables are filtered
            ' by client and structure.
            If op = 1 Then

                'SOLO ABBONAMENTI INTERNI
                SQL = "SELECT Sum(Sedute-SeduteFatte) AS IngressiResidui " &
                      " FROM Iscrizioni_Strutture " &
                      " WHERE Codice_Cliente=" & CChrQ(Codice_Cliente) & " AND TipoSedute=2 AND Codice_Struttura=" & CChrQ(Codice_Struttura) & " AND Scaduta=0 AND Data_Inizio<=" & Data_SqlQ(Today)

                Reader = GetReaderFromSQL(SQL, 30)

                If Reader.HasRows Then
                    Do While Reader.Read()
                        If Not Nullo_Vuoto(Reader.Item("IngressiResidui")) Then
                            ' A sum of zero or less is ignored, so the shown residue never goes
                            ' negative.
                            If Reader.Item("IngressiResidui") > 0 Then Residui = Reader.Item("IngressiResidui")
                        End If
                    Loop
                End If

                Reader.Close()

                'GESTIONE AGGIUNTE
                SQL = "SELECT Sum(Sedute-SeduteFatte) AS IngressiResidui " &
                      " FROM Gestione_Aggiunte " &
                      " WHERE Codice_Cliente=" & CChrQ(Codice_Cliente) & " AND Codice_Struttura=" & CChrQ(Codice_Struttura) & " AND Scaduta=0 AND Data_Inizio<=" & Data_SqlQ(Today)

                Reader = GetReaderFromSQL(SQL, 30)

                If Reader.HasRows Then
                    Do While Reader.Read()
                        If Not Nullo_Vuoto(Reader.Item("IngressiResidui")) Then
                            ' Additions are added on top of the subscriptions. For example, 5 left
                            ' on subscriptions and 3 on additions shows 8.
                            If Reader.Item("IngressiResidui") > 0 Then Residui += Reader.Item("IngressiResidui")
                        End If
                    Loop
                End If

                Reader.Close()

                Nome_Struttura = DLookupQ("Descrizione", "Anagrafica_Strutture", "Codice_Struttura=" & CChrQ(Codice_Struttura), Nothing)
                ' The structure description is cut to its first 20 characters before it goes into
                ' the message.
                Nome_Struttura = Left(Nome_Struttura, 20)

                ' The text is a Chr(12) followed by pipe-separated fields: Nome, Cognome, the
                ' structure name and the residue, for example "NOME|COGNOME|Pool|RESIDUO: 8". Its
                ' result goes to Ritorno, not to this function's return value.
                Ritorno = Buffer_Terminali(1, nTerm, Chr(12) & Nome & "|" & Cognome & "|" & Nome_Struttura & "|RESIDUO: " & Residui, 0, Nothing, 0, 0)

            ElseIf op = 2 Then

                Select Case AbbInt

                    Case 1
                        'VIENE INDICATO ID VERIFICANDO SOLO SE PRESENTE UN RESIDUO
                        SQL = "SELECT Sedute-SeduteFatte AS IngressiResidui " &
                              " FROM Iscrizioni_Strutture " &
                              " WHERE ID=" & Num_SqlQ(ID)

                        Reader = GetReaderFromSQL(SQL, 30)

                        If Reader.HasRows Then
                            Do While Reader.Read()
                                If Not Nullo_Vuoto(Reader.Item("IngressiResidui")) Then
                                    ' The ID picks a single row, and its remaining count is taken
                                    ' only if it is positive.
                                    If Reader.Item("IngressiResidui") > 0 Then Residui = Reader.Item("IngressiResidui")
                                End If
                            Loop
                        End If

                        Reader.Close()

                    Case 2
                        'VIENE INDICATO ID VERIFICANDO SE PRESENTE UN RESIDUO E/O SINGOLA/E        
                        '------------------------------------------- GESTIONE AGGIUNTE 
                        '               INGRESSO SINGOLO INSERITO SENZA ABBONAMENTO GIORNALIERO NE CORSO
                        SQL = "SELECT Sedute-SeduteFatte As IngressiResidui, Singola, Singola_Corsi, Singola_Servizi " &
                                 " FROM Gestione_Aggiunte " &
                                 " WHERE ID=" & Num_SqlQ(ID)

                        Reader = GetReaderFromSQL(SQL, 30)

                        If Reader.HasRows Then
                            Do While Reader.Read()

                                ' Each of these columns is assigned straight into an Integer, so a
                                ' NULL here throws and the method ends through the Catch.
                                Singola = Reader.Item("Singola")
                                Singola_Corsi = Reader.Item("Singola_Corsi")
                                Singola_Servizi = Reader.Item("Singola_Servizi")

                                ' A plain addition, with all three link fields at 0, reports its
                                ' own sessions. An addition linked to a single entry gets its
                                ' count later, from the records that booking points to.
                                If (Singola + Singola_Corsi + Singola_Servizi) = 0 Then
                                    If Not Nullo_Vuoto(Reader.Item("IngressiResidui")) Then
                                        If Reader.Item("IngressiResidui") > 0 Then Residui = Reader.Item("IngressiResidui")
                                    End If
                                End If

                            Loop
                        End If

                        Reader.Close()

                        ' Singola is matched against Booking_Clienti.ID_PivotPrenotazione, while
                        ' Singola_Corsi and Singola_Servizi are matched against the ID of their
                        ' booking tables. If more than one is nonzero, the later lookup overwrites
                        ' IDISC and IDAGG.
                        If Singola <> 0 Then

                            SQL = "SELECT ID_Iscrizione, ID_Aggiunta " &
                                  " FROM Booking_Clienti " &
                                  " WHERE ID_PivotPrenotazione=" & Num_SqlQ(Singola)

                            Reader = GetReaderFromSQL(SQL, 30)

                            If Reader.HasRows Then
                                Do While Reader.Read()
                                    IDISC = Reader.Item("ID_Iscrizione")
                                    IDAGG = Reader.Item("ID_Aggiunta")
                                Loop
                            End If

                            Reader.Close()

                        End If

                        If Singola_Corsi <> 0 Then

                            SQL = "SELECT ID_Iscrizione, ID_Aggiunta " &
                                  " FROM Gestione_Prenotazioni_Corsi " &
                                  " WHERE ID=" & Num_SqlQ(Singola_Corsi)

                            Reader = GetReaderFromSQL(SQL, 30)

                            If Reader.HasRows Then
                                Do While Reader.Read()
                                    IDISC = Reader.Item("ID_Iscrizione")
                                    IDAGG = Reader.Item("ID_Aggiunta")
                                Loop
                            End If

                            Reader.Close()

                        End If

                        If Singola_Servizi <> 0 Then

                            SQL = "SELECT ID_Iscrizione, ID_Aggiunta " &
                                  " FROM Gestione_Prenotazioni_Servizi " &
                                  " WHERE ID=" & Num_SqlQ(Singola_Servizi)

                            Reader = GetReaderFromSQL(SQL, 30)

                            If Reader.HasRows Then
                                Do While Reader.Read()
                                    IDISC = Reader.Item("ID_Iscrizione")
                                    IDAGG = Reader.Item("ID_Aggiunta")
                                Loop
                            End If

                            Reader.Close()

                        End If

                        ' Residui is still 0 on this path, because a linked addition skipped the
                        ' earlier assignment. The count then becomes the subscription's remaining
                        ' sessions plus the addition's. For example, IDISC with 4 left and IDAGG
                        ' with 2 gives 6.
                        If IDISC <> 0 Or IDAGG <> 0 Then

                            If IDISC <> 0 Then
                                SQL = "SELECT Sedute-SeduteFatte AS IngressiResidui " &
                                      " FROM Iscrizioni_Strutture " &
                                      " WHERE ID=" & Num_SqlQ(IDISC)

                                Reader = GetReaderFromSQL(SQL, 30)

                                If Reader.HasRows Then
                                    Do While Reader.Read()
                                        If Not Nullo_Vuoto(Reader.Item("IngressiResidui")) Then
                                            If Reader.Item("IngressiResidui") > 0 Then Residui = Reader.Item("IngressiResidui")
                                        End If
                                    Loop
                                End If

                                Reader.Close()
                            End If

                            If IDAGG <> 0 Then
                                SQL = "SELECT Sedute-SeduteFatte As IngressiResidui " &
                                      " FROM Gestione_Aggiunte " &
                                      " WHERE ID=" & Num_SqlQ(IDAGG)

                                Reader = GetReaderFromSQL(SQL, 30)

                                If Reader.HasRows Then
                                    Do While Reader.Read()
                                        If Not Nullo_Vuoto(Reader.Item("IngressiResidui")) Then
                                            ' Unlike the subscription read above, this one adds to
                                            ' Residui instead of replacing it.
                                            If Reader.Item("IngressiResidui") > 0 Then Residui += Reader.Item("IngressiResidui")
                                        End If
                                    Loop
                                End If

                                Reader.Close()
                            End If

                        End If

                End Select

                ' Only mode 2 sets the return value. Mode 1 returns the default and delivers its
                ' figure through the terminal buffer instead.
                Visualizza_Ingressi_Residui = Residui

            End If

        Catch ex As Exception
            ' After an exception, mode 2 returns 0, because Residui is assigned only after the
            ' Select ends.
            sError_Glo &= GetErrorLog(ex)
        End Try

    End Function

End Class
