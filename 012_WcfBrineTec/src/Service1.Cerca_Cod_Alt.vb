' Resolves a scanned or typed code to a customer, staff member, visitor or article code by
' querying a series of tables in a fixed order, and records a permitted entry for customers with a
' fixed-expiry subscription. Cerca_Cod_Alt may fill Note_Tessera_Glo from an additional card, and
' Ingresso_ScadenzeFisse later writes that value, together with Codice_Tessera_Glo, into the
' attendance row. The settings array Impostazioni shapes both paths: one entry decides whether
' codes are searched at all, others set grace days after expiry. Errors from either method are
' appended to sError_Glo rather than raised to the caller.
Imports System.ServiceModel
Imports System.ServiceModel.Activation
Imports System.Security.Cryptography
Imports System.Reflection.Emit
Imports System.IO.Ports
Imports RestSharp
Imports System.Timers
Imports System.Reflection.Assembly
Imports System.Drawing

Partial Public Class Service1
    Implements IService1
#Region "Variabili"
   
    ''' <summary>
    ''' Read as a flag: when access is denied and this is truthy, relay 2 is triggered.
    ''' </summary>
    Dim SegnaleStop As Object
    ''' <summary>
    ''' Read as a flag: when access is granted and this is truthy, relay 1 is triggered.
    ''' </summary>
    Dim SegnaleVai As Object
    ''' <summary>
    ''' Terminal number used for the access log, the terminal message buffer and the IndTerminale
    ''' column of Presenze.
    ''' </summary>
    Dim nTerm As Integer
    ''' <summary>
    ''' Passed to Attiva_Rele and compared with 1, 2 and 6 to decide which terminals receive a text
    ''' message.
    ''' </summary>
    Dim TipoTerminale As Object
    ''' <summary>
    ''' Written into Presenze.Codice_Centro for each recorded entry.
    ''' </summary>
    Dim Codice_Centro_DB
    ''' <summary>
    ''' Settings read by position: entry 18 controls whether unprefixed codes are searched, and
    ''' entries 23, 24, 33, 113, 114 and 115 give grace days for fixed-expiry types 1 to 6.
    ''' </summary>
    Dim Impostazioni() As Object
    ''' <summary>
    ''' Written into Presenze.Codice_Tessera for each recorded entry.
    ''' </summary>
    Dim Codice_Tessera_Glo As String
    ''' <summary>
    ''' Set by Cerca_Cod_Alt only when a matching additional card has non-null notes; otherwise it
    ''' keeps whatever value it held before, and that value goes into Presenze.
    ''' </summary>
    Dim Note_Tessera_Glo As String
    ''' <summary>
    ''' Receives the result of each helper call; every call overwrites it.
    ''' </summary>
    Dim Ritorno As Short

#End Region
#Region "FUNZIONI_1"
    

    ''' <summary>
    ''' Returns the code a scanned value stands for and, through the ByRef arguments, the matching
    ''' surname and first name. Prefixed codes, or any code when Impostazioni(18) is 0, come back
    ''' unchanged; other codes go through a cascade of lookups where the first match wins. With no
    ''' match the result is Nothing and Cognome and Nome keep what the caller passed.
    ''' </summary>
    Private Function Cerca_Cod_Alt(Codice_Alternativo As String, Optional ByRef Cognome As Object = Nothing, Optional ByRef Nome As Object = Nothing) As String
        Dim Codice As String
        Dim Codice_Cliente As String

        Dim Trovato As Boolean
        Dim PrimeDueLettere As Object
        Dim Parentesi As Object
        Dim Adesso_Sql As Object

        Try
            ' Server time is read first so that the QR expiry check compares against the database
            ' clock.
            PrimeDueLettere = Left(Codice_Alternativo, 2)
            SQL = "SELECT convert(datetime,getdate(),108)"
            Dim rAdesso As SqlClient.SqlDataReader = GetReaderFromSQL(SQL, 30)
            If rAdesso.HasRows Then
                While rAdesso.Read()
                    Adesso_Sql = rAdesso.Item(0)
                End While
            End If
            rAdesso.Close()
            ' The direct path is taken for the eight listed prefixes, and for every code when
            ' setting 18 is zero.
            If (PrimeDueLettere = "ET") Or (PrimeDueLettere = "FI") Or (PrimeDueLettere = "ME") Or (PrimeDueLettere = "IS") Or (PrimeDueLettere = "CO") Or (PrimeDueLettere = "OP") Or (PrimeDueLettere = "AR") Or (PrimeDueLettere = "VR") Or (Impostazioni(18) = 0) Then
                ' Only six prefixes have a lookup; AR, VR and codes let through by setting 18 skip
                ' it and leave Cognome and Nome untouched.
                Select Case PrimeDueLettere
                    Case Is = "ET"
                        SQL = "SELECT TOP 1 Codice_Estetista, Cognome, Nome FROM Anagrafica_Estetisti " & _
                                " WHERE Codice_Estetista = " & CChrQ(Codice_Alternativo)
                        Dim r4 As SqlClient.SqlDataReader = GetReaderFromSQL(SQL, 30)
                        If r4.HasRows Then
                            While r4.Read
                                Cognome = r4.Item("Cognome")
                                Nome = r4.Item("Nome")
                            End While
                        End If
                        r4.Close()
                    Case Is = "FI"
                        SQL = "SELECT TOP 1 Codice_Fisioterapista, Cognome, Nome FROM Anagrafica_Fisioterapisti " & _
                                " WHERE Codice_Fisioterapista = " & CChrQ(Codice_Alternativo)
                        Dim r5 As SqlClient.SqlDataReader = GetReaderFromSQL(SQL, 30)
                        If r5.HasRows Then
                            While r5.Read
                                Cognome = r5.Item("Cognome")
                                Nome = r5.Item("Nome")
                            End While
                        End If
                        r5.Close()
                    Case Is = "ME"
                        SQL = "SELECT TOP 1 Codice_Medico, Cognome, Nome FROM Anagrafica_Medici " & _
                                " WHERE Codice_Medico = " & CChrQ(Codice_Alternativo)
                        Dim r6 As SqlClient.SqlDataReader = GetReaderFromSQL(SQL, 30)
                        If r6.HasRows Then
                            While r6.Read
                                Cognome = r6.Item("Cognome")
                                Nome = r6.Item("Nome")
                            End While
                        End If
                        r6.Close()
                    Case Is = "IS"
                        SQL = "SELECT TOP 1 Codice_Istruttore, Cognome, Nome FROM Anagrafica_Istruttori " & _
                                " WHERE Codice_Istruttore = " & CChrQ(Codice_Alternativo)
                        Dim r7 As SqlClient.SqlDataReader = GetReaderFromSQL(SQL, 30)
                        If r7.HasRows Then
                            While r7.Read
                                Cognome = r7.Item("Cognome")
                                Nome = r7.Item("Nome")
                            End While
                        End If
                        r7.Close()
                    Case Is = "CO"
                        SQL = "SELECT TOP 1 Codice_Consulente, Cognome, Nome FROM Anagrafica_Consulenti " & _
                                " WHERE Codice_Consulente = " & CChrQ(Codice_Alternativo)
                        Dim r8 As SqlClient.SqlDataReader = GetReaderFromSQL(SQL, 30)
                        If r8.HasRows Then
                            While r8.Read
                                Cognome = r8.Item("Cognome")
                                Nome = r8.Item("Nome")
                            End While
                        End If
                        r8.Close()
                    Case Is = "OP"
                        SQL = "SELECT TOP 1 Codice_Operatore, Cognome, Nome FROM Anagrafica_Operatori " & _
                                " WHERE Codice_Operatore = " & CChrQ(Codice_Alternativo)
                        Dim r9 As SqlClient.SqlDataReader = GetReaderFromSQL(SQL, 30)
                        If r9.HasRows Then
                            While r9.Read
                                Cognome = r9.Item("Cognome")
                                Nome = r9.Item("Nome")
                            End While
                        End If
                        r9.Close()
                End Select
                ' The input is returned as is, whether or not the lookup found a row.
                Codice = Codice_Alternativo
                Return Codice
            Else
                ' Card-reader framing is stripped: a leading semicolon and a closing question mark
                ' or angle bracket. For ";12345?" the question mark is at position 7, so Mid takes
                ' 5 characters from position 2, giving "12345"; for ";12345>" there is no question
                ' mark, so the length 7 is used and the result is the same.
                If Left(Codice_Alternativo, 1) = ";" And (Right(Codice_Alternativo, 1) = "?" Or Right(Codice_Alternativo, 1) = ">" Or Right(Codice_Alternativo, 1) = "<") Then
                    Parentesi = InStr(1, Codice_Alternativo, "?")
                    If Parentesi = 0 Then Parentesi = Len(Codice_Alternativo)
                    Codice_Cliente = Mid(Codice_Alternativo, 2, Parentesi - 2)
                Else
                    Codice_Cliente = Codice_Alternativo
                End If
                ' The cascade order below decides priority: a code present in several tables
                ' resolves to the first one checked.
                Trovato = False
                ' A customer matches on the main code or on Codice_Bis, and the main code is
                ' returned, so an alternative code maps to the main one.
                SQL = "SELECT TOP 1 Codice_Cliente, Cognome, Nome FROM Anagrafica_Clienti " & _
                        " WHERE Codice_Cliente = " & CChrQ(Codice_Cliente) & " OR Codice_Bis = " & CChrQ(Codice_Cliente)
                Dim r As SqlClient.SqlDataReader = GetReaderFromSQL(SQL, 30)
                If r.HasRows Then
                    While r.Read
                        Trovato = True
                        Codice = r.Item("Codice_Cliente")
                        Cognome = r.Item("Cognome")
                        Nome = r.Item("Nome")
                    End While
                End If
                r.Close()
                If Trovato Then Return Codice
                ' An additional card returns its owner's customer code; its notes are copied to
                ' Note_Tessera_Glo only when not null.
                SQL = "SELECT TOP 1 Tessere_Aggiuntive.Codice_Cliente, Anagrafica_Clienti.Cognome, Anagrafica_Clienti.Nome, Tessere_Aggiuntive.Notes " & _
                         " FROM Anagrafica_Clienti INNER JOIN Tessere_Aggiuntive ON Anagrafica_Clienti.Codice_Cliente=Tessere_Aggiuntive.Codice_Cliente " & _
                         " WHERE Tessere_Aggiuntive.Codice_Tessera = " & CChrQ(Codice_Cliente)
                Dim rg As SqlClient.SqlDataReader = GetReaderFromSQL(SQL, 30)
                If rg.HasRows Then
                    While rg.Read
                        Trovato = True
                        Codice = rg.Item("Codice_Cliente")
                        Cognome = rg.Item("Cognome")
                        Nome = rg.Item("Nome")
                        If Not IsDBNull(rg.Item("Notes")) Then
                            Note_Tessera_Glo = rg.Item("Notes")
                        End If
                    End While
                End If
                rg.Close()
                If Trovato Then Return Codice
                ' A QR entry matches when the customer code, QR code and device code concatenated
                ' equal the scanned text, the row was registered today and it is not yet used.
                SQL = "SELECT TOP 1 Gestione_QR_Code.Codice_Cliente, Anagrafica_Clienti.Cognome, Anagrafica_Clienti.Nome, Gestione_QR_Code.Ora_Scad " & _
                         " FROM Gestione_QR_Code INNER JOIN Anagrafica_Clienti ON Gestione_QR_Code.Codice_Cliente=Anagrafica_Clienti.Codice_Cliente " & _
                         " WHERE (Gestione_QR_Code.Codice_Cliente+Gestione_QR_Code.QR_Code+Gestione_QR_Code.Disp_Code) = " & CChrQ(Codice_Cliente) & _
                         " AND Gestione_QR_Code.Data_Reg=" & Data_SqlQ(Today) & " AND Gestione_QR_Code.Usato=0"
                Dim rc As SqlClient.SqlDataReader = GetReaderFromSQL(SQL, 30)
                If rc.HasRows Then
                    While rc.Read()
                        ' An empty expiry time means no time limit; otherwise the row counts only
                        ' while the server time is at or before Ora_Scad. An expired row leaves
                        ' Trovato false, so the search moves on to visitors.
                        If Nullo_Vuoto(rc.Item("Ora_Scad")) Then
                            Trovato = True
                            Codice = rc.Item("Codice_Cliente")
                            Cognome = rc.Item("Cognome")
                            Nome = rc.Item("Nome")
                        Else
                            If CDate(Adesso_Sql) <= CDate(rc.Item("Ora_Scad")) Then
                                Trovato = True
                                Codice = rc.Item("Codice_Cliente")
                                Cognome = rc.Item("Cognome")
                                Nome = rc.Item("Nome")
                            End If
                        End If
                    End While
                End If
                rc.Close()
                If Trovato Then
                    ' Marking the code used makes it single-use: the same conditions as the lookup
                    ' set Usato on every unused row for today with that concatenation.
                    SQL = "UPDATE Gestione_QR_Code " & _
                             " SET Usato=1 " & _
                             " WHERE (Codice_Cliente+QR_Code+Disp_Code) = " & CChrQ(Codice_Cliente) & _
                             " AND Data_Reg=" & Data_SqlQ(Today) & " AND Usato=0"
                    RunCommandFromSQL(SQL, 30)
                    Return Codice
                End If
                ' Visitors and articles return only a code; Cognome and Nome stay as the caller
                ' passed them.
                SQL = "SELECT TOP 1 Codice_Visitatore FROM Anagrafica_Visitatori " & _
                        " WHERE Codice_Visitatore = " & CChrQ(Codice_Cliente) & " OR Codice_Bis = " & CChrQ(Codice_Cliente)
                Dim rv As SqlClient.SqlDataReader = GetReaderFromSQL(SQL, 30)
                If rv.HasRows Then
                    While rv.Read
                        Trovato = True
                        Codice = rv.Item("Codice_Visitatore")
                    End While
                End If
                rv.Close()
                If Trovato Then Return Codice
                ' Staff tables follow, each matched on its code or Codice_Bis, in the order
                ' consultants, instructors, doctors, physiotherapists, operators, aestheticians.
                SQL = "SELECT TOP 1 Codice_Consulente, Cognome, Nome FROM Anagrafica_Consulenti " & _
                        " WHERE Codice_Consulente = " & CChrQ(Codice_Cliente) & " OR Codice_Bis = " & CChrQ(Codice_Cliente)
                Dim rcon As SqlClient.SqlDataReader = GetReaderFromSQL(SQL, 30)
                If rcon.HasRows Then
                    While rcon.Read
                        Trovato = True
                        Codice = rcon.Item("Codice_Consulente")
                        Cognome = rcon.Item("Cognome")
                        Nome = rcon.Item("Nome")
                    End While
                End If
                rcon.Close()
                If Trovato Then Return Codice
                SQL = "SELECT TOP 1 Codice_Istruttore, Cognome, Nome FROM Anagrafica_Istruttori " & _
                        " WHERE Codice_Istruttore = " & CChrQ(Codice_Cliente) & " OR Codice_Bis = " & CChrQ(Codice_Cliente)
                Dim ris As SqlClient.SqlDataReader = GetReaderFromSQL(SQL, 30)
                If ris.HasRows Then
                    While ris.Read
                        Trovato = True
                        Codice = ris.Item("Codice_Istruttore")
                        Cognome = ris.Item("Cognome")
                        Nome = ris.Item("Nome")
                    End While
                End If
                ris.Close()
                If Trovato Then Return Codice
                SQL = "SELECT TOP 1 Codice_Medico, Cognome, Nome FROM Anagrafica_Medici " & _
                        " WHERE Codice_Medico = " & CChrQ(Codice_Cliente) & " OR Codice_Bis = " & CChrQ(Codice_Cliente)
                Dim rme As SqlClient.SqlDataReader = GetReaderFromSQL(SQL, 30)
                If rme.HasRows Then
                    While rme.Read
                        Trovato = True
                        Codice = rme.Item("Codice_Medico")
                        Cognome = rme.Item("Cognome")
                        Nome = rme.Item("Nome")
                    End While
                End If
                rme.Close()
                If Trovato Then Return Codice
                SQL = "SELECT TOP 1 Codice_Fisioterapista, Cognome, Nome FROM Anagrafica_Fisioterapisti " & _
                        " WHERE Codice_Fisioterapista = " & CChrQ(Codice_Cliente) & " OR Codice_Bis = " & CChrQ(Codice_Cliente)
                Dim rfi As SqlClient.SqlDataReader = GetReaderFromSQL(SQL, 30)
                If rfi.HasRows Then
                    While rfi.Read
                        Trovato = True
                        Codice = rfi.Item("Codice_Fisioterapista")
                        Cognome = rfi.Item("Cognome")
                        Nome = rfi.Item("Nome")
                    End While
                End If
                rfi.Close()
                If Trovato Then Return Codice
                SQL = "SELECT TOP 1 Codice_Operatore, Cognome, Nome FROM Anagrafica_Operatori " & _
                        " WHERE Codice_Operatore = " & CChrQ(Codice_Cliente) & " OR Codice_Bis = " & CChrQ(Codice_Cliente)
                Dim rop As SqlClient.SqlDataReader = GetReaderFromSQL(SQL, 30)
                If rop.HasRows Then
                    While rop.Read
                        Trovato = True
                        Codice = rop.Item("Codice_Operatore")
                        Cognome = rop.Item("Cognome")
                        Nome = rop.Item("Nome")
                    End While
                End If
                rop.Close()
                If Trovato Then Return Codice
                SQL = "SELECT TOP 1 Codice_Estetista, Cognome, Nome FROM Anagrafica_Estetisti " & _
                        " WHERE Codice_Estetista = " & CChrQ(Codice_Cliente) & " OR Codice_Bis = " & CChrQ(Codice_Cliente)
                Dim r1 As SqlClient.SqlDataReader = GetReaderFromSQL(SQL, 30)
                If r1.HasRows Then
                    While r1.Read
                        Trovato = True
                        Codice = r1.Item("Codice_Estetista")
                        Cognome = r1.Item("Cognome")
                        Nome = r1.Item("Nome")
                    End While
                End If
                r1.Close()
                If Trovato Then Return Codice
                ' Articles are the last fallback; when they also miss, Codice is still Nothing.
                SQL = "SELECT TOP 1 Codice_Articolo FROM Anagrafica_Articoli " & _
                        " WHERE Codice_Articolo = " & CChrQ(Codice_Cliente) & " OR Codice_Bis = " & CChrQ(Codice_Cliente)
                Dim r2 As SqlClient.SqlDataReader = GetReaderFromSQL(SQL, 30)
                If r2.HasRows Then
                    While r2.Read
                        Trovato = True
                        Codice = r2.Item("Codice_Articolo")
                    End While
                End If
                r2.Close()
            End If
        Catch ex As Exception
            ' After an error the function returns whatever Codice held when the error occurred.
            sError_Glo &= GetErrorLog(ex)
        End Try
        Return Codice
    End Function
    ''' <summary>
    ''' Logs an access attempt, checks whether the customer holds a paid fixed-expiry subscription
    ''' that allows entry now, signals the terminal with relays and messages, and on success records
    ''' an attendance row with a new counter value. It returns 0 on every path, so callers learn the
    ''' outcome only through the side effects.
    ''' </summary>
    Private Function Ingresso_ScadenzeFisse(Codice_Cliente As String, Codice_Tessera As Object) As Integer
        Dim Trovato As Boolean
        Dim sp As Short

        Try
            ' An empty or null customer code exits at once with 0, before any logging.
            If Nullo_Vuoto(Codice_Cliente) Then Exit Function
            Dim Terminale_Loc As Object = nTerm
            ' Every attempt is logged before validity is checked, so denied entries are logged
            ' too.
            Ritorno = Log_Terminali(Codice_Cliente, Terminale_Loc, Nothing, Codice_Tessera, 1, 0)
            ' The period runs from Data_Rinnovo to Data_Scadenza plus grace days chosen by expiry
            ' type; for type 2 with Impostazioni(24) equal to 5, entry stays allowed for five days
            ' after Data_Scadenza. A type outside 1 to 6 makes the CASE yield NULL, so BETWEEN
            ' fails and entry is denied.
            SQL = "SELECT TOP 1 Tabella_ScadenzeFisse.Tipo_Scadenza " & _
                       " FROM AnagraficaC_Clienti INNER JOIN Tabella_ScadenzeFisse ON AnagraficaC_Clienti.Tipo_Certificato=Tabella_ScadenzeFisse.Tipo_Scadenza " & _
                       " WHERE Tabella_ScadenzeFisse.Ingresso<>0 AND AnagraficaC_Clienti.Codice_Cliente=" & CChrQ(Codice_Cliente) & " AND AnagraficaC_Clienti.Pagato<>0" & _
                       " AND GetDate() BETWEEN AnagraficaC_Clienti.Data_Rinnovo AND  CASE Tabella_ScadenzeFisse.Tipo_Scadenza " & _
                                                                                " WHEN 1 THEN DATEADD(day," & Impostazioni(23) & ", AnagraficaC_Clienti.Data_Scadenza) " & _
                                                                                " WHEN 2 THEN DATEADD(day," & Impostazioni(24) & ", AnagraficaC_Clienti.Data_Scadenza) " & _
                                                                                " WHEN 3 THEN DATEADD(day," & Impostazioni(33) & ", AnagraficaC_Clienti.Data_Scadenza) " & _
                                                                                " WHEN 4 THEN DATEADD(day," & Impostazioni(113) & ", AnagraficaC_Clienti.Data_Scadenza) " & _
                                                                                " WHEN 5 THEN DATEADD(day," & Impostazioni(114) & ", AnagraficaC_Clienti.Data_Scadenza) " & _
                                                                                " WHEN 6 THEN DATEADD(day," & Impostazioni(115) & ", AnagraficaC_Clienti.Data_Scadenza) " & _
                                                                                "END"
            Dim rs As SqlClient.SqlDataReader = GetReaderFromSQL(SQL, 30)
            ' Only the existence of a row matters; no column is read.
            If rs.HasRows Then
                Trovato = True
            End If
            rs.Close()
            If Trovato Then
                ' Terminal types 1, 2 and 6 get the OK text, preceded by Chr(12).
                If SegnaleVai Then Ritorno = Attiva_Rele(1, TipoTerminale)
                If TipoTerminale = 1 Or TipoTerminale = 2 Or TipoTerminale = 6 Then Ritorno = Buffer_Terminali(1, Terminale_Loc, Chr(12) & "OK|ABILITATO", 2, Nothing, 0, 0)
            Else
                ' On denial only terminal type 6 receives a text; the others get at most the relay
                ' signal.
                If SegnaleStop Then Ritorno = Attiva_Rele(2, TipoTerminale)
                If TipoTerminale = 6 Then Ritorno = Buffer_Terminali(1, Terminale_Loc, Chr(12) & "STOP|NON ABILITATO", 2, Nothing, 0, 0)
            End If
            If Trovato Then
                ' sp records whether semaphore 103 is held, so the error handler knows whether to
                ' release it.
                sp = 1
                Ritorno = Semaphore(103, True)
                sp = 2
                ' Reading the counter and writing it back happen under the semaphore, so
                ' concurrent entries cannot take the same value.
                Dim Cont As Object = Num_Contatore(2, 22) + 1
                Dim Esiste_Contatore As Boolean = False
                ' A missing type 22 row is inserted starting at 1. Otherwise the existing row is
                ' updated.
                If DExistsQ("*", "Contatori", "Cd_Tipo=22") = 0 Then
                    Esiste_Contatore = True
                    Cont = 1
                End If
                If Esiste_Contatore Then
                    SQL = "INSERT INTO Contatori (Cd_Tipo,ContatoreN) "
                    SQL = SQL & "VALUES (22," & Num_SqlQ(Cont) & ")"
                    RunCommandFromSQL(SQL, 30)
                Else
                    SQL = "UPDATE Contatori SET ContatoreN = " & Num_SqlQ(Cont)
                    SQL = SQL & " WHERE Cd_Tipo = 22"
                    RunCommandFromSQL(SQL, 30)
                End If
                Ritorno = Semaphore(103, False)
                sp = 1
                ' The new counter value becomes ID_Presenza, and the card fields come from the
                ' shared globals.
                SQL = "INSERT INTO Presenze (ID_Presenza,Codice_Cliente, Data_Presenza, Ora_Presenza, Fuori_Orario, Iscrizione_Scaduta, Ex_Terminali, Codice_Centro, IndTerminale, Codice_Tessera, Note_Tessera) "
                SQL = SQL & "VALUES (" & Num_SqlQ(Cont) & "," & CChrQ(Codice_Cliente) & ", " & Data_SqlQ(Today) & ", " & Ora_SqlG(TimeOfDay) & ", 0, 0, 0, " & CChrQ(Codice_Centro_DB) & ", " & Terminale_Loc & ", " & CChrQ(Codice_Tessera_Glo) & ", " & CChrQ(Note_Tessera_Glo) & ") "
                RunCommandFromSQL(SQL, 30)

            End If
            ' Success returns 0; the paths for empty input and for errors also end with 0.
            Return 0
        Catch ex As Exception
            ' When the failure happened while the semaphore was held, it is released here so later
            ' entries are not blocked.
            If sp = 2 Then Ritorno = Semaphore(103, False)
            sError_Glo &= GetErrorLog(ex)
        End Try
    End Function
#End Region
End Class
