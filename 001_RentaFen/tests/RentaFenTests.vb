
''' <summary>
''' Runs the RentaFen executable against freshly seeded databases, then checks the mail captured for
''' each subject and the wTmp_ClientiEta_SQL rows left for the clients mailed. Seed builds one
''' shared fixture of sender settings and three queued messages, and the remaining tests seed their
''' own rows through NewDb and Exec. The database name is appended to every subject, so each test's
''' Mails lookup finds only its own messages. The last test covers the run without arguments, where
''' a message box must be answered before the process can end.
''' </summary>
Public Class RentaFenTests

    ''' <summary>
    ''' Builds three queue rows: a confirmed plain-text message with placeholders, a due date and an
    ''' amount; a confirmed HTML message; and an unconfirmed message that must never go out. Only
    ''' CL1 has an Anagrafica_Clienti row, and it supplies that client's copy address.
    ''' </summary>
    Private Shared Function Seed(prefix As String) As String
        Dim db = NewDb(prefix)
        ' The SMTP settings point at a local server on port 2525, with SSL off and empty
        ' credentials.
        Exec(db, "INSERT INTO Impostazioni_Funzionamento (EMail_Nome_Mittente, EMail_Indirizzo_Mittente, SMTP_Server, SMTP_User, SMTP_Pwd, SMTP_Port, SMTP_SSL) " &
                 "VALUES ('Palestra', 'info@palestra.it', '127.0.0.1', '', '', 2525, 0)")
        Exec(db, "INSERT INTO Anagrafica_Clienti (Codice_Cliente, Email_CC) VALUES ('CL1', 'genitore@x.it')")
        Exec(db, "INSERT INTO wTmp_Mailing_SQL (Codice_Cliente, Cognome, Nome, Email, Oggetto_Messaggio, Testo_Messaggio, Conferma, Formato_Messaggio, Data_Scadenza1, Importo) " &
                 "VALUES ('CL1', 'ROSSI', 'MARIO', 'mario@x.it', 'Scadenza " & db & "', 'Caro %nome% %cognome%, abbonamento al %abbonamento%: %importo abbonamento%', 1, 1, '2025-03-15', 1250.5)")
        Exec(db, "INSERT INTO wTmp_Mailing_SQL (Codice_Cliente, Cognome, Nome, Email, Oggetto_Messaggio, Testo_Messaggio, Conferma, Formato_Messaggio) " &
                 "VALUES ('CL2', 'VERDI', 'ANNA', 'anna@x.it', 'Promo " & db & "', '<p>Ciao %nome%, <A href=""http://palestra.it/promo"">clicca qui</A></p>', 1, 2)")
        Exec(db, "INSERT INTO wTmp_Mailing_SQL (Codice_Cliente, Cognome, Nome, Email, Oggetto_Messaggio, Testo_Messaggio, Conferma, Formato_Messaggio) " &
                 "VALUES ('CL3', 'BIANCHI', 'LUCA', 'luca@x.it', 'Non confermato " & db & "', 'x', 0, 1)")
        Return db
    End Function

    <Fact>
    Public Sub SendsTheQueuedMailsAndRecordsEachClient()
        Dim db = Seed("rentafen_all")
        Dim attachment = Path.Combine(Root(), "001_RentaFen", "tests", "data", "ricevuta.txt")
        ' The arguments are the quoted connection string and the quoted attachment path, and an
        ' exit code of 0 is required.
        Assert.Equal(0, Run(Exe("001_RentaFen", "RentaFen"), """" & ConnStr(db) & """ """ & attachment & """"))

        Dim text = Assert.Single(Mails("Scadenza " & db))
        Assert.Contains("To: Mario Rossi <mario@x.it>", text)
        Assert.Contains("Cc: genitore@x.it", text)
        ' Placeholders are filled with names in title case, the due date as dd-MM-yyyy and the
        ' amount in Italian currency format, so 1250.5 becomes € 1.250,50.
        Assert.Contains("Caro Mario Rossi, abbonamento al 15-03-2025: € 1.250,50", text)
        Assert.Contains("filename=ricevuta.txt", text)
        Dim html = Assert.Single(Mails("Promo " & db))
        Assert.Contains("text/html", html)
        ' The anchor is replaced by its href value, and its link text does not appear.
        Assert.Contains("Ciao Anna, http://palestra.it/promo", html)
        Assert.Empty(Mails("Non confermato " & db))

        ' One row is written per client mailed, so the unconfirmed CL3 is absent.
        Dim sent = Table(db, "SELECT Codice FROM wTmp_ClientiEta_SQL ORDER BY Codice")
        Assert.Equal({"CL1", "CL2"}, sent.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToArray())
    End Sub

    <Fact>
    Public Sub TheClientFilterSendsOnlyThatClient()
        Dim db = Seed("rentafen_one")
        ' The empty second argument means no attachment, and the third limits the run to client
        ' CL2.
        Assert.Equal(0, Run(Exe("001_RentaFen", "RentaFen"), """" & ConnStr(db) & """ """" CL2"))
        Assert.Empty(Mails("Scadenza " & db))
        Assert.Single(Mails("Promo " & db))
        Assert.Equal("CL2", CStr(Scalar(db, "SELECT Codice FROM wTmp_ClientiEta_SQL")))
    End Sub

    <Fact>
    Public Sub RowsWithoutTextOrFormatAndHtmlAttributes()
        ' Each of the four rows must still be sent: one with a NULL text, one with a NULL format
        ' and one with a double-quoted HTML attribute.
        Dim db = NewDb("rentafen_rows")
        Exec(db, "INSERT INTO Impostazioni_Funzionamento (EMail_Nome_Mittente, EMail_Indirizzo_Mittente, SMTP_Server, SMTP_User, SMTP_Pwd, SMTP_Port, SMTP_SSL) " &
                 "VALUES ('Palestra', 'info@palestra.it', '127.0.0.1', '', '', 2525, 0)")
        Exec(db, "INSERT INTO wTmp_Mailing_SQL (Codice_Cliente, Nome, Email, Oggetto_Messaggio, Testo_Messaggio, Conferma, Formato_Messaggio, Cliente_Pwd) " &
                 "VALUES ('CL1', 'MARIO', 'mario@x.it', 'Accesso " & db & "', 'Ciao %nome%, password %password%', 1, 1, 'Segreta71')")
        Exec(db, "INSERT INTO wTmp_Mailing_SQL (Codice_Cliente, Nome, Email, Oggetto_Messaggio, Testo_Messaggio, Conferma, Formato_Messaggio) " &
                 "VALUES ('CL2', 'ANNA', 'anna@x.it', 'Senza testo " & db & "', NULL, 1, 1)")
        Exec(db, "INSERT INTO wTmp_Mailing_SQL (Codice_Cliente, Nome, Email, Oggetto_Messaggio, Testo_Messaggio, Conferma, Formato_Messaggio) " &
                 "VALUES ('CL3', 'LUCA', 'luca@x.it', 'Senza formato " & db & "', 'Orari di luglio', 1, NULL)")
        Exec(db, "INSERT INTO wTmp_Mailing_SQL (Codice_Cliente, Nome, Email, Oggetto_Messaggio, Testo_Messaggio, Conferma, Formato_Messaggio) " &
                 "VALUES ('CL4', 'EVA', 'eva@x.it', 'Html " & db & "', '<p style=""color:red"">Promo</p>', 1, 2)")
        Assert.Equal(0, Run(Exe("001_RentaFen", "RentaFen"), """" & ConnStr(db) & """", 60000))

        ' The mail with a NULL text must not carry over the body of the row before it, whose
        ' password placeholder had been filled in.
        Assert.DoesNotContain("Segreta71", Assert.Single(Mails("Senza testo " & db)))
        Assert.Contains("Orari di luglio", Assert.Single(Mails("Senza formato " & db)))
        ' The double quotes around the attribute value arrive as single quotes.
        Assert.Contains("<p style='color:red'>Promo</p>", Assert.Single(Mails("Html " & db)))
        ' All four rows are recorded, the textless one included.
        Assert.Equal(4, Scalar(db, "SELECT Count(*) FROM wTmp_ClientiEta_SQL"))
    End Sub

    <Fact>
    Public Sub WithoutArgumentsItSaysSoAndEndsOnceTheBoxIsAnswered()
        ' Its own box "Impossibile avviare l'applicazione." is answered as a user would, with Return (xdotool).
        Dim user = Process.Start(New ProcessStartInfo("sh", "-c ""xdotool search --sync --name 'ALDELIX EMail' >/dev/null && xdotool key Return""") With {.UseShellExecute = False})
        ' Without arguments the program shows its error box and exits with 1. The shell helper
        ' started above waits for the program's window by title and presses Return.
        Assert.Equal(1, Run(Exe("001_RentaFen", "RentaFen"), "", 30000))
        ' The helper must have found the window and sent the key within five more seconds.
        Assert.True(user.WaitForExit(5000))
    End Sub

End Class
