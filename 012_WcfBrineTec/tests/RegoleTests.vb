''' <summary>The rules the entry and exit jobs rest on: time bands, the exit time, money card, Gympass.</summary>
Public Class RegoleTests
    Implements IClassFixture(Of SitoBase)

    Private ReadOnly S As Sito

    Public Sub New(sito As SitoBase)
        S = sito
        S.Seed("DELETE FROM Stato_Terminali")
    End Sub

    Private Function Leggi(codice As String, terminale As Integer) As Integer
        Dim err As String = Nothing
        Dim r = S.Client().Elabora_Messaggi("001", 1, codice, terminale, 1, err)
        Return r
    End Function

    Private Function Presenze(codice As String) As Integer
        Return CInt(Scalar(S.Db, "SELECT Count(*) FROM Presenze WHERE Codice_Cliente='" & codice & "'"))
    End Function

    <Fact>
    Public Sub Fuori_dalla_fascia_oraria_non_entra()
        S.Seed("INSERT INTO Anagrafica_Abbonamenti (Codice_Abbonamento, Descrizione, FrequenzaDD, ID_Intervallo, Tempo_Permanenza, Giornaliero, Gympass) VALUES ('AB005', 'SOLO ALL''ALBA', 0, 0, 0, 0, 0)",
               "INSERT INTO FasceOrarie_Abbonamenti (Codice_Abbonamento, Fascia_Ini, Fascia_Fin) VALUES ('AB005', '1899-12-30 00:00:00', '1899-12-30 00:00:01')")
        Dati.Cliente(S, "CL30001", "AB005")
        Leggi("CL30001", 1)
        Assert.Equal(0, Presenze("CL30001"))
        Assert.Contains("STOP|NON ABILITATO", CStr(Scalar(S.Db, "SELECT Messaggio FROM Stato_Terminali WHERE Indirizzo=1 AND Messaggio LIKE '%ABILITATO'")))
    End Sub

    <Fact>
    Public Sub Il_limite_di_ingressi_di_una_struttura_non_vale_per_la_successiva()
        ' once a day on ST001 (AB003), no limit on ST002 (AB004): the second entry of the day is for ST002 only
        S.Seed("INSERT INTO Anagrafica_Strutture (Codice_Struttura, Descrizione, Abilita_Ingresso, Esterna, NoVerifica_Ingresso, Con_Accompagnatore, Tolleranza, APrenotazione) VALUES ('ST002', 'PISCINA', -1, 0, 0, 0, 0, 0)",
               "INSERT INTO Anagrafica_Abbonamenti (Codice_Abbonamento, Descrizione, FrequenzaDD, ID_Intervallo, Tempo_Permanenza, Giornaliero, Gympass) VALUES ('AB003', 'SALA UNA VOLTA AL GIORNO', 0, 0, 0, 0, 0)",
               "INSERT INTO Anagrafica_Abbonamenti (Codice_Abbonamento, Descrizione, FrequenzaDD, ID_Intervallo, Tempo_Permanenza, Giornaliero, Gympass) VALUES ('AB004', 'PISCINA LIBERA', 0, 0, 0, 0, 0)",
               "INSERT INTO Abbonamenti_Strutture (Codice_Abbonamento, Codice_Struttura, FrequenzaDD, ID_Intervallo, Tempo_Permanenza) VALUES ('AB003', 'ST001', 1, 1, 0)")
        Dati.Cliente(S, "CL30007", "AB003")
        S.Seed("INSERT INTO Iscrizioni_Strutture (Codice_Abbonamento, Codice_Cliente, Codice_Iscrizione, Codice_Struttura, Tipologia, Sedute, SeduteFatte, Data_Inizio, Data_Scadenza, Data_Fine, Scaduta, Chiusa, Prog_Riga, Giornaliero) " &
               "VALUES ('AB004', 'CL30007', 'ISCL30007P', 'ST002', 1, 0, 0, DATEADD(day, -30, GETDATE()), DATEADD(day, 30, GETDATE()), DATEADD(day, 30, GETDATE()), 0, 0, 2, 0)")
        Leggi("CL30007", 1)
        Leggi("CL30007", 1)
        Assert.Equal(2, Presenze("CL30007"))
        Assert.Equal(1, CInt(Scalar(S.Db, "SELECT Count(*) FROM Presenze_Strutture WHERE Codice_Cliente='CL30007' AND Codice_Struttura='ST001'")))
        Assert.Equal(2, CInt(Scalar(S.Db, "SELECT Count(*) FROM Presenze_Strutture WHERE Codice_Cliente='CL30007' AND Codice_Struttura='ST002'")))
    End Sub

    <Fact>
    Public Sub Festivo_a_centro_chiuso_non_entra()
        Dati.Cliente(S, "CL30006", "AB001")
        S.Seed("INSERT INTO Tabella_Festivi (ID_Festivita, Club_Open) VALUES ('" & Today.ToString("yyyy-MM-dd") & "', 0)")
        Try
            Leggi("CL30006", 1)
            Assert.Equal(0, Presenze("CL30006"))
        Finally
            S.Seed("DELETE FROM Tabella_Festivi")
        End Try
    End Sub

    <Fact>
    Public Sub Uscita_oltre_l_orario_mostra_l_ora_in_24_ore()
        Dim oraUscita = Now.AddMinutes(-10)
        Dati.Cliente(S, "CL30002", "AB001")
        S.Seed("INSERT INTO Controllo_Fascia_Oraria (Modalita, Codice_Cliente, Codice_Bis, Data_Presenza, Ora_Presenza, AOre, IndTerminale, ID_Presenza, ID_Entrata, Punti) " &
               "VALUES (2, 'CL30002', 'CL30002', '" & Today.ToString("yyyy-MM-dd") & "', '1899-12-30 " & Now.AddHours(-1).ToString("HH:mm:ss") & "', '1899-12-30 " & oraUscita.ToString("HH:mm:ss") & "', 1, 1, 7, 0)")
        Leggi("CL30002", 2)
        Assert.Equal("USCITA CONSENTITA ORE: " & oraUscita.ToString("HH:mm"),
                     Scalar(S.Db, "SELECT DesIrregolari FROM Log_Entrate WHERE Codice_Cliente='CL30002' AND Uscita=1"))
    End Sub

    <Fact>
    Public Sub Senza_abbonamento_entra_con_la_money_card_secondo_la_tariffa_del_terminale_di_uscita()
        S.Seed("INSERT INTO Anagrafica_Clienti (Codice_Cliente, Cognome, Nome, Stato, Fido_Cliente, Controlli_Cliente) VALUES ('CL30003', 'VERDI', 'LUCA', 2, 0, 0)",
               "INSERT INTO Gestione_MoneyCard (Cd_MoneyCard, Codice_Cliente, Data_Inizio, Importo, Importo_Omaggio, Importo_Usato) VALUES (1, 'CL30003', DATEADD(day, -1, GETDATE()), 20, 0, 0)",
               "INSERT INTO Dettaglio_Terminali (Indirizzo, Descrizione, Codice_Struttura, Tipo_Terminale, Uscita) VALUES (19, 'USCITA A TARIFFA', 'ST001', 1, -1)")
        ' the exit terminal's ID differs from its address 19: the tariff is found by ID
        Dim idUscita = CInt(Scalar(S.Db, "SELECT ID FROM Dettaglio_Terminali WHERE Indirizzo=19"))
        S.Seed("INSERT INTO Dettaglio_Terminali_Uscita (ID_Terminale, ID_Terminale_Entrata) VALUES (" & idUscita & ", (SELECT ID FROM Dettaglio_Terminali WHERE Indirizzo=1))",
               "INSERT INTO Dettaglio_Terminali_Punti (ID_Terminale, Tipo, DDSettimana, Fascia_Ini, Fascia_Fin, Data_Validita, Importo) VALUES (" & idUscita & ", 3, 0, '1899-12-30 00:00:00', '1899-12-30 23:59:59', DATEADD(day, -1, GETDATE()), 5)")
        Try
            Leggi("CL30003", 1)
            Assert.Equal(1, Presenze("CL30003"))
            Assert.Equal("INGRESSO CON MONEY CARD", Scalar(S.Db, "SELECT TestoIrr FROM wTmp_DatiAccessi WHERE Codice='CL30003'"))
        Finally
            S.Seed("DELETE FROM Dettaglio_Terminali_Uscita", "DELETE FROM Dettaglio_Terminali WHERE Indirizzo=19")
        End Try
    End Sub

    <Fact>
    Public Sub Money_card_a_prestazioni_somma_il_credito_di_piu_carte()
        ' entry 18 costs 5; two cards of a listed type without activity links hold 3 and 4: together they pay
        S.Seed("INSERT INTO Tabella_MoneyCard (Descrizi, ID_TipoMC) VALUES ('RICARICA', 1)",
               "INSERT INTO Anagrafica_Clienti (Codice_Cliente, Cognome, Nome, Stato, Fido_Cliente, Controlli_Cliente) VALUES ('CL30008', 'GIALLI', 'PIA', 2, 0, 0)",
               "INSERT INTO Gestione_MoneyCard (Cd_MoneyCard, Codice_Cliente, ID_TipoMC, Data_Inizio, Importo, Importo_Omaggio, Importo_Usato) VALUES (81, 'CL30008', 1, DATEADD(day, -1, GETDATE()), 3, 0, 0)",
               "INSERT INTO Gestione_MoneyCard (Cd_MoneyCard, Codice_Cliente, ID_TipoMC, Data_Inizio, Importo, Importo_Omaggio, Importo_Usato) VALUES (82, 'CL30008', 1, DATEADD(day, -1, GETDATE()), 4, 0, 0)",
               "INSERT INTO Dettaglio_Terminali (Indirizzo, Descrizione, Codice_Struttura, Tipo_Terminale, Uscita, Segnale_Vai, Segnale_Stop) VALUES (18, 'INGRESSO A TARIFFA', 'ST001', 1, 0, -1, -1)",
               "INSERT INTO Dettaglio_Terminali_Punti (ID_Terminale, Tipo, DDSettimana, Fascia_Ini, Fascia_Fin, Data_Validita, Importo) SELECT ID, 2, 0, '1899-12-30 00:00:00', '1899-12-30 23:59:59', DATEADD(day, -1, GETDATE()), 5 FROM Dettaglio_Terminali WHERE Indirizzo=18")
        Try
            Leggi("CL30008", 18)
            Assert.Equal(1, Presenze("CL30008"))
            Assert.Equal(5.0, CDbl(Scalar(S.Db, "SELECT Sum(Importo_Usato) FROM Gestione_MoneyCard WHERE Codice_Cliente='CL30008'")))
        Finally
            S.Seed("DELETE FROM Tabella_MoneyCard")
        End Try
    End Sub

    <Fact>
    Public Sub Gympass_convalida_solo_i_check_in_noti()
        S.Seed("UPDATE Impostazioni_Funzionamento SET URL_Gympass='http://127.0.0.1:18000/gympass/', APIKey_Gympass='KEY012', IDGym_Gympass='GYM1'",
               "INSERT INTO Anagrafica_Abbonamenti (Codice_Abbonamento, Descrizione, FrequenzaDD, ID_Intervallo, Tempo_Permanenza, Giornaliero, Gympass, IDGym_Gympass) VALUES ('AB006', 'GYMPASS', 0, 0, 0, 0, -1, '')")
        Dati.Cliente(S, "CL30004", "AB006")
        Dati.Cliente(S, "CL30005", "AB006")
        S.Seed("UPDATE Anagrafica_Clienti SET ID_Gympass='GP-4' WHERE Codice_Cliente='CL30004'",
               "UPDATE Anagrafica_Clienti SET ID_Gympass='GP-5' WHERE Codice_Cliente='CL30005'")
        Try
            Using w As New WebClient()
                w.UploadString("http://127.0.0.1:18000/gympass/checkins", "{""gympass_id"":""GP-4"",""gym_id"":""GYM1""}")
            End Using
            Leggi("CL30004", 1)
            Leggi("CL30005", 1)
            Assert.Equal(1, Presenze("CL30004"))
            Assert.Equal(0, Presenze("CL30005"))
            Dim stato = File.ReadAllText(Path.Combine(RunDir("services"), "gympass.json"))
            Assert.Contains("""gympass_id"": ""GP-5""", stato)
            Assert.Contains("""api_key"": ""KEY012""", stato)
        Finally
            S.Seed("UPDATE Impostazioni_Funzionamento SET URL_Gympass=NULL, APIKey_Gympass=NULL, IDGym_Gympass=NULL")
        End Try
    End Sub

End Class
