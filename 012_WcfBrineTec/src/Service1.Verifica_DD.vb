' Decides, for an entry attempt, how often a customer may come in and whether the entry is
' blocked, by reading limits and suspensions from the database through the class's SQL helpers.
' Verifica_DD is driven by op. Ops 1, 2, 4 and 5 load a frequency limit, an interval ID and a stay
' time from the subscription, package or per-structure tables into ByRef arguments. Op 3 counts
' presences in the interval and compares the count with the limit. Op 3 reads FrequenzaDD and
' IntervalloDD as inputs, so the caller must pass back the values that an earlier loading op
' produced.
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Net.Mail
Imports System.Web
Imports RestSharp

Partial Public Class Service1
    Implements IService1

#Region "Variabili"

    ''' <summary>
    ''' Set by ops 1 and 2 of Verifica_DD and kept on the instance between calls; ops 3, 4 and 5
    ''' leave it unchanged, so it reflects the last subscription or package suspension check.
    ''' </summary>
    Dim ClienteSospTerm As Boolean
#End Region

#Region "Controlli frequenza accessi"
    ''' <summary>
    ''' Results travel through the ByRef arguments. Codice_Pacchetto is ByVal, so the reassignments
    ''' inside only change the local copy used to build the queries.
    ''' </summary>
    Private Function Verifica_DD(ByVal op As Integer,
                                 ByRef FrequenzaDD As Object,
                                 ByRef IntervalloDD As Object,
                                 ByRef DDRiga As Object,
                                 ByRef Tempo_Permanenza As Object,
                                 ByRef MessaggioTerm As Object,
                                 ByVal Codice_Pacchetto As Object,
                                 ByVal Codice_PacchettoM As Object,
                                 ByVal StrutturaIngresso As Object,
                                 ByVal IscrAttiva As Object,
                                 ByVal Attivita As Object,
                                 ByVal Codice_Abbonamento As Object,
                                 ByVal IDAggiunta As Object,
                                 ByVal IngressoS As Object,
                                 ByVal Codice As Object,
                                 ByRef ClienteFuoriOrario As Object,
                                 ByRef FOrario As Object,
                                 ByVal Esterna As Object) As Object
        'op=1 Limite frequenza in abbonamento
        'op=2 Limite frequenza in pacchetto
        'op=3 Controllo frequenza precedente
        'op=4 Limite frequenza in abbonamento su struttura
        'op=5 Limite frequenza in pacchetto su struttura

        Dim UltimaPres As Object = Nothing

        ' Any exception, including a failed query, is appended to sError_Glo instead of
        ' propagating, so ByRef values set before the failure stay as they were left.
        Try
            Dim v1, v2, v3, v4

            Select Case op
                Case 1
                    ' Limits are reset first so that a missing row, or Esterna equal to zero,
                    ' leaves them at 0 rather than at the caller's previous values.
                    FrequenzaDD = 0
                    IntervalloDD = 0
                    Tempo_Permanenza = 0
                    If Esterna <> 0 Then
                        SQL = "SELECT TOP 1 FrequenzaDD, ID_Intervallo, Tempo_Permanenza " &
                        " FROM Anagrafica_Abbonamenti " &
                        " WHERE Codice_Abbonamento=" & CChrQ(Codice_Abbonamento)
                        Dim reader As SqlClient.SqlDataReader = GetReaderFromSQL(SQL, 30)
                        If reader.HasRows = True Then
                            ' TOP 1 yields at most one row, so the loop assigns the three limits
                            ' once at most.
                            While reader.Read
                                FrequenzaDD = reader("FrequenzaDD")
                                IntervalloDD = reader("ID_Intervallo")
                                Tempo_Permanenza = reader("Tempo_Permanenza")
                            End While
                        End If
                        reader.Close()
                    End If
                    ' A suspension is active when it started on or before today and either ends
                    ' today or later or has no end date. A match sets MessaggioTerm to 3 and sets
                    ' the shared flag.
                    If DExistsQ("*", "Gestione_Sospensioni",
                               "Codice_Iscrizione=" & CChrQ(IscrAttiva) & " And Data_Inizio_Sospensione<=" & Data_SqlQ(Today) & " And (Data_Fine_Sospensione>=" & Data_SqlQ(Today) & " Or Data_Fine_Sospensione Is Null)") > 0 Then
                        MessaggioTerm = 3
                        ClienteSospTerm = True
                    Else
                        ClienteSospTerm = False
                    End If
                Case 2
                    FrequenzaDD = 0
                    IntervalloDD = 0
                    Tempo_Permanenza = 0
                    ' A multiple-package code takes precedence over the single package code. Only
                    ' the multiple-package table is read here, so a plain package leaves the
                    ' limits at 0.
                    If Not Nullo_Vuoto(Codice_PacchettoM) Then
                        Codice_Pacchetto = Codice_PacchettoM
                        If Esterna <> 0 Then
                            SQL = "SELECT TOP 1 FrequenzaDD, ID_Intervallo, Tempo_Permanenza " &
                             " FROM Anagrafica_Pacchetti_Multipli " &
                             " WHERE Codice_PacchettoM=" & CChrQ(Codice_Pacchetto)
                            Dim reader As SqlClient.SqlDataReader = GetReaderFromSQL(SQL, 30)
                            If reader.HasRows = True Then
                                While reader.Read
                                    FrequenzaDD = reader("FrequenzaDD")
                                    IntervalloDD = reader("ID_Intervallo")
                                    Tempo_Permanenza = reader("Tempo_Permanenza")
                                End While
                            End If
                            reader.Close()
                        End If
                    Else
                        If Not Nullo_Vuoto(Codice_Pacchetto) Then
                            Codice_Pacchetto = Codice_Pacchetto
                        End If
                    End If
                    ' The add-on row's ID_Pacchetto decides where suspensions are looked up: zero
                    ' means against the add-on itself, and any other value means against that
                    ' package.
                    v4 = DLookupQ("ID_Pacchetto", "Gestione_Aggiunte", "ID=" & Num_SqlQ(IDAggiunta), Nothing)
                    If v4 = 0 Then
                        If DExistsQ("*", "Gestione_Sospensioni",
                           "ID_Aggiunta=" & Num_SqlQ(IDAggiunta) & " And Data_Inizio_Sospensione<=" & Data_SqlQ(Today) & " And (Data_Fine_Sospensione>=" & Data_SqlQ(Today) & " Or Data_Fine_Sospensione Is Null)") > 0 Then
                            MessaggioTerm = 3
                            ClienteSospTerm = True
                        Else
                            ClienteSospTerm = False
                        End If
                    Else
                        If DExistsQ("*", "Gestione_Sospensioni",
                           "ID_Pacchetto=" & Num_SqlQ(v4) & " And Data_Inizio_Sospensione<=" & Data_SqlQ(Today) & " And (Data_Fine_Sospensione>=" & Data_SqlQ(Today) & " Or Data_Fine_Sospensione Is Null)") > 0 Then
                            MessaggioTerm = 3
                            ClienteSospTerm = True
                        Else
                            ClienteSospTerm = False
                        End If
                    End If
                Case 3
                    ' Finds the customer's latest presence date, joining on both the presence ID
                    ' and the customer code so that only structure rows of the same customer
                    ' count.
                    SQL = "SELECT Max(Presenze.Data_Presenza) AS UltimaPres " &
                        " FROM Presenze" &
                        " INNER JOIN Presenze_Strutture ON Presenze.ID_Presenza=Presenze_Strutture.ID_Presenza AND Presenze.Codice_Cliente=Presenze_Strutture.Codice_Cliente "
                    ' Without IngressoS the search is scoped to the active enrollment. With it,
                    ' the search is scoped to the package linked to the add-on, or to the add-on
                    ' itself when that lookup gives 0 or less. In both cases an optional structure
                    ' code narrows the search further.
                    If Not IngressoS Then
                        SQL = SQL & "WHERE Presenze.Codice_Cliente=" & CChrQ(Codice) & " AND Presenze_Strutture.Iscrizione=" & CChrQ(IscrAttiva)
                        If Not Nullo_Vuoto(StrutturaIngresso) Then
                            SQL = SQL & " AND Presenze_Strutture.Codice_Struttura=" & CChrQ(StrutturaIngresso)
                        End If
                    Else
                        v4 = DLookupQ("ID_Pacchetto", "Gestione_Aggiunte", "ID=" & Num_SqlQ(IDAggiunta), Nothing)
                        If v4 > 0 Then
                            SQL = SQL & "WHERE Presenze.Codice_Cliente=" & CChrQ(Codice) & " AND Presenze_Strutture.ID_Pacchetto=" & Num_SqlQ(v4)
                        Else
                            SQL = SQL & "WHERE Presenze.Codice_Cliente=" & CChrQ(Codice) & " AND Presenze_Strutture.ID_Aggiunta=" & Num_SqlQ(IDAggiunta)
                        End If
                        If Not Nullo_Vuoto(StrutturaIngresso) Then
                            SQL = SQL & " AND Presenze_Strutture.Codice_Struttura=" & CChrQ(StrutturaIngresso)
                        End If
                    End If
                    Dim reader As SqlClient.SqlDataReader = GetReaderFromSQL(SQL, 30)
                    If reader.HasRows = True Then
                        While reader.Read
                            UltimaPres = reader("UltimaPres")
                        End While
                    End If
                    reader.Close()
                    ' With no earlier presence the frequency check is skipped entirely, so a
                    ' customer's first entry is never flagged here.
                    If Not Nullo_Vuoto(UltimaPres) Then
                        ' v1 and v2 bound the counting period derived from the interval ID that an
                        ' earlier op placed in IntervalloDD.
                        v1 = Cerca_Data_Inizio(IntervalloDD)
                        v2 = Cerca_Data_Fine(IntervalloDD)
                        If Not IngressoS Then
                            ' The setting at index 188 selects the counter that includes bookings.
                            ' The enrollment or the add-on ID is passed depending on IngressoS,
                            ' matching the scope used for the date query above.
                            If Impostazioni(188) Then
                                v3 = Conta_Presenze_Prenotazioni_Periodo(Codice, IntervalloDD, v1, v2, IscrAttiva, 0, StrutturaIngresso, 0)
                            Else
                                v3 = Conta_Presenze_Periodo(Codice, IntervalloDD, v1, v2, IscrAttiva, 0, StrutturaIngresso, 0)
                            End If
                        Else
                            If Impostazioni(188) Then
                                v3 = Conta_Presenze_Prenotazioni_Periodo(Codice, IntervalloDD, v1, v2, Nothing, IDAggiunta, StrutturaIngresso, 0)
                            Else
                                v3 = Conta_Presenze_Periodo(Codice, IntervalloDD, v1, v2, Nothing, IDAggiunta, StrutturaIngresso, 0)
                            End If
                        End If
                        ' The limit is reached when the count equals it. With FrequenzaDD = 3 and
                        ' three counted presences, 3 >= 3 sets MessaggioTerm to 2 and sets both
                        ' out-of-hours flags. A FrequenzaDD of 0 is met by any count.
                        If v3 >= FrequenzaDD Then
                            MessaggioTerm = 2
                            ClienteFuoriOrario = True
                            FOrario = True
                        End If
                    End If
                Case 4
                    FrequenzaDD = 0
                    IntervalloDD = 0
                    Tempo_Permanenza = 0
                    ' Per-structure subscription limits are keyed by subscription and entry
                    ' structure. Unlike op 1, this query runs regardless of Esterna.
                    SQL = "SELECT TOP 1 FrequenzaDD, ID_Intervallo, Tempo_Permanenza " &
                    " FROM Abbonamenti_Strutture " &
                    " WHERE Codice_Abbonamento=" & CChrQ(Codice_Abbonamento) & " And Codice_Struttura=" & CChrQ(StrutturaIngresso)
                    Dim reader As SqlClient.SqlDataReader = GetReaderFromSQL(SQL, 30)
                    If reader.HasRows = True Then
                        While reader.Read
                            ' DDRiga is set to True only when a row exists; with no row it keeps
                            ' whatever value the caller passed in.
                            DDRiga = True
                            FrequenzaDD = reader("FrequenzaDD")
                            IntervalloDD = reader("ID_Intervallo")
                            Tempo_Permanenza = reader("Tempo_Permanenza")
                        End While
                    End If
                    reader.Close()
                Case 5
                    FrequenzaDD = 0
                    IntervalloDD = 0
                    Tempo_Permanenza = 0
                    If Not Nullo_Vuoto(Codice_PacchettoM) Then
                        Codice_Pacchetto = Codice_PacchettoM
                        ' Here the structure filter uses Attivita rather than StrutturaIngresso as
                        ' the structure code.
                        SQL = "SELECT TOP 1 FrequenzaDD, ID_Intervallo, Tempo_Permanenza " &
                        " FROM Strutture_Pacchetti_Multipli " &
                        " WHERE Codice_PacchettoM=" & CChrQ(Codice_Pacchetto) & " And Codice_Struttura=" & CChrQ(Attivita)
                        Dim reader As SqlClient.SqlDataReader = GetReaderFromSQL(SQL, 30)
                        If reader.HasRows = True Then
                            While reader.Read
                                DDRiga = True
                                FrequenzaDD = reader("FrequenzaDD")
                                IntervalloDD = reader("ID_Intervallo")
                                Tempo_Permanenza = reader("Tempo_Permanenza")
                            End While
                        End If
                        reader.Close()
                    ElseIf Not Nullo_Vuoto(Codice_Pacchetto) Then
                        Codice_Pacchetto = Codice_Pacchetto
                        SQL = "SELECT TOP 1 FrequenzaDD, ID_Intervallo, Tempo_Permanenza  " &
                    " FROM Anagrafica_Pacchetti " &
                    " WHERE Codice_Pacchetto=" & CChrQ(Codice_Pacchetto) & " And Codice_Struttura=" & CChrQ(Attivita)
                        Dim reader As SqlClient.SqlDataReader = GetReaderFromSQL(SQL, 30)
                        If reader.HasRows = True Then
                            While reader.Read
                                DDRiga = True
                                FrequenzaDD = reader("FrequenzaDD")
                                IntervalloDD = reader("ID_Intervallo")
                                Tempo_Permanenza = reader("Tempo_Permanenza")
                            End While
                        End If
                        reader.Close()
                    Else
                        ' With neither package code, DDRiga is still set to True while the limits
                        ' stay at 0 from the reset above.
                        Codice_Pacchetto = Nothing
                        DDRiga = True
                        FrequenzaDD = FrequenzaDD
                        IntervalloDD = IntervalloDD
                    End If
            End Select
        Catch ex As Exception
            sError_Glo += ModErrorLog.GetErrorLog(ex)
        End Try
    End Function
#End Region

End Class
