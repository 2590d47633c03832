''' <summary>
''' The gateway end to end: BrineTec.exe (with its own copy and config) between the reader stand-ins of stubs/Devices and
''' 012 under the web host. A badge read at a reader reaches 012, whose effects land in the database, and 012's queued
''' relay and text commands come back to the reader.
''' </summary>
Public Class GatewayTests

    Private Shared Function Avvia(s As Sito, tipo As Integer, lettori As String) As Process
        Dim dir = Path.Combine(Path.GetTempPath(), s.Db & "_gw" & tipo)
        Directory.CreateDirectory(dir)
        Dim bin = Path.GetDirectoryName(Exe("006_BrineTec", "BrineTec"))
        For Each f In Directory.GetFiles(bin)
            File.Copy(f, Path.Combine(dir, Path.GetFileName(f)), True)
        Next
        File.WriteAllText(Path.Combine(dir, "BrineTec.exe.config"),
            File.ReadAllText(Path.Combine(bin, "BrineTec.exe.config")) _
                .Replace("key=""Tipo_Dispositivo"" value=""1""", "key=""Tipo_Dispositivo"" value=""" & tipo & """") _
                .Replace("key=""Lettori_Collegati"" value=""""", "key=""Lettori_Collegati"" value=""" & lettori & """") _
                .Replace("http://127.0.0.1:8012/Service1.svc", s.Url))
        Dim psi As New ProcessStartInfo("mono", """" & Path.Combine(dir, "BrineTec.exe") & """")
        psi.UseShellExecute = False
        psi.WorkingDirectory = dir
        Return Process.Start(psi)
    End Function

    Private Shared Function Lettore(porta As Integer, query As String) As String
        Using w As New WebClient()
            Return w.DownloadString("http://127.0.0.1:" & porta & "/" & query)
        End Using
    End Function

    ''' <summary>What the reader stand-in got since it had n entries in the list: reply bodies (SP) or commands (PW1000).</summary>
    Private Shared Function Ricevuti(porta As Integer, lista As String, n As Integer) As String
        Dim st = New JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Object))(Lettore(porta, "state"))
        Dim voci = CType(st(lista), ArrayList)
        Dim testo As String = ""
        For i = n To voci.Count - 1
            testo &= If(TypeOf voci(i) Is String, CStr(voci(i)), CStr(voci(i)("body"))) & "#"
        Next
        Return testo
    End Function

    Private Shared Function Conta(porta As Integer, lista As String) As Integer
        Return CType(New JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Object))(Lettore(porta, "state"))(lista), ArrayList).Count
    End Function

    Private Shared Function Attendi(cond As Func(Of Boolean), secondi As Integer) As Boolean
        For i = 1 To secondi * 4
            If cond() Then Return True
            Thread.Sleep(250)
        Next
        Return cond()
    End Function

    Private Shared Sub Seme(s As Sito, codiceBis As String)
        Dati.Base(s)
        s.Seed("INSERT INTO Dettaglio_Terminali (Indirizzo, Descrizione, Codice_Struttura, Indirizzo_IP, Tipo_Terminale, Uscita, Segnale_Vai, Segnale_Stop) VALUES (3, 'LETTORE PW', 'ST001', '10.212.0.2', 1, 0, -1, -1)")
        Dati.Cliente(s, "CL20001", "AB001", codiceBis)
    End Sub

    <Fact>
    Public Sub Lettore_SP_badge_ingresso_relay_e_testo()
        Using s As New Sito()
            Seme(s, "0000020001")
            Dim gw = Avvia(s, 1, "1")
            Try
                Assert.True(Attendi(Function() Scalar(s.Db, "SELECT Count(*) FROM Stato_Terminali WHERE Indirizzo=1 AND Messaggio Is Null").ToString() = "1", 60), "reader 1 not reported reachable")
                Dim n = Conta(9013, "received")
                ' the gateway listens once start-up is over: a batch push is answered ack=1
                Assert.True(Attendi(Function()
                                        Lettore(9013, "push?kind=batch&id=1")
                                        Thread.Sleep(500)
                                        Return Ricevuti(9013, "received", n).Contains("ack=1")
                                    End Function, 60), "batch not acknowledged")
                Lettore(9013, "push?kind=online&id=1&code=0000020001")
                Assert.True(Attendi(Function() Scalar(s.Db, "SELECT Count(*) FROM Presenze WHERE Codice_Cliente='CL20001'").ToString() = "1", 30), "no presence")
                Assert.True(Attendi(Function() Ricevuti(9013, "received", n).Contains("screen=" & Chr(12) & "OK|ABILITATO"), 30), "text not delivered")
                Assert.Contains("screen=" & Chr(24) & "RAPERTURA DISPOSITIVO" & vbCrLf & "relay=1" & vbCrLf & "beep=1", Ricevuti(9013, "received", n))
                Assert.True(Attendi(Function() Scalar(s.Db, "SELECT Count(*) FROM Stato_Terminali WHERE Indirizzo=1 AND Not Messaggio Is Null AND Inviato=0").ToString() = "0", 10))
            Finally
                If Not gw.HasExited Then gw.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub Lettore_PW1000_badge_ingresso_relay_e_testo()
        Using s As New Sito()
            ' "FFEEDDCC" read by the reader is byte-reversed to CCDDEEFF, i.e. 3437096703
            Seme(s, "3437096703")
            Dim gw = Avvia(s, 2, "3")
            Try
                Assert.True(Attendi(Function() Scalar(s.Db, "SELECT Count(*) FROM Stato_Terminali WHERE Indirizzo=3 AND Messaggio Is Null").ToString() = "1", 60), "reader 3 not reported reachable")
                ' the gateway's own listener on 10001 is up once start-up is over
                Assert.True(Attendi(Function()
                                        Try
                                            Using c As New Net.Sockets.TcpClient("10.212.0.1", 10001)
                                            End Using
                                            Return True
                                        Catch ex As Net.Sockets.SocketException
                                            Return False
                                        End Try
                                    End Function, 20), "gateway not listening")
                Dim n = Conta(9014, "commands")
                Lettore(9014, "push?code=FFEEDDCC")
                Assert.True(Attendi(Function() Scalar(s.Db, "SELECT Count(*) FROM Presenze WHERE Codice_Cliente='CL20001' AND IndTerminale=3").ToString() = "1", 30), "no presence")
                Assert.True(Attendi(Function() Ricevuti(9014, "commands", n).Contains(Chr(12) & "OK|ABILITATO"), 30), "text not delivered")
                Assert.Equal("relay=1#" & Chr(12) & "OK|ABILITATO#", Ricevuti(9014, "commands", n))
            Finally
                If Not gw.HasExited Then gw.Kill()
            End Try
        End Using
    End Sub

End Class
