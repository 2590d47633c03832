''' <summary>The operations of IService1 through the web host, called as 006_BrineTec calls them.</summary>
Public Class OperazioniTests
    Implements IClassFixture(Of Sito)

    Private ReadOnly S As Sito

    Public Sub New(sito As Sito)
        S = sito
    End Sub

    <Fact>
    Public Sub Esempi_del_modello_rispondono()
        Dim c = S.Client()
        Assert.Equal("You entered: 7", c.GetData(7))
        Dim r = c.GetDataUsingDataContract(New CompositeType With {.BoolValue = True, .StringValue = "A"})
        Assert.Equal("ASuffix", r.StringValue)
        Assert.ThrowsAny(Of Exception)(Sub() c.GetDataUsingDataContract(Nothing))
    End Sub

    <Fact>
    Public Sub Check_Connection_mostra_la_stringa_senza_password()
        Dim t = S.Client().Check_Connection()
        Assert.Contains(S.Db, t)
        Assert.DoesNotContain("Password", t, StringComparison.OrdinalIgnoreCase)
    End Sub

    <Fact>
    Public Sub GetImpostazioni_elenca_i_lettori_con_il_loro_ip()
        Dim db = New Sito()
        Try
            Dati.Base(db)
            Dim err As String = Nothing
            Dim json = db.Client().GetImpostazioni("001", err)
            Assert.True(String.IsNullOrEmpty(err), err)
            Dim d = New JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Object))(json)
            Dim lettori = CType(d("lettori"), ArrayList)
            Assert.Equal(2, lettori.Count)
            Assert.Equal(1, lettori(0)("indirizzo"))
            Assert.Equal("127.0.0.2", lettori(0)("indirizzo_ip"))
        Finally
            db.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub GetImpostazioni_senza_lettori_risponde_vuoto_con_errore()
        Dim err As String = Nothing
        Dim json = S.Client().GetImpostazioni("001", err)
        Assert.True(String.IsNullOrEmpty(json))
        Assert.False(String.IsNullOrEmpty(err))
    End Sub

    <Fact>
    Public Sub Stato_Terminali_crea_una_riga_di_stato_per_lettore_una_sola_volta()
        Dim err As String = Nothing
        Dim c = S.Client()
        c.Stato_Terminali("001", 1, "{""lettori"":[{""indirizzo"":41},{""indirizzo"":42}]}", err)
        c.Stato_Terminali("001", 1, "{""lettori"":[{""indirizzo"":41}]}", err)
        Assert.True(String.IsNullOrEmpty(err), err)
        Assert.Equal(1, CInt(Scalar(S.Db, "SELECT Count(*) FROM Stato_Terminali WHERE Indirizzo=41 AND Messaggio Is Null")))
        Assert.Equal(1, CInt(Scalar(S.Db, "SELECT Count(*) FROM Stato_Terminali WHERE Indirizzo=42 AND Messaggio Is Null")))
    End Sub

    <Fact>
    Public Sub Timer_Terminali_consegna_i_comandi_dovuti_e_Aggiorna_li_toglie()
        S.Seed("INSERT INTO Stato_Terminali (Indirizzo, Messaggio, Ora_Invio, Inviato) VALUES (51, 'relay=1', '1899-12-30 00:00:00', 0)",
               "INSERT INTO Stato_Terminali (Indirizzo, Messaggio, Ora_Invio, Inviato) VALUES (51, 'SECONDO', '1899-12-30 00:00:00', 0)",
               "INSERT INTO Stato_Terminali (Indirizzo, Messaggio, Ora_Invio, Inviato) VALUES (52, 'ALTRO LETTORE', '1899-12-30 00:00:00', 0)",
               "INSERT INTO Stato_Terminali (Indirizzo, Messaggio, Ora_Invio, Inviato) VALUES (51, 'FUTURO', '1899-12-30 23:59:59', 0)")
        Dim err As String = Nothing
        Dim c = S.Client()
        Dim json = c.Timer_Terminali("001", 1, 1, New String() {"51"}, err)
        Assert.True(String.IsNullOrEmpty(err), err)
        Dim comandi = CType(New JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Object))(json)("comandi"), ArrayList)
        Assert.Equal(1, comandi.Count)
        Assert.Equal("relay=1", comandi(0)("messaggio"))
        Assert.Equal(51, comandi(0)("indirizzo"))

        c.Aggiorna_Stato_Terminali("001", 1, CLng(comandi(0)("id_riga")), "", 0, err)
        json = c.Timer_Terminali("001", 1, 1, New String() {"51"}, err)
        comandi = CType(New JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Object))(json)("comandi"), ArrayList)
        Assert.Equal("SECONDO", comandi(0)("messaggio"))
        Assert.Equal(0, CInt(Scalar(S.Db, "SELECT Count(*) FROM Stato_Terminali WHERE Messaggio='relay=1'")))
    End Sub

    <Fact>
    Public Sub Timer_Terminali_per_i_monitor_invia_al_display_e_pulisce()
        S.Seed("INSERT INTO Stato_Terminali (Indirizzo, Messaggio, Ora_Invio, Inviato) VALUES (61, 'BENVENUTO|MONITOR', '1899-12-30 00:00:00', 0)")
        Dim err As String = Nothing
        Dim json = S.Client().Timer_Terminali("001", 1, 3, Nothing, err)
        Assert.True(String.IsNullOrEmpty(json))
        Assert.Contains("BENVENUTO|MONITOR", File.ReadAllText(Path.Combine(RunDir("devices"), "display.json")))
        Assert.Equal(0, CInt(Scalar(S.Db, "SELECT Count(*) FROM Stato_Terminali WHERE Indirizzo=61")))
    End Sub

    <Fact>
    Public Sub Semaforo_108_fa_riprovare_e_Sblocco_lo_toglie()
        Dim err As String = Nothing
        Dim c = S.Client()
        S.Seed("INSERT INTO Semafori (Cd_Semaforo, UserName, HostName) VALUES (108, 'WEB', 'SERVER WEB')")
        Assert.Equal(-2, c.Elabora_Messaggi("001", 1, "CL99999", 1, 1, err))
        Assert.Equal("-2", c.Elabora_Messaggi_Test("CL99999", 1))
        c.Sblocco_Semaforo(err)
        Assert.True(String.IsNullOrEmpty(err), err)
        Assert.Equal(0, CInt(Scalar(S.Db, "SELECT Count(*) FROM Semafori WHERE Cd_Semaforo=108")))
        Assert.NotEqual(-2, c.Elabora_Messaggi("001", 1, "CL99999", 1, 1, err))
    End Sub

End Class
