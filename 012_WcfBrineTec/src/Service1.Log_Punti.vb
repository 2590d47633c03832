' Writes one row to the customer points log. It reads the customer's surname and name, then
' optionally the structure description and a service description picked by code prefix. It then
' inserts these with the operation code, points and today's date and time. Any exception is
' appended to sError_Glo instead of propagating, so callers never see a failure.
Imports System.Data.SqlClient
Imports System.Math
Imports Wcf_BrineTec.ModDichiarazioni
Imports Wcf_BrineTec.ModFunzioni
Imports Wcf_BrineTec.ModMail
Imports Wcf_BrineTec.ModMainSync
Imports Wcf_BrineTec.ModNotifichePush
Imports Wcf_BrineTec.ModStringhe
Imports Wcf_BrineTec.ModVarie

Imports System.ServiceModel
Imports System.ServiceModel.Description
Imports System.Xml.Serialization
Imports System.Security.Cryptography
Imports System.Web.Script.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports RestSharp
Imports RestSharp.Authenticators

Partial Public Class Service1
    Implements IService1

#Region "Log"

    ''' <summary>
    ''' Declared without a return type and never assigning a result, so it returns Nothing; it is
    ''' called only for its side effect.
    ''' </summary>
    Private Function Log_Punti(
        ByVal op As Integer,
        ByVal Codice_Cliente As Object,
        ByVal Codice_Struttura As Object,
        ByVal Punti As Object,
        ByVal Codice_Iscrizione As Object,
        ByVal ID_Pacchetto As Object,
        Optional ByVal Codice_Servizio As Object = Nothing
        )

        Try

            ' A null or empty customer code skips every lookup and the insert, so no log row is
            ' written.
            If Nullo_Vuoto(Codice_Cliente) Then Exit Function

            SQL = "SELECT TOP 1 Cognome, Nome FROM Anagrafica_Clienti WHERE Codice_Cliente=" & CChrQ(Codice_Cliente)
            Dim MyReader As SqlDataReader
            MyReader = GetReaderFromSQL(SQL, 30)
            Dim Cliente As String
            If MyReader.HasRows Then
                ' TOP 1 yields at most one row; with none, Cliente stays Nothing and is passed to
                ' CChrQ as such.
                Do While MyReader.Read
                    Cliente = MyReader.Item("Cognome") & " " & MyReader.Item("Nome")
                Loop
            End If
            MyReader.Close()

            Dim Struttura
            Dim Dati_Struttura As String
            Struttura = Nothing
            If Not Nullo_Vuoto(Codice_Struttura) Then
                Dati_Struttura = DLookupQ("Descrizione", "Anagrafica_Strutture", "Codice_Struttura=" & CChrQ(Codice_Struttura), Nothing)
                ' Descrizi defaults to "Ingresso struttura" when a structure is given; a service
                ' code below overrides it.
                Struttura = "Ingresso struttura"
            End If

            Dim Servizio As String
            Servizio = Nothing
            If Not Nullo_Vuoto(Codice_Servizio) Then
                ' The first two characters pick the table: "ST" structures, "CS" courses, "SE"
                ' services, so "CS01" reads Anagrafica_Corsi. Any other prefix leaves Servizio
                ' Nothing, but Descrizi still becomes "Utilizzo servizio: " with nothing after it.
                Select Case Left(Codice_Servizio, 2)
                    Case "ST"
                        Servizio = DLookupQ("Descrizione", "Anagrafica_Strutture", "Codice_Struttura=" & CChrQ(Codice_Servizio), Nothing)
                    Case "CS"
                        Servizio = DLookupQ("Descrizione", "Anagrafica_Corsi", "Codice_Corso=" & CChrQ(Codice_Servizio), Nothing)
                    Case "SE"
                        Servizio = DLookupQ("Descrizione", "Anagrafica_Servizi", "Codice_Servizio=" & CChrQ(Codice_Servizio), Nothing)
                End Select
                Struttura = "Utilizzo servizio: " & Servizio
            End If

            ' Every value is concatenated into the statement through the Q helpers; Data_Log and
            ' Ora_Log come from the server clock at call time.
            SQL = "INSERT INTO Log_Punti_Clienti (Op, Codice_Cliente, Data_Log, Ora_Log, Punti, Codice_Struttura, Dati_Cliente, Dati_Struttura, Descrizi, Codice_Iscrizione, ID_Pacchetto, Codice_Servizio) " &
                " VALUES (" & Num_SqlQ(op) & "," &
                CChrQ(Codice_Cliente) & "," & Data_SqlQ(Today) & "," & Ora_SqlG(TimeOfDay) & "," & Num_SqlQ(Punti) & "," & CChrQ(Codice_Struttura) & "," &
                CChrQ(Cliente) & "," & CChrQ(Dati_Struttura) & "," & CChrQ(Struttura) & "," & CChrQ(Codice_Iscrizione) & "," & Num_SqlQ(ID_Pacchetto) & "," & CChrQ(Codice_Servizio) & ")"
            RunCommandFromSQL(SQL, 30)

        Catch ex As Exception
            ' Errors are accumulated rather than raised, so the insert may silently not happen.
            sError_Glo &= ModErrorLog.GetErrorLog(ex)
        End Try

    End Function

#End Region

End Class
