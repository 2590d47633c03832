''' <summary>Fixture: a site whose database holds the base seed (settings, terminals 1 entry and 2 exit, ST001).</summary>
Public Class SitoBase
    Inherits Sito
    Public Sub New()
        MyBase.New()
        Dati.Base(Me)
    End Sub
End Class

''' <summary>Badge reads through Elabora_Messaggi: clients, staff and day tickets at the entry, then the exit.</summary>
Public Class IngressiTests
    Implements IClassFixture(Of SitoBase)

    Private ReadOnly S As Sito

    Public Sub New(sito As SitoBase)
        S = sito
        S.Seed("DELETE FROM Stato_Terminali")
    End Sub

    Private Function Leggi(codice As String, terminale As Integer) As Integer
        Dim err As String = Nothing
        Dim r = S.Client().Elabora_Messaggi("001", 1, codice, terminale, 1, err)
        Assert.True(String.IsNullOrEmpty(err), err)
        Return r
    End Function

    Private Function Coda(terminale As Integer) As String
        Dim t = Table(S.Db, "SELECT Messaggio FROM Stato_Terminali WHERE Indirizzo=" & terminale & " AND Not Messaggio Is Null ORDER BY ID")
        Return String.Join("/", t.Rows.Cast(Of DataRow).Select(Function(r) r(0).ToString().Replace(Chr(12), "")))
    End Function

    <Fact>
    Public Sub Cliente_con_abbonamento_entra()
        Dati.Cliente(S, "CL10001", "AB001")
        Leggi("CL10001", 1)
        Assert.Equal("relay=1/OK|ABILITATO", Coda(1))
        Dim p = Table(S.Db, "SELECT Presenze.ID_Presenza, Presenze.IndTerminale, Presenze_Strutture.Codice_Struttura, Presenze_Strutture.Iscrizione FROM Presenze INNER JOIN Presenze_Strutture ON Presenze.ID_Presenza=Presenze_Strutture.ID_Presenza WHERE Presenze.Codice_Cliente='CL10001'")
        Assert.Equal(1, p.Rows.Count)
        Assert.Equal(1, CInt(p.Rows(0)("IndTerminale")))
        Assert.Equal("ST001", p.Rows(0)("Codice_Struttura"))
        Assert.Equal("ISCL10001", p.Rows(0)("Iscrizione"))
        Assert.Equal(1, CInt(Scalar(S.Db, "SELECT Count(*) FROM Log_Entrate WHERE Codice_Cliente='CL10001' AND Uscita=0")))
        Assert.Equal(1, CInt(Scalar(S.Db, "SELECT Count(*) FROM wTmp_DatiAccessi WHERE Codice='CL10001'")))
    End Sub

    <Fact>
    Public Sub Codice_Bis_e_codice_sconosciuto()
        Dati.Cliente(S, "CL10002", "AB001", "0004401234")
        Leggi(";0004401234?", 1)
        Assert.Equal(1, CInt(Scalar(S.Db, "SELECT Count(*) FROM Presenze WHERE Codice_Cliente='CL10002'")))
        S.Seed("DELETE FROM Stato_Terminali")
        Leggi("NESSUNO", 1)
        Assert.Equal("relay=2/STOP|NON ABILITATO", Coda(1))
    End Sub

    <Fact>
    Public Sub Codice_Bis_chiuso_da_maggiore_entra()
        ' a reader that frames the card as ";...>" instead of ";...?"
        Dati.Cliente(S, "CL10007", "AB001", "0004407777")
        Leggi(";0004407777>", 1)
        Assert.Equal(1, CInt(Scalar(S.Db, "SELECT Count(*) FROM Presenze WHERE Codice_Cliente='CL10007'")))
    End Sub

    <Fact>
    Public Sub Frequenza_una_volta_al_giorno_rifiuta_il_secondo_ingresso()
        Dati.Cliente(S, "CL10003", "AB002")
        Leggi("CL10003", 1)
        S.Seed("DELETE FROM Stato_Terminali")
        Leggi("CL10003", 1)
        Assert.Contains("STOP|NON ABILITATO", Coda(1))
        Assert.Equal(1, CInt(Scalar(S.Db, "SELECT Count(*) FROM Presenze WHERE Codice_Cliente='CL10003'")))
    End Sub

    <Fact>
    Public Sub Personale_entra_e_poi_esce()
        S.Seed("INSERT INTO Anagrafica_Consulenti (Codice_Consulente, Cognome, Nome, Ingresso) VALUES ('CO00001', 'BIANCHI', 'ANNA', -1)")
        Leggi("CO00001", 1)
        Assert.Equal("ENTRATA|REGISTRATA/OK|ABILITATO/relay=1", Coda(1))
        Assert.Equal("VENDITORE", Scalar(S.Db, "SELECT DesIrregolari FROM Log_Entrate WHERE Codice_Cliente='CO00001'"))
        Leggi("CO00001", 1)
        Dim g = Table(S.Db, "SELECT IndTerminale_E, IndTerminale_U FROM Gestione_Personale WHERE Codice='CO00001'")
        Assert.Equal(1, g.Rows.Count)
        Assert.Equal(1, CInt(g.Rows(0)("IndTerminale_U")))
    End Sub

    <Fact>
    Public Sub Biglietto_giornaliero_entra_ed_esce()
        S.Seed("INSERT INTO Anagrafica_Biglietti (Codice_Biglietto, Descrizione, Codice_Struttura, Accessi_Multipli, Utilizzo_AltriGiorni, Tipo_Gestione, Tempo_Permanenza) VALUES ('BG01', 'INGRESSO SINGOLO', 'ST001', 1, 2, 0, 0)",
               "INSERT INTO Gestione_Biglietti (Codice_Biglietto, Codice_Tessera, Data_Acquisto, Data_Inizio, Sedute, SeduteFatte, Scaduta) VALUES ('BG01', 'TK000701', GETDATE(), DATEADD(day, -1, GETDATE()), 1, 0, 0)")
        Dim id = CInt(Scalar(S.Db, "SELECT ID FROM Gestione_Biglietti WHERE Codice_Tessera='TK000701'"))
        Leggi("TK000701", 1)
        Assert.Equal(4, CInt(Scalar(S.Db, "SELECT Tipologia FROM Presenze_Strutture WHERE ID_Biglietto=" & id)))
        Assert.Equal(1, CInt(Scalar(S.Db, "SELECT Count(*) FROM Presenze WHERE Codice_Tessera='TK000701'")))
        Assert.Equal("relay=1", Coda(1))
        Leggi("TK000701", 2)
        Assert.Equal(1, CInt(Scalar(S.Db, "SELECT Count(*) FROM Gestione_Uscite WHERE Codice_Tessera='TK000701' AND IndTerminale=2")))
        Assert.Equal(0, CInt(Scalar(S.Db, "SELECT Count(*) FROM Controllo_Fascia_Oraria WHERE ID_Biglietto=" & id)))
    End Sub

    <Fact>
    Public Sub Biglietto_sulla_tessera_cliente_usa_il_biglietto_indicato()
        Dati.Cliente(S, "CL10004", "AB001")
        S.Seed("INSERT INTO Anagrafica_Biglietti (Codice_Biglietto, Descrizione, Codice_Struttura, Accessi_Multipli, Utilizzo_AltriGiorni, Tipo_Gestione, Tempo_Permanenza) VALUES ('BG02', 'DIECI INGRESSI', 'ST001', 0, 2, 0, 0)",
               "INSERT INTO Gestione_Biglietti (Codice_Biglietto, Codice_Cliente, Data_Acquisto, Data_Inizio, Sedute, SeduteFatte, Scaduta) VALUES ('BG02', 'CL10004', GETDATE(), DATEADD(day, -1, GETDATE()), 10, 0, 0)",
               "INSERT INTO Gestione_Biglietti (Codice_Biglietto, Codice_Cliente, Data_Acquisto, Data_Inizio, Sedute, SeduteFatte, Scaduta) VALUES ('BG02', 'CL10004', GETDATE(), DATEADD(day, -1, GETDATE()), 10, 0, 0)")
        ' the card carries the client code and then the ID of the second ticket
        Dim id = CInt(Scalar(S.Db, "SELECT Max(ID) FROM Gestione_Biglietti WHERE Codice_Cliente='CL10004'"))
        Leggi("CL10004" & id, 1)
        Assert.Equal(id, CInt(Scalar(S.Db, "SELECT ID_Biglietto FROM Presenze_Strutture WHERE Codice_Cliente='CL10004'")))
    End Sub

    <Fact>
    Public Sub Biglietto_con_tessera_propria_registra_il_cliente_che_l_ha_comprato()
        S.Seed("INSERT INTO Anagrafica_Biglietti (Codice_Biglietto, Descrizione, Codice_Struttura, Accessi_Multipli, Utilizzo_AltriGiorni, Tipo_Gestione, Tempo_Permanenza) VALUES ('BG04', 'INGRESSO SINGOLO', 'ST001', 1, 2, 0, 0)",
               "INSERT INTO Gestione_Biglietti (Codice_Biglietto, Codice_Cliente, Codice_Tessera, Data_Acquisto, Data_Inizio, Sedute, SeduteFatte, Scaduta) VALUES ('BG04', 'CL10009', 'TK000703', GETDATE(), DATEADD(day, -1, GETDATE()), 1, 0, 0)")
        Leggi("TK000703", 1)
        Leggi("TK000703", 2)
        Assert.Equal("CL10009", Scalar(S.Db, "SELECT Codice_Cliente FROM Presenze WHERE Codice_Tessera='TK000703'"))
        Assert.Equal(1, CInt(Scalar(S.Db, "SELECT Count(*) FROM Gestione_Entrate WHERE Codice_Cliente='CL10009'")))
        Assert.Equal("CL10009", Scalar(S.Db, "SELECT Codice_Cliente FROM Gestione_Uscite WHERE Codice_Tessera='TK000703'"))
    End Sub

    <Fact>
    Public Sub Biglietto_senza_struttura_o_senza_tempo_di_attesa_entra()
        ' an article with no structure enters in the tickets' structure of the settings; then no waiting time is set
        S.Seed("UPDATE Impostazioni_Funzionamento SET Struttura_Biglietti='ST001'",
               "INSERT INTO Anagrafica_Biglietti (Codice_Biglietto, Descrizione, Codice_Struttura, Accessi_Multipli, Utilizzo_AltriGiorni, Tipo_Gestione, Tempo_Permanenza) VALUES ('BG05', 'INGRESSO LIBERO', NULL, 1, 2, 0, 0)",
               "INSERT INTO Gestione_Biglietti (Codice_Biglietto, Codice_Tessera, Data_Acquisto, Data_Inizio, Sedute, SeduteFatte, Scaduta) VALUES ('BG05', 'TK000704', GETDATE(), DATEADD(day, -1, GETDATE()), 1, 0, 0)",
               "INSERT INTO Gestione_Biglietti (Codice_Biglietto, Codice_Tessera, Data_Acquisto, Data_Inizio, Sedute, SeduteFatte, Scaduta) VALUES ('BG05', 'TK000705', GETDATE(), DATEADD(day, -1, GETDATE()), 1, 0, 0)")
        Try
            Leggi("TK000704", 1)
            Assert.Equal("ST001", Scalar(S.Db, "SELECT Codice_Struttura FROM Presenze_Strutture WHERE Codice_Tessera='TK000704'"))
            Assert.Equal("relay=1", Coda(1))
            S.Seed("DELETE FROM Stato_Terminali", "UPDATE Impostazioni_Funzionamento SET Tempo_Attesa=NULL")
            Leggi("TK000705", 1)
            Assert.Equal("relay=1", Coda(1))
        Finally
            S.Seed("UPDATE Impostazioni_Funzionamento SET Struttura_Biglietti=NULL, Tempo_Attesa=2")
        End Try
    End Sub

    <Fact>
    Public Sub Senza_riga_contatore_ogni_presenza_ha_il_suo_ID()
        ' no counter row of type 22 yet: a client, a fixed-term certificate and a day ticket, each admitted twice
        Dim s = New Sito()
        Try
            Dati.Base(s)
            Dati.Cliente(s, "CL20001", "AB001")
            s.Seed("INSERT INTO Tabella_ScadenzeFisse (Tipo_Scadenza, Scadenza, Ingresso, Gestisci, Importo, Pagamento, Cd_Iva, Durata_Std) VALUES (1, 'CERTIFICATO MEDICO', -1, 0, 0, 0, '22', 12)",
                   "INSERT INTO Anagrafica_Clienti (Codice_Cliente, Cognome, Nome, Stato, Fido_Cliente, Controlli_Cliente) VALUES ('CL20002', 'NERI', 'ANNA', 1, 0, 0)",
                   "INSERT INTO AnagraficaC_Clienti (Codice_Cliente, Data_Rinnovo, Data_Scadenza, Pagato, Tipo_Certificato) VALUES ('CL20002', DATEADD(day, -10, GETDATE()), DATEADD(day, 10, GETDATE()), -1, 1)",
                   "INSERT INTO Anagrafica_Biglietti (Codice_Biglietto, Descrizione, Codice_Struttura, Accessi_Multipli, Utilizzo_AltriGiorni, Tipo_Gestione, Tempo_Permanenza) VALUES ('BG03', 'DUE INGRESSI', 'ST001', 1, 2, 0, 0)",
                   "INSERT INTO Gestione_Biglietti (Codice_Biglietto, Codice_Tessera, Data_Acquisto, Data_Inizio, Sedute, SeduteFatte, Scaduta) VALUES ('BG03', 'TK000702', GETDATE(), DATEADD(day, -1, GETDATE()), 2, 0, 0)")
            For Each codice In {"CL20001", "CL20002", "TK000702"}
                s.Seed("DELETE FROM Contatori")
                For i = 1 To 2
                    Dim err As String = Nothing
                    s.Client().Elabora_Messaggi("001", 1, codice, 1, 1, err)
                    Assert.True(String.IsNullOrEmpty(err), err)
                Next
                Assert.Equal(2, CInt(Scalar(s.Db, "SELECT Count(Distinct ID_Presenza) FROM Presenze WHERE Codice_Tessera='" & codice & "'")))
            Next
        Finally
            s.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub Uscita_dopo_ingresso()
        Dati.Cliente(S, "CL10005", "AB001")
        Leggi("CL10005", 1)
        Leggi("CL10005", 2)
        Assert.Equal(1, CInt(Scalar(S.Db, "SELECT Count(*) FROM Gestione_Uscite WHERE Codice_Cliente='CL10005' AND IndTerminale=2")))
        Assert.Equal(1, CInt(Scalar(S.Db, "SELECT Count(*) FROM Log_Entrate WHERE Codice_Cliente='CL10005' AND Uscita=1")))
        Assert.Equal(1, CInt(Scalar(S.Db, "SELECT Count(*) FROM Log_Terminali_Presenze WHERE Codice_Cliente='CL10005' AND Tipologia=2")))
    End Sub

    <Fact>
    Public Sub Uscita_dal_terminale_a_punti_scala_i_punti_della_permanenza()
        ' entry 21 with a points band (2 points, valid 60 minutes), exit 22 managing points; the client holds 10 points
        S.Seed("INSERT INTO Dettaglio_Terminali (Indirizzo, Descrizione, Codice_Struttura, Tipo_Terminale, Uscita, Segnale_Vai, Segnale_Stop, Gestione_Uscita) VALUES (21, 'INGRESSO A PUNTI', 'ST001', 1, 0, -1, -1, -1)",
               "INSERT INTO Dettaglio_Terminali (Indirizzo, Descrizione, Codice_Struttura, Tipo_Terminale, Uscita, Segnale_Vai, Segnale_Stop, Gestione_Uscita, Gestione_Punti) VALUES (22, 'USCITA A PUNTI', 'ST001', 1, -1, -1, -1, -1, -1)",
               "INSERT INTO Dettaglio_Terminali_Punti (ID_Terminale, Tipo, DDSettimana, Fascia_Ini, Fascia_Fin, Data_Validita, ID_Terminale_Entrata, Punti_Pren, Punti, Punti_NoScalare, Validita) " &
               "SELECT ID, 1, " & Weekday(Today, FirstDayOfWeek.Monday) & ", '1899-12-30 00:00:00', '1899-12-30 23:59:59', DATEADD(day, -1, GETDATE()), 0, 0, 2, 0, 60 FROM Dettaglio_Terminali WHERE Indirizzo=21",
               "INSERT INTO Gestione_Iscrizioni (Codice_Iscrizione, Codice_Abbonamento, Codice_Cliente, Data_Inizio, Punti, Punti_Uti, Scaduta) VALUES ('ISCL10006', 'AB001', 'CL10006', DATEADD(day, -30, GETDATE()), 10, 0, 0)")
        Dati.Cliente(S, "CL10006", "AB001")
        Leggi("CL10006", 21)
        Assert.Equal(2, CInt(Scalar(S.Db, "SELECT Punti FROM Controllo_Fascia_Oraria WHERE Codice_Cliente='CL10006' AND Modalita=2")))
        ' a stay of 75 minutes: the second band of 60 minutes is charged
        S.Seed("UPDATE Controllo_Fascia_Oraria SET Ora_Presenza='1899-12-30 " & Now.AddMinutes(-75).ToString("HH:mm:ss") & "' WHERE Codice_Cliente='CL10006'")
        Leggi("CL10006", 22)
        Assert.Equal(2, CInt(Scalar(S.Db, "SELECT Punti_Uti FROM Gestione_Iscrizioni WHERE Codice_Iscrizione='ISCL10006'")))
        Assert.Equal(2, CInt(Scalar(S.Db, "SELECT Punti FROM Log_Punti_Clienti WHERE Codice_Cliente='CL10006' AND Op=1004 AND Codice_Iscrizione='ISCL10006'")))
        Assert.Equal(0, CInt(Scalar(S.Db, "SELECT Fuori_Orario FROM Gestione_Uscite WHERE Codice_Cliente='CL10006' AND IndTerminale=22")))
        Assert.Equal("relay=1", Coda(22))
    End Sub

    <Fact>
    Public Sub Seconda_uscita_del_giorno_dal_terminale_raggruppato()
        ' exit 24 grouped with entry 23: in, out, in again, out again; each exit is stored for its own entry
        S.Seed("INSERT INTO Dettaglio_Terminali (Indirizzo, Descrizione, Codice_Struttura, Tipo_Terminale, Uscita, Segnale_Vai, Segnale_Stop, Gestione_Uscita) VALUES (23, 'INGRESSO RAGGRUPPATO', 'ST001', 1, 0, -1, -1, -1)",
               "INSERT INTO Dettaglio_Terminali (Indirizzo, Descrizione, Codice_Struttura, Tipo_Terminale, Uscita, Segnale_Vai, Segnale_Stop, Gestione_Uscita) VALUES (24, 'USCITA RAGGRUPPATA', 'ST001', 1, -1, -1, -1, -1)",
               "INSERT INTO Dettaglio_Terminali_Uscita (ID_Terminale, ID_Terminale_Entrata) VALUES ((SELECT ID FROM Dettaglio_Terminali WHERE Indirizzo=24), (SELECT ID FROM Dettaglio_Terminali WHERE Indirizzo=23))")
        Dati.Cliente(S, "CL10008", "AB001")
        For i = 1 To 2
            Leggi("CL10008", 23)
            Leggi("CL10008", 24)
        Next
        Assert.Equal(2, CInt(Scalar(S.Db, "SELECT Count(Distinct ID_Entrata) FROM Gestione_Uscite WHERE Codice_Cliente='CL10008' AND IndTerminale=24")))
    End Sub

End Class
