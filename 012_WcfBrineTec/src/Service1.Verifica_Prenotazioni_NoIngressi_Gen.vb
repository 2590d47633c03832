' Matches bookings that are not yet marked as used or scaled against recorded attendance entries,
' and records on each booking whether an entry was found. One UNION ALL query gathers course
' bookings (Tipo 1), service bookings (Tipo 2) and three joins of generic bookings through
' Booking_Clienti (Tipo 3), each with the same optional filters. For every row it builds a time
' window from the start hour minus a tolerance up to the end hour, and looks for an attendance
' entry of that member, day and activity inside it. It then marks the booking used and linked to
' the first unclaimed entry, or resets it to unused. Errors are appended to sError_Glo rather than
' raised.
Imports System.ServiceModel
Imports System.Security.Cryptography
Imports System.Data.SqlClient
Imports System.Web.Script.Serialization
Imports RestSharp
Imports System.Math


Partial Public Class Service1
    Implements IService1

    ''' <summary>
    ''' Data1 and Data2 bound Data_Prenotazione inclusively, and ClienteP and AttivitaP restrict
    ''' member and activity code. Whenever Nullo_Vuoto holds for a parameter, that filter is left
    ''' out of all five branches, so four empty parameters scan every pending booking.
    ''' </summary>
    Private Function Verifica_Prenotazioni_NoIngressi_Gen(Data1, Data2, ClienteP, AttivitaP)

        ' Both readers are declared outside the Try so the Catch block can close whichever is
        ' still open.
        Dim Rs1 As SqlDataReader = Nothing
        Dim Rs2 As SqlDataReader = Nothing

        Try

            Dim Cliente_Gen, Attivita_Gen, DataInizio_Gen, OraInizio, OraFine, ID_Gen, Tipo_Gen, InDaOra, InAOra, SottoStruttura_Gen
            Dim TabellaCnf
            Dim CampoCnf
            Dim NonEsiste
            Dim DaScalare

            ' The Tipo column tells the loop which table to update. SubStruttura is the constant 0
            ' here so that every branch yields the same eleven columns in the same order, as UNION
            ' ALL needs. Usata=0 and Ingresso_Scalato=0 keep only bookings not yet consumed.
            SQL = "SELECT 1 AS Tipo, Gestione_Prenotazioni_Corsi.ID, Gestione_Prenotazioni_Corsi.Codice_Cliente, Gestione_Prenotazioni_Corsi.Codice_Corso AS Attivita, Gestione_Prenotazioni_Corsi.Data_prenotazione, Orario_Istruttori_Corsi.DaOre, Orario_Istruttori_Corsi.AOre, 0 AS SubStruttura, Anagrafica_Corsi.Tolleranza, Gestione_Prenotazioni_Corsi.ID_Iscrizione, Gestione_Prenotazioni_Corsi.ID_Aggiunta " &
                  " FROM (Gestione_Prenotazioni_Corsi INNER JOIN Orario_Istruttori_Corsi ON Gestione_Prenotazioni_Corsi.ID_Corso=Orario_Istruttori_Corsi.ID) INNER JOIN Anagrafica_Corsi ON Gestione_Prenotazioni_Corsi.Codice_Corso=Anagrafica_Corsi.Codice_Corso " &
                  " WHERE Anagrafica_Corsi.APrenotazione=-1 AND Gestione_Prenotazioni_Corsi.Usata=0 AND Gestione_Prenotazioni_Corsi.Ingresso_Scalato=0 AND Gestione_Prenotazioni_Corsi.Enroll<>0 "

            ' Each filter is appended right after its own branch and before the next UNION ALL, so
            ' it constrains only that branch; this is why the four filters repeat for every
            ' SELECT.
            If Not Nullo_Vuoto(Data1) Then
                SQL = SQL + " AND Gestione_Prenotazioni_Corsi.Data_Prenotazione>=" & Data_SqlQ(Data1)
            End If

            If Not Nullo_Vuoto(Data2) Then
                SQL = SQL + " AND Gestione_Prenotazioni_Corsi.Data_Prenotazione<=" & Data_SqlQ(Data2)
            End If

            If Not Nullo_Vuoto(ClienteP) Then
                SQL = SQL + " AND Gestione_Prenotazioni_Corsi.Codice_Cliente=" & CChrQ(ClienteP)
            End If

            If Not Nullo_Vuoto(AttivitaP) Then
                SQL = SQL + " AND Gestione_Prenotazioni_Corsi.Codice_Corso=" & CChrQ(AttivitaP)
            End If

            ' Service bookings carry no APrenotazione condition, unlike course bookings.
            SQL = SQL + " UNION ALL SELECT 2 AS Tipo, Gestione_Prenotazioni_Servizi.ID, Gestione_Prenotazioni_Servizi.Codice_Cliente, Gestione_Prenotazioni_Servizi.Codice_Servizio AS Attivita, Gestione_Prenotazioni_Servizi.Data_Prenotazione, Orario_Servizi.DaOre, Orario_Servizi.AOre, 0 AS SubStruttura, Anagrafica_Servizi.Tolleranza, Gestione_Prenotazioni_Servizi.ID_Iscrizione, Gestione_Prenotazioni_Servizi.ID_Aggiunta " &
                  " FROM (Gestione_Prenotazioni_Servizi INNER JOIN Orario_Servizi ON Gestione_Prenotazioni_Servizi.ID_Servizio=Orario_Servizi.ID) INNER JOIN Anagrafica_Servizi ON Gestione_Prenotazioni_Servizi.Codice_Servizio=Anagrafica_Servizi.Codice_Servizio " &
                  " WHERE Gestione_Prenotazioni_Servizi.Usata=0 AND Gestione_Prenotazioni_Servizi.Ingresso_Scalato=0 AND Gestione_Prenotazioni_Servizi.Enroll<>0 "

            If Not Nullo_Vuoto(Data1) Then
                SQL = SQL + " AND Gestione_Prenotazioni_Servizi.Data_Prenotazione>=" & Data_SqlQ(Data1)
            End If

            If Not Nullo_Vuoto(Data2) Then
                SQL = SQL + " AND Gestione_Prenotazioni_Servizi.Data_Prenotazione<=" & Data_SqlQ(Data2)
            End If

            If Not Nullo_Vuoto(ClienteP) Then
                SQL = SQL + " AND Gestione_Prenotazioni_Servizi.Codice_Cliente=" & CChrQ(ClienteP)
            End If

            If Not Nullo_Vuoto(AttivitaP) Then
                SQL = SQL + " AND Gestione_Prenotazioni_Servizi.Codice_Servizio=" & CChrQ(AttivitaP)
            End If

            ' Tipo 3 rows take their ID from Gestione_Prenotazioni, not from Booking_Clienti, and
            ' the member code comes from Booking_Clienti. The Tipo 3 update later keys on
            ' ID_PivotPrenotazione for this reason. This branch takes the tolerance from the
            ' structure registry.
            SQL = SQL + " UNION ALL SELECT 3 AS Tipo, Gestione_Prenotazioni.ID, Booking_Clienti.Codice_Cliente, Gestione_Prenotazioni.Codice2 AS Attivita, Gestione_Prenotazioni.Data_Prenotazione, Gestione_Prenotazioni.DaOre, Gestione_Prenotazioni.AOre, Gestione_Prenotazioni.Cd_SubStruttura AS SubStruttura, Anagrafica_Strutture.Tolleranza, Booking_Clienti.ID_Iscrizione, Booking_Clienti.ID_Aggiunta " &
                  " FROM (Gestione_Prenotazioni INNER JOIN Booking_Clienti ON Gestione_Prenotazioni.ID=Booking_Clienti.ID_PivotPrenotazione) INNER JOIN Anagrafica_Strutture ON Gestione_Prenotazioni.Codice2=Anagrafica_Strutture.Codice_Struttura " &
                  " WHERE Anagrafica_Strutture.APrenotazione<>0 AND Booking_Clienti.Usata=0 AND Booking_Clienti.Ingresso_Scalato=0 "

            If Not Nullo_Vuoto(Data1) Then
                SQL = SQL + " AND Gestione_Prenotazioni.Data_Prenotazione>=" & Data_SqlQ(Data1)
            End If

            If Not Nullo_Vuoto(Data2) Then
                SQL = SQL + " AND Gestione_Prenotazioni.Data_Prenotazione<=" & Data_SqlQ(Data2)
            End If

            If Not Nullo_Vuoto(ClienteP) Then
                SQL = SQL + " AND Booking_Clienti.Codice_Cliente=" & CChrQ(ClienteP)
            End If

            If Not Nullo_Vuoto(AttivitaP) Then
                SQL = SQL + " AND Gestione_Prenotazioni.Codice2=" & CChrQ(AttivitaP)
            End If

            ' This branch covers the same Tipo 3 pivot rows when Codice2 is a course code, so
            ' Tolleranza comes from Anagrafica_Corsi.
            SQL = SQL + " UNION ALL SELECT 3 AS Tipo, Gestione_Prenotazioni.ID, Booking_Clienti.Codice_Cliente, Gestione_Prenotazioni.Codice2 AS Attivita, Gestione_Prenotazioni.Data_Prenotazione, Gestione_Prenotazioni.DaOre, Gestione_Prenotazioni.AOre, Gestione_Prenotazioni.Cd_SubStruttura AS SubStruttura, Anagrafica_Corsi.Tolleranza, Booking_Clienti.ID_Iscrizione, Booking_Clienti.ID_Aggiunta " &
                  " FROM (Gestione_Prenotazioni INNER JOIN Booking_Clienti ON Gestione_Prenotazioni.ID=Booking_Clienti.ID_PivotPrenotazione) INNER JOIN Anagrafica_Corsi ON Gestione_Prenotazioni.Codice2=Anagrafica_Corsi.Codice_Corso " &
                  " WHERE Anagrafica_Corsi.APrenotazione=-1 AND Booking_Clienti.Usata=0 AND Booking_Clienti.Ingresso_Scalato=0 "

            If Not Nullo_Vuoto(Data1) Then
                SQL = SQL + " AND Gestione_Prenotazioni.Data_Prenotazione>=" & Data_SqlQ(Data1)
            End If

            If Not Nullo_Vuoto(Data2) Then
                SQL = SQL + " AND Gestione_Prenotazioni.Data_Prenotazione<=" & Data_SqlQ(Data2)
            End If

            If Not Nullo_Vuoto(ClienteP) Then
                SQL = SQL + " AND Booking_Clienti.Codice_Cliente=" & CChrQ(ClienteP)
            End If

            If Not Nullo_Vuoto(AttivitaP) Then
                SQL = SQL + " AND Gestione_Prenotazioni.Codice2=" & CChrQ(AttivitaP)
            End If

            ' This is the service variant of the Tipo 3 join, again with no APrenotazione check.
            SQL = SQL + " UNION ALL SELECT 3 AS Tipo, Gestione_Prenotazioni.ID, Booking_Clienti.Codice_Cliente, Gestione_Prenotazioni.Codice2 AS Attivita, Gestione_Prenotazioni.Data_Prenotazione, Gestione_Prenotazioni.DaOre, Gestione_Prenotazioni.AOre, Gestione_Prenotazioni.Cd_SubStruttura AS SubStruttura, Anagrafica_Servizi.Tolleranza, Booking_Clienti.ID_Iscrizione, Booking_Clienti.ID_Aggiunta " &
                  " FROM (Gestione_Prenotazioni INNER JOIN Booking_Clienti ON Gestione_Prenotazioni.ID=Booking_Clienti.ID_PivotPrenotazione) INNER JOIN Anagrafica_Servizi ON Gestione_Prenotazioni.Codice2=Anagrafica_Servizi.Codice_Servizio " &
                  " WHERE Booking_Clienti.Usata=0 AND Booking_Clienti.Ingresso_Scalato=0 "

            If Not Nullo_Vuoto(Data1) Then
                SQL = SQL + " AND Gestione_Prenotazioni.Data_Prenotazione>=" & Data_SqlQ(Data1)
            End If

            If Not Nullo_Vuoto(Data2) Then
                SQL = SQL + " AND Gestione_Prenotazioni.Data_Prenotazione<=" & Data_SqlQ(Data2)
            End If

            If Not Nullo_Vuoto(ClienteP) Then
                SQL = SQL + " AND Booking_Clienti.Codice_Cliente=" & CChrQ(ClienteP)
            End If

            If Not Nullo_Vuoto(AttivitaP) Then
                SQL = SQL + " AND Gestione_Prenotazioni.Codice2=" & CChrQ(AttivitaP)
            End If

            ' Rs1 stays open for the whole loop, while a second reader and update commands run for
            ' each row.
            Rs1 = GetReaderFromSQL(SQL, 30)

            If Rs1.HasRows Then
                Do While Rs1.Read

                    Cliente_Gen = Rs1("Codice_Cliente")
                    Attivita_Gen = Rs1("Attivita")
                    DataInizio_Gen = Rs1("Data_Prenotazione")
                    InDaOra = Rs1("DaOre")
                    InAOra = Rs1("AOre")
                    ID_Gen = Rs1("ID")
                    Tipo_Gen = Rs1("Tipo")
                    SottoStruttura_Gen = Rs1("SubStruttura")
                    ' NonEsiste is reset for each booking so a match found for the previous row
                    ' cannot carry over. DaScalare is read only when NonEsiste is True, and both
                    ' are set together.
                    NonEsiste = False

                    ' The window starts a number of minutes ("n") before DaOre and ends at AOre
                    ' with no tolerance. For example, DaOre 09:00 and Tolleranza 15 give 08:45 to
                    ' 10:00. A Tolleranza of 0 or less uses Impostazioni(37) minutes instead.
                    If Rs1("Tolleranza") > 0 Then
                        OraInizio = DateAddBW("n", -Rs1("Tolleranza"), Rs1("DaOre"))
                        OraFine = Rs1("AOre")
                    Else
                        OraInizio = DateAddBW("n", -Impostazioni(37), Rs1("DaOre"))
                        OraFine = Rs1("AOre")
                    End If

                    ' The query emits only Tipo 1, 2 or 3, so one of these cases always applies.
                    ' The pair chosen names the table and key column that the later UPDATE uses to
                    ' reach this booking.
                    Select Case Tipo_Gen
                        Case 1
                            TabellaCnf = "Gestione_Prenotazioni_Corsi"
                            CampoCnf = "ID"
                        Case 2
                            TabellaCnf = "Gestione_Prenotazioni_Servizi"
                            CampoCnf = "ID"
                        Case 3
                            TabellaCnf = "Booking_Clienti"
                            CampoCnf = "ID_PivotPrenotazione"
                    End Select

                    ' Attivita is compared with Presenze_Strutture.Codice_Struttura for every
                    ' Tipo, course and service bookings included. BETWEEN includes both ends, so
                    ' an entry at exactly OraInizio or OraFine counts.
                    SQL = "SELECT Presenze.ID_Presenza " &
                       " FROM Presenze INNER JOIN Presenze_Strutture ON Presenze.ID_Presenza=Presenze_Strutture.ID_Presenza " &
                       " WHERE Presenze.Codice_Cliente=" & CChrQ(Cliente_Gen) & " AND Presenze.Data_Presenza=" & Data_SqlQ(DataInizio_Gen) &
                       " AND Presenze_Strutture.Codice_Struttura=" & CChrQ(Attivita_Gen) &
                       " AND Presenze_Strutture.Ora_Presenza BETWEEN " & Ora_SqlG(OraInizio) & " AND " & Ora_SqlG(OraFine)

                    ' This reader is opened while Rs1 is still positioned on the current booking.
                    Rs2 = GetReaderFromSQL(SQL, 30)
                    If Rs2.HasRows Then
                        ' An entry already stored as Ingresso on any booking of this member in the
                        ' same table counts as claimed. The first unclaimed entry read sets
                        ' NonEsiste and DaScalare and ends the loop.
                        While Rs2.Read
                            If DExistsQ("*", TabellaCnf, "Codice_Cliente=" & CChrQ(Cliente_Gen) & " And Ingresso=" & Rs2("ID_Presenza")) = 0 Then
                                NonEsiste = True
                                DaScalare = Rs2("ID_Presenza")
                                Exit While
                            Else
                                NonEsiste = False
                                DaScalare = 0
                            End If
                        End While
                    End If
                    ' Rs2 is closed for each booking before the UPDATE runs, and also when it
                    ' returned no rows.
                    Rs2.Close()

                    ' Reached with NonEsiste False when no entry fell in the window or every
                    ' entry read was already claimed.
                    If Not NonEsiste Then
                        ' The booking goes back to unused with no linked entry. Running the method
                        ' again over the same range therefore re-evaluates bookings without
                        ' leaving stale links behind.
                        SQL = "UPDATE " & TabellaCnf & " SET Usata=0, Ingresso=0 " &
                          " WHERE Codice_Cliente=" & CChrQ(Cliente_Gen) & " AND " & CampoCnf & "=" & ID_Gen
                        RunCommandFromSQL(SQL, 30)
                    Else
                        ' Usata=-1 marks the booking as used, and Ingresso stores the ID_Presenza
                        ' that was found. Because Ingresso now holds that ID, the DExistsQ check
                        ' treats the entry as claimed for this member's other bookings in the same
                        ' table.
                        SQL = "UPDATE " & TabellaCnf & " SET Usata=-1, Ingresso= " & Num_SqlQ(DaScalare) &
                          " WHERE Codice_Cliente=" & CChrQ(Cliente_Gen) & " AND " & CampoCnf & "=" & ID_Gen
                        RunCommandFromSQL(SQL, 30)
                    End If

                Loop
            End If

            ' This is the normal exit. Rs2 has already been closed inside the loop, so only Rs1
            ' needs closing here.
            Rs1.Close()
            Rs1 = Nothing
            Rs2 = Nothing

        Catch ex As Exception
            ' Any failure stops the loop at the current booking, and updates already executed stay
            ' in place. The exception is not rethrown, so a caller learns of it only through
            ' sError_Glo.
            If Rs2 IsNot Nothing AndAlso Not Rs2.IsClosed Then Rs2.Close()
            If Rs1 IsNot Nothing AndAlso Not Rs1.IsClosed Then Rs1.Close()
            sError_Glo += GetErrorLog(ex)
        End Try
    End Function

End Class
