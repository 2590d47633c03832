' Launches an external program to synchronise data and blocks until it exits. The program receives
' the server, database, user and password read from strConnection, plus an operation code and
' ID_Sessione. The exit code decides the result: after codes 128 to 255 are mapped to negatives, a
' negative code sets TuttoOK to 0, stores a message in MsgErrore and returns -1, and any other
' code returns 0. An exception follows the same failure path and is also written through WriteLog.
Imports System
Imports System.Web
Imports System.Data.SqlClient
Imports System.Security.Cryptography
Imports System.Math
Imports MailKit.Net.Smtp
Imports MimeKit
Imports MailKit
Imports MailKit.Search

Partial Public Class clsWebClass
    ''' <summary>
    ''' Gestione_ServicePay parses this as semicolon-separated key=value pairs and reads only
    ''' Initial Catalog, Server, User ID and Password.
    ''' </summary>
    Public strConnection As String
    Private Pren_Abbonamento As String
    Private Pren_Iscrizione As String
    Private PrenID_Iscrizione As Integer
    Private PrenID_Aggiunta As Integer
    Private PrenID_Pacchetto As Integer
    Private Pren_Sedute As Integer
    Private Pren_Punti As Integer
    Private Pren_LastMin As Integer
    Private Aggiungi_Integrazione As Int16
    Private RecAff As Integer
    ''' <summary>
    ''' Passed as the last command-line argument of the external program.
    ''' </summary>
    Private ID_Sessione As Integer
    Private Livello As Int16
    Private Livello_p As Int16
    Private sNull As String
    Private Function Gestione_ServicePay(ByRef op As Integer) As Int16
        '
        '     Funzione    : Gestione_ServicePay
        '
        '     Descrizione : Gestione interfaccia verso il sistema Service Pay.
        '
        '     Parametri   : op --> (I) Tipo operazione.
        '
        '     Ritorno     : 0 --> Ok.
        '                  -1 --> Ko.
        '                
        Dim nomeDB As String
        Dim Server As String
        Dim Utente As String
        Dim Pwd As String
        Dim elements As Object
        Dim elem As Object
        Dim errLevel As Integer
        Dim OSQL As String
        Dim P As Process
        Dim FunctionName As String

        Gestione_ServicePay = CShort(vbNullString)
        FunctionName = "Gestione_ServicePay"
        Try
            TuttoOK = 1
            '   Verifico l'esistenza del programma esterno.
            If PathDorveVex = "" Then
            End If
            If TuttoOK = 1 Then
                ' Preparo i parametri di esecuzione.
                elements = Split(strConnection, ";")
                For Each elem In elements
                    ' Trimming first keeps a leading space from shifting the cut made by Right
                    ' below.
                    elem = Trim(elem)
                    ' Each offset equals its key's length, so Right keeps only the value: for
                    ' "Server=db1", Len is 10 and Right(elem, 3) gives "db1".
                    If InStr(1, elem, "Initial Catalog=") > 0 Then nomeDB = Right(elem, Len(elem) - 16)
                    If InStr(1, elem, "Server=") > 0 Then Server = Right(elem, Len(elem) - 7)
                    If InStr(1, elem, "User ID=") > 0 Then Utente = Right(elem, Len(elem) - 8)
                    If InStr(1, elem, "Password=") > 0 Then Pwd = Right(elem, Len(elem) - 9)
                Next
                ' The program expects its arguments space-separated in this fixed order, so a
                ' value containing a space would be split into extra arguments.
                OSQL = Server & " " & nomeDB & " " & CStr(op) & " 0 0 0 " & Utente & " " & Pwd & " " & ID_Sessione
                '  Configuro ed eseguo il processo.
                P = Process.Start(New ProcessStartInfo() With {
                    .FileName = PathDorveVex,
                    .Arguments = OSQL,
                    .UseShellExecute = False,
                    .WindowStyle = ProcessWindowStyle.Normal
                })
                ' Run syncronously, waiting for execute, then checking exit code.
                Do
                    If Not P.HasExited Then
                        '  Aggiorno il processo.
                        P.Refresh()
                        '  Aggiorno lo stato delle informazioni modificabili.
                        If P.Responding Then
                            Console.WriteLine("Status = Running")
                        Else
                            Console.WriteLine("Status = Not Responding")
                        End If
                    End If
                    ' Attendo 10 secondi per aggiornare il canale.
                Loop Until P.WaitForExit(10000)
                errLevel = P.ExitCode
                ' Under Mono an exit code arrives as 0-255, so -1 reads 255.
                If errLevel > 127 Then errLevel = errLevel - 256
                If errLevel < 0 Then
                    Gestione_ServicePay = -1
                    TuttoOK = 0
                    MsgErrore = "Errore nella sincronizzazione dei dati con il sistema Service Pay."
                    Exit Function
                End If
            End If
            Gestione_ServicePay = 0
        Catch ex As Exception
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            Gestione_ServicePay = -1
            Call WriteLog("Funzione: " & FunctionName & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
            Exit Function
        Finally
            ' P stays Nothing if Process.Start throws, and this block also runs after the Exit
            ' Function calls above.
            If P IsNot Nothing Then P.Dispose()
        End Try
    End Function

End Class 'clsWebClass
