-- The product database (one for every part), in its plainest working form: the tables, views, functions and procedures
-- that the parts' jobs use, with the columns they use. Work tables follow the product's convention: rows go into
-- wTmp_X_SQL and are read, updated and deleted through the view wTmp_X.

CREATE TABLE Impostazioni_Funzionamento (
    EMail_Nome_Mittente nvarchar(100),
    EMail_Indirizzo_Mittente nvarchar(100),
    SMTP_Server nvarchar(100),
    SMTP_User nvarchar(100),
    SMTP_Pwd nvarchar(100),
    SMTP_Port int DEFAULT 0,
    SMTP_SSL int DEFAULT 0,
    Canc_Web int NULL DEFAULT 0,
    Carrello_Registra_Web int NULL DEFAULT 0,
    APIKey_ServicePay nvarchar(255) NULL DEFAULT '',
    SecretKey_ServicePay nvarchar(255) NULL DEFAULT '',
    APIKey_Gympass nvarchar(255),
    AnticipoPren int DEFAULT 0,
    Cd_Iva nvarchar(255),
    Codice_Centro nvarchar(20),
    DB_Unico int DEFAULT 0,
    Gestione_Entrate int,
    Gestisci_Foto int,
    Giorni_Sospensione int DEFAULT 0,
    IDGym_Gympass nvarchar(255),
    Intervallo_Presenze int,
    NoEntry10 int,
    NoEntry11 int,
    NoEntry12 int,
    NoEntry14 int,
    NoEntry15 int,
    NoEntry16 int,
    NoEntry17 int,
    NoEntry18 int,
    NoEntry19 int,
    NoEntry2 int,
    NoEntry20 int,
    NoEntry21 int,
    NoEntry22 int,
    NoEntry3 int,
    NoEntry4 int,
    NoEntry5 int,
    NoEntry6 int,
    NoEntry7 int,
    NoEntry8 int,
    NoEntry9 int,
    NoExit int,
    Orari_Ingresso int,
    Path_Foto nvarchar(255),
    PrenComePres int,
    Struttura_Biglietti nvarchar(255),
    Tempo_Attesa int,
    Tolleranza1 float,
    Tolleranza11 float,
    Tolleranza12 float,
    Tolleranza13 float,
    Tolleranza14 float,
    Tolleranza15 float,
    Tolleranza16 float,
    Tolleranza17 float,
    Tolleranza18 float,
    Tolleranza19 float,
    Tolleranza2 float,
    Tolleranza3 float,
    Tolleranza4 float,
    Tolleranza5 float,
    Tolleranza6 float,
    Tolleranza7 float,
    Tolleranza9 float,
    TolleranzaU float,
    URL_Gympass nvarchar(255),
    Utilizza_CodBis int,
    BaseURL_MyWellness nvarchar(255) NULL,
    UserName_MyWellness nvarchar(100) NULL,
    Pwd_MyWellness nvarchar(100) NULL,
    FacilityURL_MyWellness nvarchar(100) NULL,
    APIKey_MyWellness nvarchar(255) NULL,
    Merchant_ServicePay nvarchar(50),
    URL_ServicePay nvarchar(255),
    URL_SmallPay nvarchar(255),
    ID_SmallPay nvarchar(50),
    Merchant_SmallPay nvarchar(50),
    Dominio_SmallPay nvarchar(100),
    Obbligo_Doc_Associati int DEFAULT 0,
    Cd_Iva_MoneyC nvarchar(10),
    Codice_Operatore_Incassi nvarchar(20),
    Codice_Cliente_Fittizio nvarchar(16),
    EMail_Tipo int DEFAULT 0,
    Cd_Modello_Invio_Doc int DEFAULT 0,
    Multi_Cassa int DEFAULT 0,
    IP_Push nvarchar(255),
    Centro_Push nvarchar(100),
    User_FE nvarchar(50) NULL,
    Pwd_FE nvarchar(50) NULL,
    Licenza_FE nvarchar(50) NULL,
    Path_FE nvarchar(255) NULL,
    MailChimpAPIKey nvarchar(255),
    Attivita_Generica nvarchar(255) NULL,
    Biglietti_Giorni int NULL DEFAULT 0,
    Cd_Azione_Web nvarchar(255) NULL,
    Cd_Fonte_Web nvarchar(255) NULL,
    Cd_Magazzino int NULL DEFAULT 0,
    Cd_Pagamento_PayPal nvarchar(255) NULL,
    Codice_Consulente_Web nvarchar(255) NULL,
    Codice_Impianto nvarchar(255) NULL,
    Considera_Attesa_Web int NULL DEFAULT 0,
    Corso_Piscina int NULL DEFAULT 0,
    Costo_Soci int NULL DEFAULT 0,
    Data_Fine_Obb datetime NULL,
    Easy_Ticket_MC int NULL DEFAULT 0,
    EasyP_Abb int NULL DEFAULT 0,
    EasyP_Art int NULL DEFAULT 0,
    EasyP_MC int NULL DEFAULT 0,
    EasyP_Pac int NULL DEFAULT 0,
    EasyP_Pre int NULL DEFAULT 0,
    EasyP_SF int NULL DEFAULT 0,
    Escludi_Carrello int NULL DEFAULT 0,
    Fascia_Eta nvarchar(255) NULL,
    Giorni_Missed int NULL DEFAULT 0,
    Giorni_Prospect int NULL DEFAULT 0,
    Giorni_Riac int NULL DEFAULT 0,
    Giorni_Rinnovo int NULL DEFAULT 0,
    Gratuito_Libero int NULL DEFAULT 0,
    Limite_Web int NULL DEFAULT 0,
    Link_Folder_Pers nvarchar(255) NULL,
    M2 int NULL DEFAULT 0,
    M3 int NULL DEFAULT 0,
    Max_Num_Sosp int NULL DEFAULT 0,
    Min_Giorni_Sosp int NULL DEFAULT 0,
    OscuraDati_Web int NULL DEFAULT 0,
    Periodo_Privacy nvarchar(255) NULL,
    Piani_Attivi int NULL DEFAULT 0,
    Piani_Utenti int NULL DEFAULT 0,
    Punti_Rec1 int NULL DEFAULT 0,
    Punti_Rec2 int NULL DEFAULT 0,
    Punti_Rec_Giorni int NULL DEFAULT 0,
    Reg_Pren_Aut int NULL DEFAULT 0,
    SMS_Mittente nvarchar(255) NULL,
    SMS_Pwd nvarchar(255) NULL,
    SMS_User nvarchar(255) NULL,
    Token_OnDemand nvarchar(255) NULL,
    Vendite_Singole int NULL DEFAULT 0
)
GO
CREATE TABLE Anagrafica_Clienti (
    Codice_Cliente nvarchar(20),
    Email_CC nvarchar(100),
    Codice_Bis nvarchar(255),
    Codice_Consulente nvarchar(255),
    Cognome nvarchar(255),
    Controlli_Cliente int,
    Data_Registrazione datetime,
    Fido_Cliente float,
    Foto nvarchar(255),
    ID_Gympass nvarchar(255),
    Indirizzo nvarchar(100),
    Nome nvarchar(255),
    Note_Accessi nvarchar(255),
    Stato int DEFAULT 0,
    Codice_Istruttore nvarchar(50),
    Codice_Medico nvarchar(50),
    Codice_Fisioterapista nvarchar(50),
    Codice_Estetista nvarchar(50),
    Sesso tinyint NULL DEFAULT 0,
    Data_Nascita datetime NULL,
    EMail nvarchar(255) NULL,
    CAP nvarchar(10) NULL,
    Codice_Citta nvarchar(20) NULL,
    Provincia nvarchar(10) NULL,
    Telefono nvarchar(50) NULL,
    Cellulare nvarchar(50) NULL,
    Note_I nvarchar(4000) NULL,
    ID_MyWellness nvarchar(255) NULL,
    Data_MyWellness datetime NULL,
    Cognome_G nvarchar(50),
    Nome_G nvarchar(50),
    Cognome_G2 nvarchar(50),
    Nome_G2 nvarchar(50),
    RifDoc_G int DEFAULT 0,
    Codice_Fisc nvarchar(16),
    Codice_Fisc_G nvarchar(16),
    Codice_Fisc_G2 nvarchar(16),
    Partita_IVA nvarchar(20),
    Invio_Doc int DEFAULT 0,
    Codice_Ente nvarchar(16),
    Luogo_Nascita nvarchar(100),
    Provincia_2 nvarchar(50),
    Nazionalita int NULL,
    EMailPEC_FE nvarchar(100) NULL,
    Codice_Destinatario_FE nvarchar(7) NULL,
    Cd_Fonte int NULL DEFAULT 0,
    Cliente_Pwd nvarchar(255) NULL,
    Cliente_User nvarchar(255) NULL,
    Codice_Cliente_Acc nvarchar(255) NULL,
    Data_Certificato datetime NULL,
    Data_Firma_Privacy datetime NULL,
    Data_Firma_Privacy_Ini datetime NULL,
    Firma_Privacy int NULL DEFAULT 0,
    ID_Conv int NULL DEFAULT 0,
    [Note] nvarchar(4000) NULL,
    PrimoAcc_Web datetime NULL,
    Privacy int NULL DEFAULT 0,
    Punti_Fedelta float NULL DEFAULT 0,
    Web int NULL DEFAULT 0
)
GO
CREATE TABLE wTmp_Mailing_SQL (
    Codice_Cliente nvarchar(20),
    Cognome nvarchar(50),
    Nome nvarchar(50),
    Email nvarchar(100),
    Email_CC nvarchar(100),
    Oggetto_Messaggio nvarchar(200),
    Testo_Messaggio nvarchar(max),
    Conferma int DEFAULT 0,
    Formato_Messaggio int DEFAULT 1,
    DesAppuntamento nvarchar(200),
    DesAbbonamento nvarchar(200),
    Cliente_Pwd nvarchar(50),
    Cliente_User nvarchar(50),
    Voucher nvarchar(50),
    Data_Scadenza1 datetime,
    Data_Scadenza2 datetime,
    Data_Scadenza3 datetime,
    Data_Scadenza4 datetime,
    Data_Scadenza5 datetime,
    Data_Scadenza6 datetime,
    Data_Scadenza7 datetime,
    Data_Scadenza8 datetime,
    Codice_Coupon nvarchar(50),
    Scadenza_Coupon datetime,
    Note_Coupon nvarchar(200),
    Nome_Coupon nvarchar(100),
    Codice_GCard nvarchar(50),
    Scadenza_GCard datetime,
    Nome_GCard nvarchar(100),
    Importo_GCard numeric(18, 2),
    Importo numeric(18, 2),
    IDK int IDENTITY(1,1),
    ID_Modello int,
    ID_Audience nvarchar(50),
    ID_Task int,
    Cd_Comunicazione int
)
GO
CREATE VIEW wTmp_Mailing AS SELECT * FROM wTmp_Mailing_SQL
GO
CREATE TABLE wTmp_ClientiEta_SQL (
    Codice nvarchar(20)
)
GO
CREATE VIEW wTmp_ClientiEta AS SELECT * FROM wTmp_ClientiEta_SQL
GO
CREATE TABLE Gestione_Iscrizioni (
    Codice_Iscrizione nvarchar(20),
    Codice_Abbonamento nvarchar(255),
    Codice_Cliente nvarchar(255),
    Data_Fine datetime,
    Data_Inizio datetime,
    Descrizione nvarchar(255),
    Punti int DEFAULT 0,
    Punti_Uti int DEFAULT 0,
    Scaduta int DEFAULT 0,
    Data_Scadenza datetime NULL,
    Cd_Iscrizione int IDENTITY(1,1) NOT NULL,
    Rinnovo_Aut int DEFAULT 0,
    NRinnovo_Aut int DEFAULT 0,
    Automatico int NULL DEFAULT 0,
    Cambio int NULL,
    Cambio_Iscrizione nvarchar(255) NULL,
    Cd_Intestazione int NULL DEFAULT 0,
    Cessione int NULL DEFAULT 0,
    Codice nvarchar(255) NULL,
    Codice_Centro nvarchar(255) NULL,
    Codice_Promo nvarchar(255) NULL,
    Costo_Iscrizione float NULL DEFAULT 0,
    Data_Reg datetime NULL,
    Durata_Omaggio int NULL DEFAULT 0,
    Fatto int NULL DEFAULT 0,
    Last_Date datetime NULL,
    Note_Sconto float NULL DEFAULT 0,
    Sconto float NULL DEFAULT 0,
    UMTemporale_Omaggio int NULL DEFAULT 0,
    Web_Pren int NULL DEFAULT 0
)
GO
CREATE TABLE Contatori (
    Contatore nvarchar(255),
    Cd_Tipo int DEFAULT 0,
    ContatoreN int DEFAULT 0
)
GO
CREATE TABLE Anagrafica_Corsi (
    Intensita int NULL DEFAULT 0,
    Invio_Email_Centro int NULL DEFAULT 0,
    Invio_Email_Cliente int NULL DEFAULT 0,
    Invio_Email_Disd int NULL DEFAULT 0,
    Invio_SMS_Lista int NULL DEFAULT 0,
    Limite_Disdetta int NULL DEFAULT 0,
    Limite_Disdetta_Web int NULL DEFAULT 0,
    Pren_Mul int NULL DEFAULT 0,
    Presenze_Web int NULL DEFAULT 0,
    Presenze_Web_Periodo int NULL DEFAULT 0,
    Tipo_Attivita int NULL DEFAULT 0,
    Tolleranza int NULL DEFAULT 0,
    UM_Disdetta int NULL DEFAULT 0,
    UM_Disdetta_Web int NULL DEFAULT 0,
    Verifica_Capienza_Web int NULL DEFAULT 0,
    APrenotazione int DEFAULT 0,
    Codice_Area nvarchar(255),
    Codice_Centro nvarchar(20),
    Codice_Corso nvarchar(255),
    Con_Accompagnatore int,
    Descrizione nvarchar(255),
    NoVerifica_Ingresso int,
    Cd_Iva nvarchar(10),
    A_Mesi int NULL DEFAULT 0,
    Attivo int NULL DEFAULT 0,
    Codice_Struttura nvarchar(255) NULL,
    Costo_Corso float NULL DEFAULT 0,
    Costo_Corso2 float NULL DEFAULT 0,
    Costo_Corso3 float NULL DEFAULT 0,
    Costo_Corso4 float NULL DEFAULT 0,
    Costo_Corso_Abb float NULL DEFAULT 0,
    Costo_Corso_Abb2 float NULL DEFAULT 0,
    Costo_Corso_Abb3 float NULL DEFAULT 0,
    Costo_Corso_Abb4 float NULL DEFAULT 0,
    Da_Mesi int NULL DEFAULT 0,
    Data_Fine datetime NULL,
    Data_Inizio datetime NULL,
    DayAdd_Web int NULL DEFAULT 0,
    Durata_Std int NULL DEFAULT 0,
    Fascia_Web int NULL DEFAULT 0,
    Giorni_Pren_Web int NULL DEFAULT 0,
    Gratuito int NULL DEFAULT 0,
    Intervallo_Pren int NULL DEFAULT 0,
    Limite_Blocco int NULL DEFAULT 0,
    Limite_Web int NULL DEFAULT 0,
    Link_Folder nvarchar(255) NULL,
    MaxClienti int NULL DEFAULT 0,
    MaxClienti_Web int NULL DEFAULT 0,
    Min_Pren_Blocco1 int NULL DEFAULT 0,
    Mod_Scalo int NULL DEFAULT 0,
    Msg1_Web nvarchar(255) NULL,
    Msg2_Web nvarchar(255) NULL,
    NoLista_Web int NULL DEFAULT 0,
    OnDemand nvarchar(255) NULL,
    Ora_Pren_Web datetime NULL,
    OraFine_Can_Web datetime NULL,
    OraFine_Pren datetime NULL,
    OraFine_Pren_Web datetime NULL,
    OraInizio_Can_Web datetime NULL,
    OraInizio_Pren datetime NULL,
    OraInizio_Pren_Web datetime NULL,
    Perc_Pren_Web float NULL DEFAULT 0,
    Pren_ADebito_Web int NULL DEFAULT 0,
    SitoWeb nvarchar(255) NULL,
    SN int NULL DEFAULT 0,
    StartFascia_Web datetime NULL,
    UM_Blocco int NULL DEFAULT 0,
    Unita_Pagamento int NULL DEFAULT 0,
    VideoLink nvarchar(255) NULL,
    Vis_Addetto_Web int NULL DEFAULT 0,
    WDay_Inizio_Web int NULL DEFAULT 0,
    Web_List int NULL DEFAULT 0,
    Codice_Centro_Web int NULL DEFAULT 0,
    Limite_Pren_Web int NULL DEFAULT 0
)
GO
CREATE TABLE Anagrafica_Servizi (
    Intensita int NULL DEFAULT 0,
    Invio_Email_Centro int NULL DEFAULT 0,
    Invio_Email_Cliente int NULL DEFAULT 0,
    Invio_Email_Disd int NULL DEFAULT 0,
    Invio_SMS_Lista int NULL DEFAULT 0,
    Limite_Disdetta int NULL DEFAULT 0,
    Limite_Disdetta_Web int NULL DEFAULT 0,
    Pren_Mul int NULL DEFAULT 0,
    Presenze_Web int NULL DEFAULT 0,
    Presenze_Web_Periodo int NULL DEFAULT 0,
    Tipo_Attivita int NULL DEFAULT 0,
    Tolleranza int NULL DEFAULT 0,
    UM_Disdetta int NULL DEFAULT 0,
    UM_Disdetta_Web int NULL DEFAULT 0,
    Verifica_Capienza_Web int NULL DEFAULT 0,
    APrenotazione int DEFAULT 0,
    Codice_Area nvarchar(255),
    Codice_Centro nvarchar(20),
    Codice_Servizio nvarchar(255),
    Con_Accompagnatore int,
    Data_Fine datetime,
    Data_Inizio datetime,
    Descrizione nvarchar(255),
    NoVerifica_Ingresso int,
    Cd_Iva nvarchar(10),
    Attivo int NULL DEFAULT 0,
    Costo_Servizio float NULL DEFAULT 0,
    Costo_Servizio2 float NULL DEFAULT 0,
    Costo_Servizio3 float NULL DEFAULT 0,
    Costo_Servizio4 float NULL DEFAULT 0,
    Costo_Servizio_Abb float NULL DEFAULT 0,
    Costo_Servizio_Abb2 float NULL DEFAULT 0,
    Costo_Servizio_Abb3 float NULL DEFAULT 0,
    Costo_Servizio_Abb4 float NULL DEFAULT 0,
    DayAdd_Web int NULL DEFAULT 0,
    Durata_Std int NULL DEFAULT 0,
    Fascia_Web int NULL DEFAULT 0,
    Giorni_Pren_Web int NULL DEFAULT 0,
    Gratuito int NULL DEFAULT 0,
    Intervallo_Pren int NULL DEFAULT 0,
    Limite_Blocco int NULL DEFAULT 0,
    Limite_Web int NULL DEFAULT 0,
    MaxClienti int NULL DEFAULT 0,
    MaxClienti_Web int NULL DEFAULT 0,
    Min_Pren_Blocco1 int NULL DEFAULT 0,
    Mod_Scalo int NULL DEFAULT 0,
    Msg1_Web nvarchar(255) NULL,
    NoLista_Web int NULL DEFAULT 0,
    Ora_Pren_Web datetime NULL,
    OraFine_Can_Web datetime NULL,
    OraFine_Pren datetime NULL,
    OraFine_Pren_Web datetime NULL,
    OraInizio_Can_Web datetime NULL,
    OraInizio_Pren datetime NULL,
    OraInizio_Pren_Web datetime NULL,
    Perc_Pren_Web float NULL DEFAULT 0,
    Pren_ADebito_Web int NULL DEFAULT 0,
    SitoWeb nvarchar(255) NULL,
    StartFascia_Web datetime NULL,
    UM_Blocco int NULL DEFAULT 0,
    Unita_Pagamento int NULL DEFAULT 0,
    VideoLink nvarchar(255) NULL,
    Vis_Addetto_Web int NULL DEFAULT 0,
    WDay_Inizio_Web int NULL DEFAULT 0,
    Web_List int NULL DEFAULT 0,
    Codice_Centro_Web int NULL DEFAULT 0,
    Limite_Pren_Web int NULL DEFAULT 0
)
GO
CREATE TABLE Anagrafica_Strutture (
    Invio_Email_Centro int NULL DEFAULT 0,
    Invio_Email_Cliente int NULL DEFAULT 0,
    Invio_Email_Disd int NULL DEFAULT 0,
    Invio_SMS_Lista int NULL DEFAULT 0,
    Limite_Disdetta int NULL DEFAULT 0,
    Limite_Disdetta_Web int NULL DEFAULT 0,
    Max_Biglietti int NULL DEFAULT 0,
    Pren_Mul int NULL DEFAULT 0,
    Presenze_Web int NULL DEFAULT 0,
    Presenze_Web_Periodo int NULL DEFAULT 0,
    Tolleranza int NULL DEFAULT 0,
    UM_Disdetta int NULL DEFAULT 0,
    UM_Disdetta_Web int NULL DEFAULT 0,
    APrenotazione int DEFAULT 0,
    Abilita_Ingresso int,
    Codice_Area nvarchar(255),
    Codice_Centro nvarchar(20),
    Codice_Struttura nvarchar(255),
    Con_Accompagnatore int,
    Descrizione nvarchar(255),
    Esterna int,
    NoVerifica_Ingresso int,
    Cd_Iva nvarchar(10),
    Attivo int NULL DEFAULT 0,
    Costo_Struttura float NULL DEFAULT 0,
    Costo_Struttura2 float NULL DEFAULT 0,
    Costo_Struttura3 float NULL DEFAULT 0,
    Costo_Struttura4 float NULL DEFAULT 0,
    Costo_Struttura_Abb float NULL DEFAULT 0,
    Costo_Struttura_Abb2 float NULL DEFAULT 0,
    Costo_Struttura_Abb3 float NULL DEFAULT 0,
    Costo_Struttura_Abb4 float NULL DEFAULT 0,
    DayAdd_Web int NULL DEFAULT 0,
    Durata_Std int NULL DEFAULT 0,
    Fascia_Web int NULL DEFAULT 0,
    Giorni_Pren_Web int NULL DEFAULT 0,
    Gratuito int NULL DEFAULT 0,
    Intervallo_Pren int NULL DEFAULT 0,
    Limite_Blocco int NULL DEFAULT 0,
    Limite_Web int NULL DEFAULT 0,
    Link_Folder nvarchar(255) NULL,
    MaxClienti int NULL DEFAULT 0,
    MaxClienti_Web int NULL DEFAULT 0,
    Min_Pren_Blocco1 int NULL DEFAULT 0,
    Mod_Scalo int NULL DEFAULT 0,
    Msg1_Web nvarchar(255) NULL,
    Msg2_Web nvarchar(255) NULL,
    Ora_Pren_Web datetime NULL,
    OraFine_Can_Web datetime NULL,
    OraFine_Pren datetime NULL,
    OraFine_Pren_Web datetime NULL,
    OraInizio_Can_Web datetime NULL,
    OraInizio_Pren datetime NULL,
    OraInizio_Pren_Web datetime NULL,
    Perc_Pren_Web float NULL DEFAULT 0,
    Pren_ADebito_Web int NULL DEFAULT 0,
    SitoWeb nvarchar(255) NULL,
    StartFascia_Web datetime NULL,
    UM_Blocco int NULL DEFAULT 0,
    Unita_Pagamento int NULL DEFAULT 0,
    Video_OnDemand nvarchar(255) NULL,
    VideoLink nvarchar(255) NULL,
    WDay_Inizio_Web int NULL DEFAULT 0,
    Web_List int NULL DEFAULT 0,
    Codice_Centro_Web int NULL DEFAULT 0,
    NoLista_Web int NULL DEFAULT 0,
    Vis_Addetto_Web int NULL DEFAULT 0,
    Limite_Pren_Web int NULL DEFAULT 0
)
GO
CREATE TABLE Gestione_Prenotazioni_Corsi (
    DaLista_Aut int NULL DEFAULT 0,
    Ingresso int NULL DEFAULT 0,
    Codice_Abbonamento nvarchar(255),
    Codice_Cliente nvarchar(255),
    Codice_Corso nvarchar(255),
    Codice_Iscrizione nvarchar(255),
    Data_Prenotazione datetime,
    Enroll int DEFAULT 0,
    ID int IDENTITY(1,1) NOT NULL,
    ID_Aggiunta int DEFAULT 0,
    ID_Corso int DEFAULT 0,
    ID_Iscrizione int DEFAULT 0,
    ID_Pacchetto int DEFAULT 0,
    Ingresso_Scalato int DEFAULT 0,
    Punti_Uti int DEFAULT 0,
    Usata int DEFAULT 0,
    Codice_Centro nvarchar(255) NULL,
    Codice_Operatore nvarchar(255) NULL,
    Costo_Prenotazione float NULL DEFAULT 0,
    ID_PrenotazioneOmaggio int NULL DEFAULT 0,
    LastMin int NULL DEFAULT 0,
    Omaggio int NULL DEFAULT 0,
    Pagato int NULL DEFAULT 0,
    Promo int NULL DEFAULT 0,
    Web_Pren int NULL DEFAULT 0
)
GO
CREATE TABLE Gestione_Prenotazioni_Servizi (
    DaLista_Aut int NULL DEFAULT 0,
    Ingresso int NULL DEFAULT 0,
    Codice_Abbonamento nvarchar(255),
    Codice_Cliente nvarchar(255),
    Codice_Iscrizione nvarchar(255),
    Codice_Servizio nvarchar(255),
    Data_Prenotazione datetime,
    Enroll int DEFAULT 0,
    ID int IDENTITY(1,1) NOT NULL,
    ID_Aggiunta int DEFAULT 0,
    ID_Iscrizione int DEFAULT 0,
    ID_Pacchetto int DEFAULT 0,
    ID_Servizio int DEFAULT 0,
    Ingresso_Scalato int DEFAULT 0,
    Punti_Uti int DEFAULT 0,
    Usata int DEFAULT 0,
    Codice_Centro nvarchar(255) NULL,
    Codice_Operatore nvarchar(255) NULL,
    Costo_Prenotazione float NULL DEFAULT 0,
    ID_PrenotazioneOmaggio int NULL DEFAULT 0,
    LastMin int NULL DEFAULT 0,
    Omaggio int NULL DEFAULT 0,
    Pagato int NULL DEFAULT 0,
    Promo int NULL DEFAULT 0,
    Web_Pren int NULL DEFAULT 0
)
GO
CREATE TABLE Anagrafica_Abbonamenti (
    Scadenza_Fissa datetime NULL,
    Codice_Abbonamento nvarchar(255),
    Descrizione nvarchar(255),
    FrequenzaDD int,
    Giornaliero int DEFAULT 0,
    Gympass int,
    IDGym_Gympass nvarchar(255),
    ID_Intervallo int,
    Tempo_Permanenza int,
    MyWellness int DEFAULT 0,
    Cd_Iva nvarchar(10),
    Perc_Iva float DEFAULT 100,
    Cd_Iva2 nvarchar(10),
    Cd_Iva_S nvarchar(10),
    Des_EF int DEFAULT 0,
    Note_EF nvarchar(255) NULL,
    Can_Solo_Web int NULL DEFAULT 0,
    Codice_AreaR int NULL DEFAULT 0,
    Codice_Centro nvarchar(255) NULL,
    Costo_Abbonamento float NULL DEFAULT 0,
    Foto nvarchar(255) NULL,
    Gest_Sosp_Web int NULL DEFAULT 0,
    Limite_Pren_Web int NULL DEFAULT 0,
    Limite_Web int NULL DEFAULT 0,
    Liv_AreaR int NULL DEFAULT 0,
    Max_Giorni_Sosp int NULL DEFAULT 0,
    Max_Giorni_Sosp_U int NULL DEFAULT 0,
    Max_Num_Sosp int NULL DEFAULT 0,
    Min_Giorni_Sosp int NULL DEFAULT 0,
    Note_Web nvarchar(255) NULL,
    Pass int NULL DEFAULT 0,
    Periodo_Attivazione int NULL DEFAULT 0,
    Prezzo_Web float NULL DEFAULT 0,
    SitoWeb nvarchar(255) NULL,
    Totale_Web int NULL DEFAULT 0,
    Valido_A_Web datetime NULL,
    Valido_Da_Web datetime NULL,
    Vendita_Esclusiva int NULL DEFAULT 0,
    VideoLink nvarchar(255) NULL,
    Attivo int NULL DEFAULT 0,
    Web int NULL DEFAULT 0,
    Codice_Centro_Web int NULL DEFAULT 0
)
GO
CREATE TABLE Anagrafica_Pacchetti (
    Scadenza_Fissa datetime NULL,
    Codice_Pacchetto nvarchar(255),
    Codice_Struttura nvarchar(255),
    Descrizione nvarchar(255),
    FrequenzaDD int,
    ID_Intervallo int,
    Tempo_Permanenza int,
    MyWellness int DEFAULT 0,
    Cd_Iva nvarchar(10),
    Perc_Iva float DEFAULT 100,
    Cd_Iva2 nvarchar(10),
    Cd_Iva_S nvarchar(10),
    Des_EF int DEFAULT 0,
    Note_EF nvarchar(255) NULL,
    Can_Solo_Web int NULL DEFAULT 0,
    Codice_Centro nvarchar(255) NULL,
    Costo_Pacchetto float NULL DEFAULT 0,
    Foto nvarchar(255) NULL,
    Gest_Sosp_Web int NULL DEFAULT 0,
    Limite_Pren_Web int NULL DEFAULT 0,
    Limite_Rec int NULL DEFAULT 0,
    Limite_Web int NULL DEFAULT 0,
    Max_Giorni_Sosp int NULL DEFAULT 0,
    Max_Giorni_Sosp_U int NULL DEFAULT 0,
    Max_Num_Sosp int NULL DEFAULT 0,
    Max_Rec int NULL DEFAULT 0,
    Min_Giorni_Sosp int NULL DEFAULT 0,
    Note_Web nvarchar(255) NULL,
    Pacchetto_Abb nvarchar(255) NULL,
    Pass int NULL DEFAULT 0,
    Periodo_Attivazione int NULL DEFAULT 0,
    Prezzo_Web float NULL DEFAULT 0,
    SitoWeb nvarchar(255) NULL,
    Totale_Web int NULL DEFAULT 0,
    Valido_A_Web datetime NULL,
    Valido_Da_Web datetime NULL,
    VideoLink nvarchar(255) NULL,
    Attivo int NULL DEFAULT 0,
    Web int NULL DEFAULT 0,
    Codice_Centro_Web int NULL DEFAULT 0
)
GO
CREATE TABLE Anagrafica_Pacchetti_Multipli (
    Scadenza_Fissa datetime NULL,
    Codice_PacchettoM nvarchar(255),
    Descrizione nvarchar(255),
    FrequenzaDD int,
    Giornaliero int DEFAULT 0,
    ID_Intervallo int,
    Tempo_Permanenza int,
    MyWellness int DEFAULT 0,
    Cd_Iva nvarchar(10),
    Perc_Iva float DEFAULT 100,
    Cd_Iva2 nvarchar(10),
    Cd_Iva_S nvarchar(10),
    Des_EF int DEFAULT 0,
    Note_EF nvarchar(255) NULL,
    Can_Solo_Web int NULL DEFAULT 0,
    Codice_Centro nvarchar(255) NULL,
    Costo_PacchettoM float NULL DEFAULT 0,
    Foto nvarchar(255) NULL,
    Gest_Sosp_Web int NULL DEFAULT 0,
    Limite_Pren_Web int NULL DEFAULT 0,
    Limite_Web int NULL DEFAULT 0,
    Max_Giorni_Sosp int NULL DEFAULT 0,
    Max_Giorni_Sosp_U int NULL DEFAULT 0,
    Max_Num_Sosp int NULL DEFAULT 0,
    Min_Giorni_Sosp int NULL DEFAULT 0,
    Note_Web nvarchar(255) NULL,
    Pacchetto_Abb nvarchar(255) NULL,
    Pass int NULL DEFAULT 0,
    Periodo_Attivazione int NULL DEFAULT 0,
    Prezzo_Web float NULL DEFAULT 0,
    SitoWeb nvarchar(255) NULL,
    Totale_Web int NULL DEFAULT 0,
    Valido_A_Web datetime NULL,
    Valido_Da_Web datetime NULL,
    VideoLink nvarchar(255) NULL,
    Attivo int NULL DEFAULT 0,
    Web int NULL DEFAULT 0,
    Codice_Centro_Web int NULL DEFAULT 0
)
GO
CREATE TABLE ScadenzeFisse_Dettaglio (
    Limite_Scadenza_Fissa datetime NULL,
    Scadenza_Fissa datetime NULL,
    ID_Scadenza int DEFAULT 0,
    Cd_Iva nvarchar(10),
    ID_Ente int,
    Scadenza nvarchar(100) NULL,
    Codice_Centro nvarchar(255) NULL,
    Durata_Std int NULL DEFAULT 0,
    Importo float NULL DEFAULT 0,
    Tipo_Scadenza int NULL DEFAULT 0,
    UM_Durata int NULL DEFAULT 0
)
GO
CREATE TABLE Tabella_ScadenzeFisse (
    Limite_Scadenza_Fissa datetime NULL,
    Scadenza_Fissa datetime NULL,
    Cd_Iva nvarchar(255),
    Durata_Std int DEFAULT 0,
    Gestisci int DEFAULT 0,
    Importo float DEFAULT 0,
    Ingresso int,
    Pagamento int,
    Scadenza nvarchar(255),
    Tipo_Scadenza int DEFAULT 0,
    Cd_Scadenza int DEFAULT 0,
    Blocco_Pren int NULL DEFAULT 0,
    Codice_Scadenza int NULL DEFAULT 0,
    No_Vendite int NULL DEFAULT 0,
    Prog_Soci int NULL DEFAULT 0,
    UM_Durata int NULL DEFAULT 0,
    UnaTantum int NULL DEFAULT 0,
    Validita_Nucleo int NULL DEFAULT 0,
    Web_List int NULL DEFAULT 0,
    Web_Rin int NULL DEFAULT 0
)
GO
CREATE TABLE wTmp_Sospesi_Oggi_SQL (
    Utilita5 datetime NULL,
    Utilita6 datetime NULL,
    ID_Sessione int NULL DEFAULT 0
)
GO
CREATE TABLE WO_Esercizi (
    Cd_Seduta int NULL DEFAULT 0,
    Codice_Esercizio nvarchar(255) NULL,
    ID_Esercizio int NULL DEFAULT 0,
    Note_Istruttore nvarchar(4000) NULL,
    NRiga int NULL DEFAULT 0,
    Suggerimenti nvarchar(4000) NULL
)
GO
CREATE TABLE Tabella_Gruppi (
    Retention_Level int NULL DEFAULT 0,
    Codice nvarchar(255) NULL,
    DesGruppo nvarchar(255) NULL
)
GO
CREATE TABLE wTmp_PF_Resoconto_Punti_SQL (
    ID_Iscrizione int NULL DEFAULT 0,
    ID_Presenza int NULL DEFAULT 0,
    Cd_TipoImp int NULL DEFAULT 0,
    Codice_Cliente nvarchar(255) NULL,
    Codice_Cliente2 nvarchar(255) NULL,
    CodiceN int NULL DEFAULT 0,
    Data_Presenza datetime NULL,
    DesVendita nvarchar(255) NULL,
    ID_Sessione int NULL DEFAULT 0,
    ID_Vendita int NULL DEFAULT 0,
    Limite_Punti float NULL DEFAULT 0,
    Punti int NULL DEFAULT 0,
    Tipo int NULL DEFAULT 0
)
GO
CREATE TABLE WO_Serie (
    Esecuzione nvarchar(4000) NULL,
    Tempo float NULL DEFAULT 0,
    Freq_Card float NULL DEFAULT 0,
    ID_Esercizio int NULL DEFAULT 0,
    IDRiga_Esercizio int NULL DEFAULT 0,
    Kmh_Rpm float NULL DEFAULT 0,
    Livello int NULL DEFAULT 0,
    NSerie int NULL DEFAULT 0,
    Peso float NULL DEFAULT 0,
    Recupero float NULL DEFAULT 0,
    Ripetizioni int NULL DEFAULT 0
)
GO
CREATE TABLE Dettaglio_Terminali (
    Indirizzo int NULL,
    Codice_Struttura nvarchar(255),
    Descrizione nvarchar(255),
    Gestione_Personale int,
    Gestione_Punti int,
    Gestione_Uscita int,
    Gestione_Uscita_Pers int,
    ID int IDENTITY(1,1),
    Indirizzo_IP nvarchar(255),
    Monitor_Aggiuntivo int,
    NRele_Uscita int,
    NRele_Vai int,
    Segnale_Stop int,
    Segnale_Vai int,
    Tipo_Terminale int,
    Uscita int,
    Uscita_Con_Entrata int
)
GO
CREATE TABLE Stato_Terminali (
    Indirizzo int NULL,
    Abbonamento nvarchar(255),
    Cd_SubStruttura int,
    Codice_Cliente nvarchar(255),
    Cognome nvarchar(255),
    Data_Scadenza datetime,
    ID int IDENTITY(1,1),
    ID_Prenotazione int,
    Inviato int DEFAULT 0,
    Messaggio nvarchar(255),
    Nome nvarchar(255),
    Ora_Invio datetime,
    Rinnovo int,
    Stato int DEFAULT 0,
    Tipo int
)
GO
CREATE TABLE Agenda_Istruttore (
    No_Verifica int NULL DEFAULT 0,
    Codice_Istruttore nvarchar(50),
    Data_Appuntamento datetime,
    DaOre datetime,
    AOre datetime,
    Descrizione nvarchar(255),
    Codice_Cliente nvarchar(50),
    Attiva_Prom int,
    Tempo_Prom int,
    Codice2 nvarchar(255) NULL,
    ID int IDENTITY(1,1),
    ID_PivotPrenotazione int NULL DEFAULT 0,
    IDProv int NULL DEFAULT 0,
    Manuale int NULL DEFAULT 0,
    Sostituto int NULL DEFAULT 0,
    Codice_Sostituto nvarchar(255) NULL,
    Tipologia int NULL DEFAULT 0,
    Codice_Centro nvarchar(255) NULL,
    IDPivot_Prenotazione int NULL DEFAULT 0
)
GO
CREATE TABLE Agenda_Medico (
    No_Verifica int NULL DEFAULT 0,
    Codice_Medico nvarchar(50),
    Data_Appuntamento datetime,
    DaOre datetime,
    AOre datetime,
    Descrizione nvarchar(255),
    Codice_Cliente nvarchar(50),
    Attiva_Prom int,
    Tempo_Prom int,
    Codice2 nvarchar(255) NULL,
    ID int IDENTITY(1,1),
    ID_PivotPrenotazione int NULL DEFAULT 0,
    IDProv int NULL DEFAULT 0,
    Manuale int NULL DEFAULT 0,
    Sostituto int NULL DEFAULT 0,
    Codice_Sostituto nvarchar(255) NULL,
    Tipologia int NULL DEFAULT 0,
    Codice_Centro nvarchar(255) NULL
)
GO
CREATE TABLE Agenda_Fisioterapista (
    No_Verifica int NULL DEFAULT 0,
    Codice_Fisioterapista nvarchar(50),
    Data_Appuntamento datetime,
    DaOre datetime,
    AOre datetime,
    Descrizione nvarchar(255),
    Codice_Cliente nvarchar(50),
    Attiva_Prom int,
    Tempo_Prom int,
    Codice2 nvarchar(255) NULL,
    ID int IDENTITY(1,1),
    ID_PivotPrenotazione int NULL DEFAULT 0,
    IDProv int NULL DEFAULT 0,
    Manuale int NULL DEFAULT 0,
    Sostituto int NULL DEFAULT 0,
    Codice_Sostituto nvarchar(255) NULL,
    Tipologia int NULL DEFAULT 0,
    Codice_Centro nvarchar(255) NULL
)
GO
CREATE TABLE Agenda_Estetista (
    No_Verifica int NULL DEFAULT 0,
    Codice_Estetista nvarchar(50),
    Data_Appuntamento datetime,
    DaOre datetime,
    AOre datetime,
    Descrizione nvarchar(255),
    Codice_Cliente nvarchar(50),
    Attiva_Prom int,
    Tempo_Prom int,
    Codice2 nvarchar(255) NULL,
    ID int IDENTITY(1,1),
    ID_PivotPrenotazione int NULL DEFAULT 0,
    IDProv int NULL DEFAULT 0,
    Manuale int NULL DEFAULT 0,
    Sostituto int NULL DEFAULT 0,
    Codice_Sostituto nvarchar(255) NULL,
    Tipologia int NULL DEFAULT 0,
    Codice_Centro nvarchar(255) NULL
)
GO
CREATE TABLE Tabella_MoneyCard (
    Vendita int NULL DEFAULT 0,
    T1 float NULL DEFAULT 0,
    T2 float NULL DEFAULT 0,
    T3 float NULL DEFAULT 0,
    T4 float NULL DEFAULT 0,
    T5 float NULL DEFAULT 0,
    Descrizi nvarchar(255),
    ID_TipoMC int DEFAULT 0,
    Cd_Iva nvarchar(10),
    Codice_Centro nvarchar(255) NULL,
    Notes nvarchar(4000) NULL,
    Attivo int NULL DEFAULT 0,
    Web_List int NULL DEFAULT 0,
    Codice_Centro_Web int NULL DEFAULT 0
)
GO
CREATE TABLE Booking_Clienti (
    Ingresso int NULL DEFAULT 0,
    Codice_Abbonamento nvarchar(255),
    Codice_Cliente nvarchar(255),
    Codice_Iscrizione nvarchar(255),
    ID int IDENTITY(1,1) NOT NULL,
    ID_Aggiunta int DEFAULT 0,
    ID_Iscrizione int DEFAULT 0,
    ID_Pacchetto int DEFAULT 0,
    ID_PivotPrenotazione int DEFAULT 0,
    Ingresso_Scalato int DEFAULT 0,
    Punti_Uti int DEFAULT 0,
    Usata int DEFAULT 0,
    Codice_Centro nvarchar(255) NULL,
    Costo_Prenotazione float NULL DEFAULT 0,
    ID_PrenotazioneOmaggio int NULL DEFAULT 0,
    LastMin int NULL DEFAULT 0,
    Omaggio int NULL DEFAULT 0,
    Promo int NULL DEFAULT 0,
    Web_Pren int NULL DEFAULT 0
)
GO
CREATE TABLE wTmp_AzioniGiornaliere_SQL (
    ID int NULL DEFAULT 0,
    Codice nvarchar(255) NULL,
    Codice_Cliente nvarchar(255) NULL,
    Cognome nvarchar(255) NULL,
    Data_Azione datetime NULL,
    Data_Effettuata datetime NULL,
    Data_Efficacia datetime NULL,
    Eseguita int NULL DEFAULT 0,
    ID_Sessione int NULL DEFAULT 0,
    IndTipologia nvarchar(255) NULL,
    Modalita int NULL DEFAULT 0,
    Nome nvarchar(255) NULL
)
GO
CREATE TABLE wTmp_Presenze_SQL (
    ID int NULL DEFAULT 0,
    Codice_Cliente nvarchar(255) NULL,
    Cognome nvarchar(255) NULL,
    Data_Presenza datetime NULL,
    ID_Presenza int NULL DEFAULT 0,
    ID_Sessione int NULL DEFAULT 0,
    IngressoRegolare int NULL DEFAULT 0,
    Iscrizione nvarchar(255) NULL,
    Nome nvarchar(255) NULL,
    Ora_Presenza datetime NULL,
    Struttura nvarchar(255) NULL
)
GO
CREATE TABLE Abbonamenti_Strutture (
    Codice_Abbonamento nvarchar(255),
    Codice_Struttura nvarchar(255),
    FrequenzaDD int,
    ID_Intervallo int,
    Tempo_Permanenza int,
    Limite_Rec int NULL DEFAULT 0,
    Max_Rec int NULL DEFAULT 0
)
GO
CREATE TABLE AnagraficaC_Clienti (
    Codice_Cliente nvarchar(255),
    Data_Rinnovo datetime,
    Data_Scadenza datetime,
    Pagato int DEFAULT 0,
    Tipo_Certificato int DEFAULT 0,
    ID int IDENTITY(1,1),
    ID_Scadenza int DEFAULT 0,
    Agonista int DEFAULT 0,
    ID_Disciplina nvarchar(50),
    ID_Qualifica nvarchar(50),
    ID_Assicurazione nvarchar(50),
    Numero_Tessera nvarchar(50),
    Automatico int NULL DEFAULT 0,
    Cd_Intestazione int NULL DEFAULT 0,
    Codice nvarchar(255) NULL,
    Codice_Centro nvarchar(255) NULL,
    Codice_Nucleo nvarchar(255) NULL,
    Codice_Operatore nvarchar(255) NULL,
    Costo_Certificato float NULL DEFAULT 0,
    DaConsegnare int NULL DEFAULT 0,
    Data_Pagamento datetime NULL,
    Data_Reg datetime NULL,
    Fatto int NULL DEFAULT 0,
    IDRif_Nucleo int NULL DEFAULT 0,
    Last_Date datetime NULL,
    Note_Sconto float NULL DEFAULT 0,
    Sconto float NULL DEFAULT 0,
    UnaTantum int NULL DEFAULT 0,
    Web_Pren int NULL DEFAULT 0
)
GO
CREATE TABLE Anagrafica_Articoli (
    Codice_Articolo nvarchar(255),
    Codice_Bis nvarchar(255),
    Cd_Iva nvarchar(10),
    Cd_Iva_S nvarchar(10),
    Descrizione nvarchar(100) NULL,
    Attivo int NULL DEFAULT 0,
    Biglietti int NULL DEFAULT 0,
    Codice_Area nvarchar(255) NULL,
    EasyT int NULL DEFAULT 0,
    Foto nvarchar(255) NULL,
    Giacenza int NULL DEFAULT 0,
    Limite_Web int NULL DEFAULT 0,
    Noleggio nvarchar(255) NULL,
    Note_Web nvarchar(255) NULL,
    Notes nvarchar(4000) NULL,
    Prezzo_Unitario float NULL DEFAULT 0,
    Prezzo_Unitario_Abb float NULL DEFAULT 0,
    Prezzo_Web float NULL DEFAULT 0,
    SitoWeb nvarchar(255) NULL,
    Tipo_Gestione nvarchar(255) NULL,
    Totale_Web int NULL DEFAULT 0,
    Valido_A_Web datetime NULL,
    Valido_Da_Web datetime NULL,
    VideoLink nvarchar(255) NULL,
    Cd_Magazzino_Web nvarchar(255) NULL,
    Web int NULL DEFAULT 0,
    Codice_Centro_Web int NULL DEFAULT 0,
    Codice_Centro nvarchar(255) NULL
)
GO
CREATE TABLE Anagrafica_Biglietti (
    Accessi_Multipli int,
    Codice_Biglietto nvarchar(255),
    Codice_Struttura nvarchar(255),
    Descrizione nvarchar(255),
    Ingresso_A datetime,
    Ingresso_Da datetime,
    Tempo_Permanenza int,
    Tipo_Gestione int,
    Utilizzo_AltriGiorni int,
    Cd_Iva nvarchar(10),
    Descrizione_E nvarchar(255) NULL,
    Durata nvarchar(255) NULL,
    EasyT int NULL DEFAULT 0,
    Emissione_A datetime NULL,
    Emissione_Da datetime NULL,
    Fascia_Ingresso int NULL DEFAULT 0,
    Importo float NULL DEFAULT 0,
    MaxClienti int NULL DEFAULT 0,
    TipoDurata nvarchar(255) NULL,
    Validita nvarchar(255) NULL,
    Valido_A datetime NULL,
    Valido_Da datetime NULL
)
GO
CREATE TABLE Anagrafica_Consulenti (
    Codice_Bis nvarchar(255),
    Codice_Consulente nvarchar(255),
    Cognome nvarchar(255),
    Foto nvarchar(255),
    Ingresso int,
    Nome nvarchar(255),
    Data_Nascita datetime NULL,
    Sesso tinyint NULL,
    Indirizzo nvarchar(255) NULL,
    Codice_Citta nvarchar(20) NULL,
    CAP nvarchar(10) NULL,
    Provincia nvarchar(10) NULL,
    Telefono nvarchar(50) NULL,
    Cellulare nvarchar(50) NULL,
    Email nvarchar(255) NULL,
    ID_MyWellness nvarchar(255) NULL,
    Data_MyWellness datetime NULL,
    Attivo int DEFAULT 1,
    Web_User nvarchar(255) NULL,
    Web_Pwd nvarchar(255) NULL,
    PrimoAcc_Web datetime NULL,
    Indisponibile int NULL DEFAULT 0,
    Data_Indisponibile datetime NULL,
    Codice_Fisc nvarchar(255) NULL
)
GO
CREATE TABLE Anagrafica_Estetisti (
    Codice_Bis nvarchar(255),
    Codice_Estetista nvarchar(255),
    Cognome nvarchar(255),
    Foto nvarchar(255),
    Ingresso int,
    Nome nvarchar(255),
    EMail nvarchar(255) NULL,
    Cellulare nvarchar(255) NULL,
    Attivo int NULL DEFAULT 0,
    Web_User nvarchar(255) NULL,
    Web_Pwd nvarchar(255) NULL,
    PrimoAcc_Web datetime NULL,
    Indisponibile int NULL DEFAULT 0,
    Data_Indisponibile datetime NULL,
    Codice_Fisc nvarchar(255) NULL
)
GO
CREATE TABLE Anagrafica_Fisioterapisti (
    Codice_Bis nvarchar(255),
    Codice_Fisioterapista nvarchar(255),
    Cognome nvarchar(255),
    Foto nvarchar(255),
    Ingresso int,
    Nome nvarchar(255),
    EMail nvarchar(255) NULL,
    Cellulare nvarchar(255) NULL,
    Attivo int NULL DEFAULT 0,
    Web_User nvarchar(255) NULL,
    Web_Pwd nvarchar(255) NULL,
    PrimoAcc_Web datetime NULL,
    Indisponibile int NULL DEFAULT 0,
    Data_Indisponibile datetime NULL,
    Codice_Fisc nvarchar(255) NULL
)
GO
CREATE TABLE Anagrafica_Istruttori (
    Codice_Bis nvarchar(255),
    Codice_Istruttore nvarchar(255),
    Cognome nvarchar(255),
    Foto nvarchar(255),
    Ingresso int,
    Nome nvarchar(255),
    Data_Nascita datetime NULL,
    Sesso tinyint NULL,
    Indirizzo nvarchar(255) NULL,
    Codice_Citta nvarchar(20) NULL,
    CAP nvarchar(10) NULL,
    Provincia nvarchar(10) NULL,
    Telefono nvarchar(50) NULL,
    Cellulare nvarchar(50) NULL,
    Email nvarchar(255) NULL,
    ID_MyWellness nvarchar(255) NULL,
    Data_MyWellness datetime NULL,
    Attivo int DEFAULT 1,
    Web_User nvarchar(255) NULL,
    Web_Pwd nvarchar(255) NULL,
    PrimoAcc_Web datetime NULL,
    Indisponibile int NULL DEFAULT 0,
    Data_Indisponibile datetime NULL,
    Codice_Fisc nvarchar(255) NULL,
    CodiceIstruttore nvarchar(255) NULL
)
GO
CREATE TABLE Anagrafica_Medici (
    Codice_Bis nvarchar(255),
    Codice_Medico nvarchar(255),
    Cognome nvarchar(255),
    Foto nvarchar(255),
    Ingresso int,
    Nome nvarchar(255),
    EMail nvarchar(255) NULL,
    Cellulare nvarchar(255) NULL,
    Attivo int NULL DEFAULT 0,
    Web_User nvarchar(255) NULL,
    Web_Pwd nvarchar(255) NULL,
    PrimoAcc_Web datetime NULL,
    Indisponibile int NULL DEFAULT 0,
    Data_Indisponibile datetime NULL,
    Codice_Fisc nvarchar(255) NULL
)
GO
CREATE TABLE Anagrafica_Operatori (
    Codice_Bis nvarchar(255),
    Codice_Operatore nvarchar(255),
    Cognome nvarchar(255),
    Foto nvarchar(255),
    Ingresso int,
    Nome nvarchar(255),
    EMail nvarchar(255) NULL,
    Cellulare nvarchar(255) NULL,
    Attivo int NULL DEFAULT 0,
    Web_User nvarchar(255) NULL,
    Web_Pwd nvarchar(255) NULL,
    PrimoAcc_Web datetime NULL,
    Indisponibile int NULL DEFAULT 0,
    Data_Indisponibile datetime NULL,
    Codice_Fisc nvarchar(255) NULL,
    Codice nvarchar(255) NULL
)
GO
CREATE TABLE Anagrafica_SubStrutture (
    Cd_SubStruttura int DEFAULT 0,
    Codice_Struttura nvarchar(255),
    Descrizione nvarchar(4000) NULL,
    Durata_Std int NULL DEFAULT 0,
    OraFine_Pren datetime NULL,
    OraInizio_Pren datetime NULL
)
GO
CREATE TABLE Anagrafica_Visitatori (
    Codice_Bis nvarchar(255),
    Codice_Visitatore nvarchar(255)
)
GO
CREATE TABLE Biglietti_FasceOrarie (
    Codice_Biglietto nvarchar(255),
    DDSettimana int DEFAULT 0,
    Ingresso_A datetime,
    Ingresso_Da datetime,
    Tipo int DEFAULT 0,
    Emissione_A datetime NULL,
    Emissione_Da datetime NULL,
    Importo float NULL DEFAULT 0
)
GO
CREATE TABLE Biglietti_Terminali (
    Codice_Biglietto nvarchar(255),
    ID_Terminale int
)
GO
CREATE TABLE Clienti_Frequenze_Corsi (
    Codice_Cliente nvarchar(255),
    Codice_Corso nvarchar(255),
    Enroll int DEFAULT 0,
    ID_Corso int DEFAULT 0,
    InUso int DEFAULT 0,
    Data_Reg datetime NULL,
    Data_Scadenza datetime NULL,
    ID int IDENTITY(1,1),
    ID_Aggiunta int NULL DEFAULT 0,
    ID_Iscrizione int NULL DEFAULT 0,
    IDRif int NULL DEFAULT 0
)
GO
CREATE TABLE Clienti_Frequenze_Servizi (
    Codice_Cliente nvarchar(255),
    Codice_Servizio nvarchar(255),
    ID_Servizio int
)
GO
CREATE TABLE Clienti_Recuperi_Corsi (
    Codice_Cliente nvarchar(255),
    Codice_Corso nvarchar(255),
    Codice_Iscrizione nvarchar(255),
    Data_Fine datetime,
    Data_Inizio datetime,
    ID_Aggiunta int DEFAULT 0,
    ID_Aggiunta2 int DEFAULT 0,
    ID_Corso int DEFAULT 0,
    ID_Iscrizione int DEFAULT 0,
    Data_Reg datetime NULL,
    Data_Scadenza datetime NULL,
    Enroll int NULL DEFAULT 0,
    ID int IDENTITY(1,1),
    InUso int NULL DEFAULT 0,
    Note_Recupero float NULL DEFAULT 0
)
GO
CREATE TABLE Controllo_Fascia_Oraria (
    AOre datetime,
    Codice_Bis nvarchar(255),
    Codice_Cliente nvarchar(255),
    DaOre datetime,
    Data_Presenza datetime,
    ID int IDENTITY(1,1),
    ID_Biglietto int,
    ID_Entrata int,
    ID_Presenza int,
    IndTerminale int,
    Modalita int,
    Ora_Presenza datetime,
    Punti int
)
GO
CREATE TABLE Dettaglio_Terminali_Punti (
    DDSettimana int,
    Data_Validita datetime,
    Fascia_Fin datetime,
    Fascia_Ini datetime,
    Fine_Validita datetime,
    Fraz_Min int,
    ID_Terminale int,
    ID_Terminale_Entrata int,
    Importo float,
    Importo_Fraz float,
    Punti int,
    Punti_NoScalare int,
    Punti_Pren int,
    Tipo int,
    Tolleranza int,
    Unita_Min int,
    Validita int
)
GO
CREATE TABLE Dettaglio_Terminali_Sub (
    Cd_SubStruttura int
)
GO
CREATE TABLE Dettaglio_Terminali_Uscita (
    ID int,
    ID_Terminale int,
    ID_Terminale_Entrata int
)
GO
CREATE TABLE FasceOrarie_Abbonamenti (
    Codice_Abbonamento nvarchar(255),
    Codice_PacchettoM nvarchar(255),
    Fascia_Fin datetime,
    Fascia_Ini datetime
)
GO
CREATE TABLE FasceOrarie_Abbonamenti_Righe (
    Codice_Abbonamento nvarchar(255),
    Codice_Struttura nvarchar(255),
    Fascia_Fin datetime,
    Fascia_Ini datetime,
    ID int IDENTITY(1,1)
)
GO
CREATE TABLE FasceOrarie_Aggiunte_Righe (
    Fascia_Fin datetime,
    Fascia_Ini datetime,
    ID_Aggiunta int DEFAULT 0,
    ID_Prenotazione int,
    ID int IDENTITY(1,1)
)
GO
CREATE TABLE FasceOrarie_Pacchetti_Righe (
    Codice_Pacchetto nvarchar(255),
    Codice_PacchettoM nvarchar(255),
    Codice_Struttura nvarchar(255),
    Fascia_Fin datetime,
    Fascia_Ini datetime,
    ID int IDENTITY(1,1)
)
GO
CREATE TABLE Gestione_Aggiunte (
    Codice_Cliente nvarchar(255),
    Codice_Pacchetto nvarchar(255),
    Codice_PacchettoM nvarchar(255),
    Codice_Struttura nvarchar(255),
    Data_Fine datetime,
    Data_Inizio datetime,
    Data_Scadenza datetime,
    FrequenzaDD int,
    Giornaliero int DEFAULT 0,
    ID int IDENTITY(1,1) NOT NULL,
    ID_Intervallo int,
    ID_Pacchetto int DEFAULT 0,
    ID_Prenotazione int,
    Pren_AOre datetime,
    Pren_DaOre datetime,
    Prog_Riga int DEFAULT 0,
    Punti int DEFAULT 0,
    Punti_Uti int DEFAULT 0,
    Scaduta int DEFAULT 0,
    Sedute int DEFAULT 0,
    SeduteFatte int DEFAULT 0,
    Singola int DEFAULT 0,
    Singola_Corsi int DEFAULT 0,
    Singola_Servizi int DEFAULT 0,
    Tipologia int DEFAULT 0,
    Automatico int NULL DEFAULT 0,
    Cd_Intestazione int NULL DEFAULT 0,
    Codice nvarchar(255) NULL,
    Codice_Centro nvarchar(255) NULL,
    Codice_Operatore nvarchar(255) NULL,
    Codice_Promo nvarchar(255) NULL,
    Codice_Struttura_Sost nvarchar(255) NULL,
    Costo_Aggiunta float NULL DEFAULT 0,
    Data_Acquisto datetime NULL,
    Data_Fine_Orig datetime NULL,
    Fatto int NULL DEFAULT 0,
    Last_Date datetime NULL,
    Note_Sconto float NULL DEFAULT 0,
    Pagato int NULL DEFAULT 0,
    Sconto float NULL DEFAULT 0,
    Web_Pren int NULL DEFAULT 0,
    CampoPac nvarchar(255) NULL
)
GO
CREATE TABLE Gestione_Biglietti (
    Codice_Biglietto nvarchar(255),
    Codice_Cliente nvarchar(255),
    Codice_Tessera nvarchar(255),
    Data_Acquisto datetime,
    Data_Fine datetime,
    Data_Inizio datetime,
    Data_Scadenza datetime,
    ID int IDENTITY(1,1),
    Scaduta int DEFAULT 0,
    Sedute int DEFAULT 0,
    SeduteFatte int DEFAULT 0,
    Cd_Intestazione int NULL DEFAULT 0,
    Cd_Iva int NULL DEFAULT 0,
    Codice_Operatore nvarchar(255) NULL,
    Codice_PayP nvarchar(255) NULL,
    Codice_Vendita nvarchar(255) NULL,
    Data_PayP datetime NULL,
    Fascia_Ingresso int NULL DEFAULT 0,
    ID_Dett int NULL DEFAULT 0,
    Importo float NULL DEFAULT 0,
    Importo_MC float NULL DEFAULT 0,
    Notes nvarchar(4000) NULL,
    Ora_Acquisto datetime NULL,
    Sconto float NULL DEFAULT 0,
    Tipo_Scadenza int NULL DEFAULT 0
)
GO
CREATE TABLE Gestione_Entrate (
    Codice_Centro nvarchar(20),
    Codice_Cliente nvarchar(255),
    Data_Entrata datetime,
    ID_Entrata int IDENTITY(1,1),
    IndTerminale int,
    Ora_Entrata datetime
)
GO
CREATE TABLE Gestione_MoneyCard (
    Cd_MoneyCard int DEFAULT 0,
    Codice_Centro nvarchar(20),
    Codice_Cliente nvarchar(255),
    Data_Fine datetime,
    Data_Inizio datetime,
    ID int IDENTITY(1,1),
    ID_TipoMC int DEFAULT 0,
    Importo float DEFAULT 0,
    Importo_Omaggio float DEFAULT 0,
    Importo_Usato float DEFAULT 0,
    Totale float,
    Ultimo_Utilizzo datetime
)
GO
CREATE TABLE Gestione_MoneyCard_Associa (
    Codice nvarchar(255),
    ID_TipoMC int DEFAULT 0
)
GO
CREATE TABLE Gestione_Personale (
    Codice nvarchar(255),
    Data_EntrataUscita datetime,
    ID int IDENTITY(1,1),
    IndTerminale_E int,
    IndTerminale_U int,
    Ora_EntrataUscita datetime,
    Ora_UscitaEntrata datetime,
    Tipologia int
)
GO
CREATE TABLE Gestione_Prenotazioni (
    AOre datetime,
    Cd_SubStruttura int DEFAULT 0,
    Codice2 nvarchar(255),
    DaOre datetime,
    Data_Prenotazione datetime,
    ID int IDENTITY(1,1) NOT NULL,
    Codice_Centro nvarchar(255) NULL,
    Codice_Operatore nvarchar(255) NULL,
    Manuale int NULL DEFAULT 0,
    Tipologia int NULL DEFAULT 0
)
GO
CREATE TABLE Gestione_QR_Code (
    Codice_Cliente nvarchar(255),
    Data_Reg datetime,
    Disp_Code nvarchar(255),
    Ora_Scad datetime,
    QR_Code nvarchar(255),
    Usato int,
    Codice_Operatore nvarchar(255) NULL,
    ResetDisp nvarchar(255) NULL,
    Tipo int NULL DEFAULT 0
)
GO
CREATE TABLE Gestione_Sospensioni (
    Codice_Iscrizione nvarchar(255),
    Data_Fine_Sospensione datetime,
    Data_Inizio_Sospensione datetime,
    ID_Aggiunta int DEFAULT 0,
    ID_Pacchetto int DEFAULT 0,
    ID_Prenotazione int,
    Codice_Operatore nvarchar(255) NULL,
    DesSospensione nvarchar(255) NULL,
    ID int IDENTITY(1,1),
    NoRecupero float NULL DEFAULT 0
)
GO
CREATE TABLE Gestione_Uscite (
    Codice_Centro nvarchar(20),
    Codice_Cliente nvarchar(255),
    Codice_Tessera nvarchar(255),
    Data_Uscita datetime,
    Fuori_Orario int,
    ID_Entrata int,
    ID_Presenza int,
    IndTerminale int,
    Ora_Uscita datetime
)
GO
CREATE TABLE Giornale (
    Codice1_N int,
    Codice1_S nvarchar(255),
    Codice_Centro nvarchar(20),
    Codice_Cliente nvarchar(255),
    Data_Scadenza datetime,
    ID int IDENTITY(1,1) NOT NULL,
    Importo_DaPagare float,
    Modalita int DEFAULT 0,
    Codice nvarchar(255) NULL,
    Codice2_N int NULL DEFAULT 0
)
GO
CREATE TABLE Giorni_DD_Fasce_Abbonamenti (
    Codice_Abbonamento nvarchar(255),
    Codice_PacchettoM nvarchar(255),
    DDSettimana int,
    Fascia_Fin datetime,
    Fascia_Ini datetime
)
GO
CREATE TABLE Giorni_DD_Fasce_Abbonamenti_Righe (
    Codice_Abbonamento nvarchar(255),
    Codice_Struttura nvarchar(255),
    DDSettimana int DEFAULT 0,
    Fascia_Fin datetime,
    Fascia_Ini datetime,
    ID int IDENTITY(1,1)
)
GO
CREATE TABLE Giorni_DD_Fasce_Aggiunte_Righe (
    DDSettimana int DEFAULT 0,
    Fascia_Fin datetime,
    Fascia_Ini datetime,
    ID_Aggiunta int DEFAULT 0,
    ID_Prenotazione int,
    ID int IDENTITY(1,1)
)
GO
CREATE TABLE Giorni_DD_Fasce_Pacchetti_Righe (
    Codice_Pacchetto nvarchar(255),
    Codice_PacchettoM nvarchar(255),
    Codice_Struttura nvarchar(255),
    DDSettimana int DEFAULT 0,
    Fascia_Fin datetime,
    Fascia_Ini datetime,
    ID int IDENTITY(1,1)
)
GO
CREATE TABLE Intervalli_DD (
    DDIntervallo int DEFAULT 0,
    Dom int DEFAULT 0,
    Gio int DEFAULT 0,
    ID int IDENTITY(1,1),
    Lun int DEFAULT 0,
    Mar int DEFAULT 0,
    Mer int DEFAULT 0,
    Periodo_SMA int DEFAULT 0,
    Sab int DEFAULT 0,
    Ven int DEFAULT 0
)
GO
CREATE TABLE Iscrizioni_Strutture (
    Chiusa int DEFAULT 0,
    Codice_Abbonamento nvarchar(255),
    Codice_Cliente nvarchar(255),
    Codice_Iscrizione nvarchar(255),
    Codice_Struttura nvarchar(255),
    Data_Fine datetime,
    Data_Inizio datetime,
    Data_Scadenza datetime,
    Giornaliero int DEFAULT 0,
    ID int IDENTITY(1,1),
    Prog_Riga int DEFAULT 0,
    Scaduta int DEFAULT 0,
    Sedute int DEFAULT 0,
    SeduteFatte int DEFAULT 0,
    TipoSedute int,
    Tipologia int DEFAULT 0,
    Codice_Struttura_Sost nvarchar(255) NULL,
    Data_Fine_Orig datetime NULL,
    Importo_Riga float NULL DEFAULT 0
)
GO
CREATE TABLE Log_Entrate (
    Codice_Cliente nvarchar(255),
    Cognome nvarchar(255),
    Data_Presenza datetime,
    DesIrregolari nvarchar(255),
    DesIrregolari_Att nvarchar(255),
    ID_Presenza int,
    IndTerminale int,
    Nome nvarchar(255),
    Ora_Presenza datetime,
    Semaforo1 int,
    Semaforo2 int,
    Semaforo3 int,
    Struttura_Ingresso nvarchar(255),
    Uscita int
)
GO
CREATE TABLE Log_Punti_Clienti (
    Codice_Cliente nvarchar(255),
    Codice_Iscrizione nvarchar(255),
    Codice_Servizio nvarchar(255),
    Codice_Struttura nvarchar(255),
    Data_Log datetime,
    Dati_Cliente nvarchar(255),
    Dati_Struttura nvarchar(255),
    Descrizi nvarchar(255),
    ID_Pacchetto int DEFAULT 0,
    Op int DEFAULT 0,
    Ora_Log datetime,
    Ora_Presenza datetime,
    Punti int DEFAULT 0,
    Codice_Operatore nvarchar(255) NULL,
    Dati_Operatore nvarchar(255) NULL
)
GO
CREATE TABLE Log_Terminali_Presenze (
    Accompagnatore int,
    Codice_Bis nvarchar(255),
    Codice_Cliente nvarchar(255),
    Codice_Tessera nvarchar(255),
    Data_Presenza datetime,
    IndTerminale int,
    Ora_Presenza datetime,
    Tipologia int
)
GO
CREATE TABLE Messaggi_Clienti (
    Bloccante int,
    Codice_Cliente nvarchar(255),
    Data_Messaggio datetime,
    ID int IDENTITY(1,1),
    Ricevuto int
)
GO
CREATE TABLE Orario_Istruttori_Corsi (
    AOre datetime,
    Codice_Corso nvarchar(255),
    Codice_Struttura nvarchar(255),
    DaOre datetime,
    ID int IDENTITY(1,1) NOT NULL,
    AData datetime NULL,
    Cd_Fascia_Piscina int NULL DEFAULT 0,
    Cd_LivNatatorio int NULL DEFAULT 0,
    DaData datetime NULL,
    GiornoSettimana int NULL DEFAULT 0,
    MaxClienti int NULL DEFAULT 0,
    Web int NULL DEFAULT 0,
    Web_Vis int NULL DEFAULT 0
)
GO
CREATE TABLE Orario_Servizi (
    AData datetime,
    AOre datetime,
    Codice_Servizio nvarchar(255),
    Codice_Struttura nvarchar(255),
    DaData datetime,
    DaOre datetime,
    Data_Selezione datetime,
    GiornoSettimana int DEFAULT 0,
    ID int IDENTITY(1,1) NOT NULL,
    Cd_Fascia_Piscina int NULL DEFAULT 0,
    Cd_LivNatatorio int NULL DEFAULT 0,
    MaxClienti int NULL DEFAULT 0,
    Web int NULL DEFAULT 0,
    Web_Vis int NULL DEFAULT 0
)
GO
CREATE TABLE PN_Movimenti (
    Automatico int DEFAULT 0,
    Codice2N int DEFAULT 0,
    CodiceN int DEFAULT 0,
    Codice_Cliente nvarchar(255),
    Codice_Struttura nvarchar(255),
    DareAvere int,
    Data_Mov datetime,
    Data_Pagamento datetime,
    ID int IDENTITY(1,1),
    ID_TipoMC int DEFAULT 0,
    Importo float DEFAULT 0,
    Ora_Mov datetime,
    Ora_Pagamento datetime,
    Pagato int DEFAULT 0,
    Prezzo_Unitario float DEFAULT 0,
    Qta float DEFAULT 1,
    Tipologia int DEFAULT 0,
    Totale float,
    Codice_Abbonamento nvarchar(20),
    Cd_Transazione int DEFAULT 0,
    Cd_IVA nvarchar(10),
    Importo_Sconto money DEFAULT 0,
    Causale nvarchar(500),
    ID_Pacchetto int DEFAULT 0,
    Tipo_Scadenza int DEFAULT 0,
    ID_Scadenza int DEFAULT 0,
    Cd_Intestazione int NULL DEFAULT 0,
    Codice nvarchar(255) NULL,
    Codice_Area nvarchar(255) NULL,
    Codice_Centro nvarchar(255) NULL,
    Codice_Operatore nvarchar(255) NULL,
    ID_Conv int NULL DEFAULT 0,
    Importo_MC float NULL DEFAULT 0,
    Provvigione float NULL DEFAULT 0
)
GO
CREATE TABLE Periodi_Esclusi (
    Fine_Periodo datetime,
    Inizio_Periodo datetime,
    ID_Periodo int NULL DEFAULT 0
)
GO
CREATE TABLE Periodi_NonPrenotabili (
    Codice nvarchar(255),
    Data_Fine datetime,
    Data_Inizio datetime,
    GiornoSettimana int DEFAULT 0,
    ID int IDENTITY(1,1) NOT NULL,
    Motivo nvarchar(255),
    Ora_Fine datetime,
    Ora_Inizio datetime,
    ID_Corso int NULL DEFAULT 0,
    ID_Servizio int NULL DEFAULT 0
)
GO
CREATE TABLE Presenze (
    Codice_Centro nvarchar(20),
    Codice_Cliente nvarchar(255),
    Codice_Tessera nvarchar(255),
    Data_Presenza datetime,
    Ex_Terminali int,
    Fuori_Orario int DEFAULT 0,
    ID_Presenza int DEFAULT 0,
    IndTerminale int,
    Iscrizione_Scaduta int DEFAULT 0,
    Note_Tessera nvarchar(255),
    Ora_Presenza datetime,
    DaWeb int NULL DEFAULT 0
)
GO
CREATE TABLE Presenze_Strutture (
    Codice_Centro nvarchar(20),
    Codice_Cliente nvarchar(255),
    Codice_Struttura nvarchar(255),
    Codice_Tessera nvarchar(255),
    Costo_Presenza float DEFAULT 0,
    ID int IDENTITY(1,1),
    ID_Aggiunta int DEFAULT 0,
    ID_Biglietto int,
    ID_Entrata int,
    ID_Pacchetto int DEFAULT 0,
    ID_Presenza int DEFAULT 0,
    IndTerminale int,
    Iscrizione nvarchar(255),
    Ora_Presenza datetime,
    Pagato int DEFAULT 0,
    Tipologia int DEFAULT 0,
    Cd_SubStruttura int NULL DEFAULT 0,
    DaWeb int NULL DEFAULT 0,
    IDProv int NULL DEFAULT 0,
    Manuale int NULL DEFAULT 0
)
GO
CREATE TABLE Semafori (
    Cd_Semaforo int DEFAULT 0,
    HostName nvarchar(255),
    UserName nvarchar(255)
)
GO
CREATE TABLE Strutture_Associate (
    Codice_Struttura nvarchar(255),
    Codice_Struttura_Associata nvarchar(255)
)
GO
CREATE TABLE Strutture_Pacchetti_Multipli (
    Codice_PacchettoM nvarchar(255),
    Codice_Struttura nvarchar(255),
    FrequenzaDD int,
    ID_Intervallo int,
    Tempo_Permanenza int,
    Limite_Rec int NULL DEFAULT 0,
    Max_Rec int NULL DEFAULT 0
)
GO
CREATE TABLE Tabella_Festivi (
    Club_Open int DEFAULT 0,
    ID_Festivita datetime
)
GO
CREATE TABLE Tessere_Aggiuntive (
    Codice_Cliente nvarchar(255),
    Codice_Tessera nvarchar(255),
    Notes nvarchar(255)
)
GO
CREATE TABLE wCab_Modalita_Verifiche (
    Descrizi2 nvarchar(255),
    Modalita int
)
GO
CREATE TABLE wTmp_DatiAccessi_SQL (
    ASeduta int DEFAULT 0,
    CheckOut int DEFAULT 0,
    Codice nvarchar(255),
    Codice_Abbonamento nvarchar(255),
    Codice_Consulente nvarchar(255),
    Codice_Iscrizione nvarchar(255),
    Codice_Tessera nvarchar(255),
    Cognome nvarchar(255),
    Completo int DEFAULT 0,
    Data_Entrata datetime,
    Data_Ultima_Entrata datetime,
    DesAbbonamento nvarchar(255),
    DesStato nvarchar(255),
    Entrata nvarchar(255),
    Foto nvarchar(255),
    ID int IDENTITY(1,1),
    Indirizzo int DEFAULT 0,
    Messaggio nvarchar(255),
    Monitor_Aggiuntivo int DEFAULT 0,
    Nome nvarchar(255),
    Ora_Entrata datetime,
    Ora_Ultima_Entrata datetime,
    Scadenza nvarchar(255),
    Sem1 int DEFAULT 0,
    Sem2 int DEFAULT 0,
    Sem3 int DEFAULT 0,
    Sospeso int DEFAULT 0,
    Stato int DEFAULT 0,
    Struttura_Ingresso nvarchar(255),
    Terminale int DEFAULT 0,
    TestoIrr nvarchar(255),
    TestoIrr_Push nvarchar(255)
)
GO
CREATE TABLE wTmp_ModPrezzi_SQL (
    Codice nvarchar(255),
    Descrizione nvarchar(255),
    ID int DEFAULT 0,
    Prezzo_Orig float DEFAULT 0
)
GO
CREATE TABLE wTmp_OrarioUscita_SQL (
    AOre datetime,
    Codice_Cliente nvarchar(255),
    Data_Presenza datetime
)
GO
CREATE TABLE wTmp_Presenze_Irregolarita_SQL (
    [Check] int DEFAULT 0,
    CodiceN int DEFAULT 0,
    CodiceS nvarchar(255),
    Codice_Cliente nvarchar(255),
    Data_Scadenza datetime,
    ID int DEFAULT 0,
    Modalita int DEFAULT 0
)
GO
CREATE TABLE wTmp_Presenze_Strutture_SQL (
    AOre datetime,
    APrenotazione int DEFAULT 0,
    Codice_Abbonamento nvarchar(255),
    Codice_Cliente nvarchar(255),
    Codice_Iscrizione nvarchar(255),
    Codice_Pacchetto nvarchar(255),
    Codice_PacchettoM nvarchar(255),
    Codice_Struttura nvarchar(255),
    Con_Accompagnatore int DEFAULT 0,
    Conferma int DEFAULT 0,
    DaOre datetime,
    Data_Fine datetime,
    Data_Inizio datetime,
    Data_Scadenza datetime,
    Esterna int DEFAULT 0,
    Giornaliero int DEFAULT 0,
    GiornalieroT int DEFAULT 0,
    Gympass int DEFAULT 0,
    IDGym_Gympass nvarchar(255),
    IDK int IDENTITY(1,1),
    ID_Iscrizione int DEFAULT 0,
    ID_Pacchetto int DEFAULT 0,
    ID_Prenotazione int DEFAULT 0,
    Ingresso_Scalato int DEFAULT 0,
    NoVerifica int DEFAULT 0,
    Origine nvarchar(255),
    Pagato int DEFAULT 0,
    Pass int DEFAULT 0,
    Pren_AOre datetime,
    Pren_DaOre datetime,
    Prog_Riga int DEFAULT 0,
    Scaduta int DEFAULT 0,
    Sedute int DEFAULT 0,
    Sedute_Fatte int DEFAULT 0,
    Singola int DEFAULT 0,
    Tempo_Permanenza int DEFAULT 0,
    Terminale int DEFAULT 0,
    Tipo_Pren int DEFAULT 0,
    Tipologia int DEFAULT 0
)
GO
CREATE TABLE wTmp_Punti_SQL (
    Codice_Iscrizione nvarchar(255),
    Codice_Struttura nvarchar(255),
    ID_Aggiunta int DEFAULT 0,
    Punti_Uti int DEFAULT 0,
    Tipo int DEFAULT 0
)
GO
CREATE TABLE wTmp_Strutture_SQL (
    Codice_Attivita nvarchar(255),
    Codice_Struttura nvarchar(255)
)
GO
CREATE VIEW wTmp_DatiAccessi AS SELECT * FROM wTmp_DatiAccessi_SQL
GO
CREATE VIEW wTmp_OrarioUscita AS SELECT * FROM wTmp_OrarioUscita_SQL
GO
CREATE VIEW wTmp_Presenze_Irregolarita AS SELECT * FROM wTmp_Presenze_Irregolarita_SQL
GO
CREATE VIEW wTmp_Presenze_Strutture AS SELECT * FROM wTmp_Presenze_Strutture_SQL
GO
CREATE VIEW wTmp_Punti AS SELECT * FROM wTmp_Punti_SQL
GO
CREATE VIEW wTmp_Strutture AS SELECT * FROM wTmp_Strutture_SQL
GO
CREATE VIEW Q_ClientiFuturi AS SELECT DISTINCT Codice_Cliente FROM Gestione_Iscrizioni WHERE Data_Inizio > GETDATE()
GO
CREATE FUNCTION dbo.Set_Data(@d datetime) RETURNS datetime AS BEGIN RETURN CONVERT(datetime, CONVERT(date, @d)) END
GO
CREATE PROCEDURE Stato_Cliente @op int, @Codice_Cliente nvarchar(255), @Data_Oggi nvarchar(10), @Data_Sospensione nvarchar(10) AS BEGIN SELECT CASE WHEN EXISTS (SELECT 1 FROM Gestione_Sospensioni INNER JOIN Gestione_Iscrizioni ON Gestione_Sospensioni.Codice_Iscrizione = Gestione_Iscrizioni.Codice_Iscrizione WHERE Gestione_Iscrizioni.Codice_Cliente = @Codice_Cliente AND Gestione_Sospensioni.Data_Inizio_Sospensione <= CONVERT(datetime, @Data_Oggi, 110) AND Gestione_Sospensioni.Data_Fine_Sospensione >= CONVERT(datetime, @Data_Sospensione, 110)) THEN 2 WHEN EXISTS (SELECT 1 FROM Gestione_Iscrizioni WHERE Codice_Cliente = @Codice_Cliente AND Scaduta = 0 AND Data_Inizio <= CONVERT(datetime, @Data_Oggi, 110)) THEN 1 ELSE 0 END AS Stato END
GO
CREATE TABLE Dettaglio_Terminali_PC (
    Nome_PC nvarchar(100),
    ID_Terminale int
)
GO
CREATE TABLE Tabella_Centri_MyWellness (
    Cd_Centro int NOT NULL,
    FacilityURL nvarchar(100) NULL
)
GO
CREATE TABLE Anagrafica_Citta (
    Codice_Citta nvarchar(20) NOT NULL PRIMARY KEY,
    Descrizione nvarchar(100) NULL
)
GO
CREATE TABLE Gestione_MyWellness (
    Cd_Centro int NOT NULL,
    Tipologia int,
    Codice nvarchar(20),
    ID_MyWellness nvarchar(255) NULL
)
GO
CREATE TABLE Tabella_Gruppi_MyWellness (
    Cd_Gruppo int NOT NULL PRIMARY KEY,
    DesGruppo nvarchar(100) NULL
)
GO
CREATE TABLE Gestione_Gruppi_MyWellness (
    Cd_Gruppo int NOT NULL,
    Tipologia int,
    Codice nvarchar(20)
)
GO
CREATE TABLE wTmp_MyWellness (
    IDK int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Codice_Cliente nvarchar(20) NULL,
    Ora_Presenza datetime NULL,
    Cd_Centro int NULL,
    Selezionato int DEFAULT 0
)
GO
CREATE TABLE MyWellness (
    ID_MyWellness nvarchar(255) NULL,
    Eliminato int DEFAULT 0
)
GO
CREATE TABLE wTmp_Abbonati_Ieri_SQL (
    Codice_Cliente nvarchar(20) NULL,
    Descrizi nvarchar(255) NULL,
    DataRif datetime NULL
)
GO
CREATE VIEW wTmp_Abbonati_Ieri AS SELECT * FROM wTmp_Abbonati_Ieri_SQL
GO
CREATE TABLE wTmp_Centri_MyWellness_SQL (
    FacilityURL nvarchar(100) NULL,
    Token nvarchar(255) NULL,
    FacilityID nvarchar(100) NULL
)
GO
CREATE VIEW wTmp_Centri_MyWellness AS SELECT * FROM wTmp_Centri_MyWellness_SQL
GO
CREATE TABLE ImpostazioniBW (
    Version nvarchar(20)
)
GO
CREATE TABLE Gestione_Vendite (
    ID int IDENTITY(1,1) PRIMARY KEY,
    Cd_Transazione int DEFAULT 0,
    Codice_Cliente nvarchar(16),
    Data_Transazione datetime,
    DesVendita nvarchar(255),
    Cd_Intestazione int DEFAULT 0,
    Codice_Centro nvarchar(10),
    ID_ServicePay bigint DEFAULT 0,
    Stato_ServicePay int DEFAULT 0,
    Data_ServicePay datetime,
    ID_SmallPay nvarchar(50),
    Stato_SmallPay int DEFAULT 0,
    Codice nvarchar(20),
    Tipologia int DEFAULT 0,
    Perc_Vendita float DEFAULT 100,
    ID_Pacchetto int DEFAULT 0,
    Importo money DEFAULT 0,
    Sconto float DEFAULT 0,
    Note_Sconto nvarchar(255),
    Cd_Iva nvarchar(10),
    Cd_Iva2 nvarchar(10),
    Perc_Iva float DEFAULT 100,
    Cd_Iva_S nvarchar(10),
    Codice_Area nvarchar(255) NULL,
    Codice_Operatore nvarchar(255) NULL,
    CodiceContatore_FA nvarchar(255) NULL,
    CodiceContatore_RI nvarchar(255) NULL,
    CodiceContatore_SC nvarchar(255) NULL,
    Descrizione nvarchar(4000) NULL,
    DesVendita_EF nvarchar(255) NULL,
    ID_Conv int NULL DEFAULT 0,
    Ora_Transazione datetime NULL,
    Web_Pren int NULL DEFAULT 0
)
GO
CREATE TABLE Gestione_Pagamenti (
    ID int IDENTITY(1,1) PRIMARY KEY,
    Cd_Transazione int DEFAULT 0,
    Codice_Cliente nvarchar(16),
    Tipologia int DEFAULT 0,
    Tipo_Scadenza int DEFAULT 0,
    Costo_Pagamento money DEFAULT 0,
    Scadenza_Pagamento datetime,
    Scadenza_Pagamento_Orig datetime,
    Pagato int DEFAULT 0,
    Data_Pagamento datetime,
    Ora_Pagamento datetime,
    Codice_Operatore nvarchar(20),
    Cd_IVA nvarchar(10),
    ID_ServicePay bigint DEFAULT 0,
    Stato_ServicePay int DEFAULT 0,
    ID_SmallPay int,
    Stato_SmallPay int DEFAULT 0,
    Codice_Area nvarchar(255) NULL,
    Codice_Centro nvarchar(255) NULL,
    ImportoT float NULL DEFAULT 0,
    NRicevuta nvarchar(255) NULL,
    Ricevuta nvarchar(255) NULL,
    Inesigibile int NULL DEFAULT 0,
    ID_PayPal1 nvarchar(255) NULL,
    ID_PayPal2 nvarchar(255) NULL
)
GO
CREATE TABLE Tabella_Pagamento (
    Cd_Pagamento int NOT NULL PRIMARY KEY DEFAULT 0,
    Pagamento nvarchar(60),
    Tipo_Integrazione int DEFAULT 0,
    Servizio_SmallPay nvarchar(50),
    Codice_FE nvarchar(4) NULL,
    Attivo int NULL DEFAULT 0
)
GO
CREATE TABLE Anagrafica_Enti_Fattura (
    Codice_Ente nvarchar(16) NOT NULL PRIMARY KEY,
    Rag_Soc nvarchar(100),
    Nome nvarchar(50),
    Indirizzo nvarchar(100),
    CAP nvarchar(10),
    Provincia nvarchar(5),
    Codice_Citta int,
    Codice_Fisc nvarchar(16),
    Partita_IVA nvarchar(20),
    Invio_Doc int DEFAULT 0,
    EMail nvarchar(100),
    Tipo_Ente nvarchar(10) NULL,
    EMailPEC_FE nvarchar(100) NULL,
    Codice_Destinatario_FE nvarchar(7) NULL,
    Nazionalita int NULL
)
GO
CREATE TABLE wCab_TipiMovimenti (
    Codice_Tipo int NOT NULL PRIMARY KEY,
    Descrizione nvarchar(100)
)
GO
CREATE TABLE Anagrafica_Intestazioni_FA (
    Cd_Intestazione int NOT NULL PRIMARY KEY DEFAULT 0,
    Descrizione nvarchar(255),
    Merchant_ServicePay nvarchar(50),
    Gestione_Fatture int DEFAULT 0,
    Gestione_Ricevute int DEFAULT 0,
    Bollo_SuRic int DEFAULT 0,
    Bollo_SuFat int DEFAULT 0,
    Bollo_Importo money DEFAULT 0,
    Bollo_ImportoRif money DEFAULT 0,
    Bollo_Des nvarchar(100),
    Nome nvarchar(100) NULL,
    Indirizzo nvarchar(100) NULL,
    CAP nvarchar(10) NULL,
    Comune nvarchar(60) NULL,
    Provincia nvarchar(2) NULL,
    Partita_IVA nvarchar(20) NULL,
    Codice_Fisc nvarchar(16) NULL,
    Regime_Fiscale nvarchar(4) NULL,
    IBAN nvarchar(34) NULL,
    [Default] int NULL DEFAULT 0
)
GO
CREATE TABLE Vendite_Doc (
    Cd_Transazione int,
    Cd_Intestazione int,
    CodiceContatore_RI nvarchar(10),
    CodiceContatore_FA nvarchar(10)
)
GO
CREATE TABLE Gestione_Documenti (
    Tipologia int DEFAULT 0,
    Codice nvarchar(20),
    ID_Scadenza int DEFAULT 0,
    Documento int,
    CodiceContatore nvarchar(10)
)
GO
CREATE TABLE Gestione_Ragioni_Sociali (
    Tipologia int DEFAULT 0,
    Codice nvarchar(20),
    ID_Scadenza int DEFAULT 0,
    Cd_Intestazione int DEFAULT 0
)
GO
CREATE TABLE Contatori_Fatture_Testate (
    TipoFattura nvarchar(2),
    CodiceContatore nvarchar(10),
    [Default] int DEFAULT 0,
    Gen_Aut int DEFAULT 0,
    Note nvarchar(1000),
    Note_Stampa nvarchar(1000),
    ID int IDENTITY(1,1),
    FA nvarchar(255) NULL,
    RI nvarchar(255) NULL
)
GO
CREATE TABLE Contatori_Fatture (
    TipoFattura nvarchar(2),
    CodiceContatore nvarchar(10),
    Contatore int DEFAULT 0,
    Anno int
)
GO
CREATE TABLE Tabella_Modelli_SMS (
    Cd_Modello_SMS int NOT NULL PRIMARY KEY,
    DesModello_SMS nvarchar(4000),
    Oggetto_Messaggio nvarchar(255)
)
GO
CREATE TABLE Tabella_Iva (
    Cd_Iva nvarchar(10) NOT NULL PRIMARY KEY,
    Aliquota float DEFAULT 0,
    Descrizi nvarchar(255),
    Natura_FE nvarchar(5)
)
GO
CREATE TABLE Anagrafica_DCard (
    Codice_DCard nvarchar(20) NOT NULL PRIMARY KEY,
    Cd_Iva nvarchar(10),
    Descrizione nvarchar(4000) NULL
)
GO
CREATE TABLE Gestione_MoneyCard_Ricarica (
    ID int IDENTITY(1,1) NOT NULL,
    Cd_MoneyCard int DEFAULT 0,
    Cd_Intestazione int NULL DEFAULT 0,
    Codice_Cliente nvarchar(255) NULL,
    Data_Ricarica datetime NULL,
    Fatto int NULL DEFAULT 0,
    Importo float NULL DEFAULT 0,
    Last_Date datetime NULL,
    Note_Sconto float NULL DEFAULT 0,
    Ricarica_BE int NULL DEFAULT 0,
    Ricarica_Omaggio int NULL DEFAULT 0,
    Sconto float NULL DEFAULT 0,
    Web_Pren int NULL DEFAULT 0
)
GO
CREATE TABLE Ricevute (
    Codice nvarchar(20) NOT NULL,
    CodiceContatore nvarchar(10),
    Numero int,
    Data_Reg datetime,
    Ora_Reg datetime,
    Codice_Cliente nvarchar(16),
    Cd_Intestazione int,
    Codice_Operatore nvarchar(20),
    EnteFatt int DEFAULT 0,
    [Note] nvarchar(1000),
    Codice_Ente nvarchar(16),
    Storno int DEFAULT 0,
    Bollo_Importo money DEFAULT 0,
    Bollo_Des nvarchar(100),
    SottoTipo_RI int DEFAULT 0
)
GO
CREATE TABLE Righe_Ricevute (
    ID int IDENTITY(1,1) PRIMARY KEY,
    Codice nvarchar(20),
    CodiceContatore nvarchar(10),
    ID_Movimento int DEFAULT 0,
    ID_Prov int DEFAULT 0,
    Tipologia int DEFAULT 0,
    Codice_Struttura nvarchar(20),
    Qta float DEFAULT 1,
    Importo money DEFAULT 0,
    Cd_Transazione int DEFAULT 0,
    Cd_Iva nvarchar(10),
    Aliquota_Iva float,
    Imponibile money,
    Iva money,
    Codice_Cliente nvarchar(16)
)
GO
CREATE TRIGGER Righe_Ricevute_Iva ON Righe_Ricevute AFTER INSERT AS
BEGIN
    UPDATE Righe_Ricevute SET Imponibile = Importo/(1+(Aliquota_Iva/100.00)), Iva = Importo-(Importo/(1+(Aliquota_Iva/100.00)))
    WHERE ID IN (SELECT ID FROM inserted) AND NOT (Cd_Iva Is Null OR Cd_Iva='')
END
GO
CREATE TABLE Testate_FA (
    Codice nvarchar(20) NOT NULL,
    CodiceContatore nvarchar(10),
    Numero int,
    Data_Reg datetime,
    Ora_Reg datetime,
    Codice_Cliente nvarchar(16),
    Cd_Intestazione int,
    Codice_Operatore nvarchar(20),
    Codice_Ente nvarchar(16),
    Bollo_Importo money DEFAULT 0,
    Bollo_Des nvarchar(100),
    EnteFatt int DEFAULT 0,
    Note nvarchar(1000),
    Chiusa int DEFAULT 0,
    Sottotipo_FA int DEFAULT 1,
    Num_Doc_FE nvarchar(20) NULL,
    Data_Doc_FE datetime NULL,
    Codice_CUP_FE nvarchar(15) NULL,
    Codice_CIG_FE nvarchar(10) NULL,
    Nome_File_FE nvarchar(50) NULL,
    ID_Coda_FE int DEFAULT 0,
    Stato_FE int DEFAULT 0,
    Data_Agg_FE datetime NULL,
    Log_FE nvarchar(1000) NULL,
    PRIMARY KEY (Codice, CodiceContatore)
)
GO
CREATE TABLE Righe_FA (
    ID int IDENTITY(1,1) PRIMARY KEY,
    Codice nvarchar(20),
    CodiceContatore nvarchar(10),
    Qta float DEFAULT 1,
    Qta_FE float DEFAULT 0,
    Prezzo_Unitario money DEFAULT 0,
    Codice_Prodotto nvarchar(20),
    Descrizione nvarchar(255),
    DesManuale nvarchar(1000),
    Notes nvarchar(1000),
    Tipologia int DEFAULT 0,
    ID_Movimento int DEFAULT 0,
    ID_Pagamento int DEFAULT 0,
    ID_Prov int DEFAULT 0,
    Cd_Iva nvarchar(10),
    Aliquota_Iva float DEFAULT 0,
    Cd_Iva_S nvarchar(10),
    Aliquota_Iva_S float DEFAULT 0,
    Cd_Transazione int DEFAULT 0,
    Sconto float DEFAULT 0,
    Importo_Sconto money DEFAULT 0,
    Codice_Cliente nvarchar(16),
    ID_Pacchetto int DEFAULT 0,
    Imponibile AS ((Qta*Prezzo_Unitario*(100.00-Sconto)/100.00)/(1+(Aliquota_Iva/100.00))),
    Iva AS ((Qta*Prezzo_Unitario*(100.00-Sconto)/100.00)-((Qta*Prezzo_Unitario*(100.00-Sconto)/100.00)/(1+(Aliquota_Iva/100.00)))),
    Iva_S AS ((Qta*Prezzo_Unitario*(100.00-Sconto)/100.00)-((Qta*Prezzo_Unitario*(100.00-Sconto)/100.00)/(1+(Aliquota_Iva_S/100.00)))),
    Imponibile_L AS ((Qta*Prezzo_Unitario)/(1+(Aliquota_Iva/100.00))),
    Iva_L AS ((Qta*Prezzo_Unitario)-((Qta*Prezzo_Unitario)/(1+(Aliquota_Iva/100.00)))),
    Codice_Prov nvarchar(20) NULL,
    CodiceContatore_Prov nvarchar(10) NULL
)
GO
CREATE TABLE Gestione_Cassa (
    ID int IDENTITY(1,1) PRIMARY KEY,
    Data_Apertura datetime,
    Ora_Apertura datetime,
    Operatore_Apertura nvarchar(20),
    Data_Chiusura datetime,
    Ora_Chiusura datetime,
    Operatore_Chiusura nvarchar(20),
    Importo_Movimenti money DEFAULT 0,
    Importo_Chiusura money DEFAULT 0,
    Multi_Cassa int DEFAULT 0
)
GO
CREATE TABLE Log_Operatore (
    Codice_Operatore nvarchar(20),
    Dati_Operatore nvarchar(100),
    Codice_Cliente nvarchar(16),
    Dati_Cliente nvarchar(255),
    Op int DEFAULT 0,
    Descrizi nvarchar(1000),
    Data_Log datetime,
    Ora_Log datetime,
    Cd_Transazione int NULL DEFAULT 0,
    Codice_Centro nvarchar(255) NULL
)
GO
CREATE TABLE Clienti_Mailing (
    Codice_Cliente nvarchar(16),
    Tipo_Mailing int DEFAULT 0,
    Codice_Operatore nvarchar(20),
    Data_Invio datetime,
    TestoSMS nvarchar(4000),
    Formato_Messaggio int,
    Oggetto_Messaggio nvarchar(255),
    Nome_File_Allegato nvarchar(255),
    Cellulare nvarchar(255) NULL,
    Order_ID int NULL DEFAULT 0,
    Tipologia int NULL DEFAULT 0
)
GO
CREATE TABLE wTmp_VenditeIncas_SQL (
    Cd_Transazione int DEFAULT 0,
    Cd_Intestazione int DEFAULT 0,
    ID_Sessione int DEFAULT 0,
    IDRif bigint DEFAULT 0,
    Tipologia int DEFAULT 0,
    Codice nvarchar(50),
    Codice_Cliente nvarchar(16),
    Codice_Abbonamento nvarchar(255) NULL,
    Codice_Operatore nvarchar(255) NULL,
    GRinnovo float NULL DEFAULT 0,
    ID int NULL DEFAULT 0,
    ID_Pacchetto int NULL DEFAULT 0,
    Incassato float NULL DEFAULT 0,
    IncassatoEff float NULL DEFAULT 0,
    Venduto float NULL DEFAULT 0
)
GO
CREATE VIEW wTmp_VenditeIncas AS SELECT * FROM wTmp_VenditeIncas_SQL
GO
CREATE TABLE wTmp_MovimentiPN_SQL (
    ID int DEFAULT 0,
    Data_Mov datetime,
    Codice_Cliente nvarchar(16),
    Tipologia int DEFAULT 0,
    DesTipologia nvarchar(100),
    Codice_Struttura nvarchar(20),
    Qta float,
    Importo money DEFAULT 0,
    Selezionato int DEFAULT 0,
    Codice_Abbonamento nvarchar(20),
    Scorporo int,
    Cd_Transazione int,
    CodiceN int DEFAULT 0,
    Codice2N int DEFAULT 0,
    Prezzo_Unitario money,
    Cd_IVA nvarchar(10),
    Cd_Iva2 nvarchar(10),
    Cd_Iva_S nvarchar(10),
    Perc_Iva float,
    Perc_Provv float DEFAULT 0,
    Importo_Sconto money,
    Causale nvarchar(500),
    Cognome nvarchar(50),
    Nome nvarchar(50),
    Codice_Ente nvarchar(16),
    ID_Pacchetto int DEFAULT 0,
    Tipo_Scadenza int DEFAULT 0,
    IDRif int,
    DesVendita nvarchar(255),
    Codice nvarchar(10),
    Cd_Intestazione int DEFAULT 0,
    Cd_Centro nvarchar(10),
    DareAvere int NULL,
    Automatico int DEFAULT 0,
    Importo_Provv money DEFAULT 0,
    Fatturato money DEFAULT 0,
    ImportoProvv_Sconto money DEFAULT 0,
    Data_Pagamento datetime NULL,
    Ora_Mov datetime NULL,
    Codice_Consulente nvarchar(20) NULL,
    Codice_Operatore nvarchar(20) NULL,
    ID_Scadenza int NULL DEFAULT 0,
    ID_Sessione int NULL DEFAULT 0,
    ID_TipoMC int NULL DEFAULT 0
)
GO
CREATE VIEW wTmp_MovimentiPN AS SELECT * FROM wTmp_MovimentiPN_SQL
GO
CREATE TABLE wTmp_CalcoloIva_SQL (
    IDK int IDENTITY(1,1) PRIMARY KEY,
    ID int,
    Tipologia int,
    Codice nvarchar(20),
    Codice2 nvarchar(20),
    Cd_Transazione int,
    DesVendita nvarchar(1000),
    Cd_Iva nvarchar(10),
    Cd_Iva_S nvarchar(10),
    Aliquota_Iva float,
    Aliquota_Iva_S float,
    Importo money,
    Imponibile money,
    Iva money,
    Sconto float
)
GO
CREATE VIEW wTmp_CalcoloIva AS SELECT * FROM wTmp_CalcoloIva_SQL
GO
CREATE TABLE wTmp_Righe_Ricevute_SQL (
    IDK int IDENTITY(1,1) PRIMARY KEY,
    ID int,
    Codice nvarchar(20),
    CodiceContatore nvarchar(10),
    Imponibile money,
    Iva money,
    Codice_Struttura nvarchar(20),
    Importo money,
    Qta float,
    Tipologia int,
    Cd_Transazione int,
    Aliquota_Iva float,
    ID_Movimento int,
    Descrizione nvarchar(255),
    Des_Prov nvarchar(1000)
)
GO
CREATE VIEW wTmp_Righe_Ricevute AS SELECT * FROM wTmp_Righe_Ricevute_SQL
GO
CREATE TABLE wTmp_Righe_FA_SQL (
    IDK int IDENTITY(1,1) PRIMARY KEY,
    ID int,
    Imponibile money,
    Iva money,
    Codice nvarchar(20),
    CodiceContatore nvarchar(10),
    Cd_Iva nvarchar(10),
    Descrizione nvarchar(255),
    Aliquota_IVA float,
    Sconto float,
    Codice_Prodotto nvarchar(20),
    Tipologia int,
    ID_Movimento int,
    Importo_Sconto money,
    Imponibile_L money,
    Iva_L money,
    Notes nvarchar(1000),
    Data_Acquisto datetime,
    Cd_Transazione int,
    Qta float,
    DesManuale nvarchar(1000),
    Des_Prov nvarchar(255),
    Prezzo_Unitario money,
    Codice_Prov nvarchar(20)
)
GO
CREATE VIEW wTmp_Righe_FA AS SELECT * FROM wTmp_Righe_FA_SQL
GO
CREATE TABLE wTmp_Vendite_Cassa_SQL (
    Codice_Cliente nvarchar(16),
    Codice nvarchar(20),
    Cd_Transazione int,
    Cd_Intestazione int
)
GO
CREATE VIEW wTmp_Vendite_Cassa AS SELECT * FROM wTmp_Vendite_Cassa_SQL
GO
CREATE TABLE wTmp_Vendite2_SQL (
    Cd_Transazione int DEFAULT 0,
    Importo money DEFAULT 0,
    Sconto float,
    Descrizione nvarchar(255),
    Tipologia int,
    Codice nvarchar(20),
    Note_Sconto nvarchar(255),
    ID_Sessione int NULL DEFAULT 0
)
GO
CREATE VIEW wTmp_Vendite2 AS SELECT * FROM wTmp_Vendite2_SQL
GO
CREATE TABLE wTmp_Vendite3_SQL (
    Codice_Struttura nvarchar(20),
    CodiceContatore_RI nvarchar(10),
    DataRif datetime,
    Importo money,
    ID_Conv int,
    Modalita int
)
GO
CREATE VIEW wTmp_Vendite3 AS SELECT * FROM wTmp_Vendite3_SQL
GO
CREATE FUNCTION dbo.Conversione_Euro_Dett(@v float) RETURNS money AS BEGIN RETURN ROUND(@v, 2) END
GO
CREATE TABLE Agenda_Consulente (
    Codice_Consulente nvarchar(50),
    Data_Appuntamento datetime,
    DaOre datetime,
    AOre datetime,
    Descrizione nvarchar(255),
    Codice_Cliente nvarchar(50),
    Attiva_Prom int,
    Tempo_Prom int,
    Codice2 nvarchar(255) NULL,
    ID int IDENTITY(1,1),
    ID_PivotPrenotazione int NULL DEFAULT 0,
    IDProv int NULL DEFAULT 0,
    Manuale int NULL DEFAULT 0,
    Sostituto int NULL DEFAULT 0,
    Codice_Sostituto nvarchar(255) NULL,
    Tipologia int NULL DEFAULT 0,
    Codice_Centro nvarchar(255) NULL
)
GO
CREATE TABLE Impostazioni_Enti_Tesseramento (
    ID int,
    Utente nvarchar(100),
    Password nvarchar(100),
    Codice_Affiliazione nvarchar(50),
    Codice_Comitato nvarchar(50),
    URL nvarchar(255),
    Inizio_Stagione datetime,
    Tipo_Credito int,
    Tipo_Ente int
)
GO
CREATE TABLE Tabella_Nazionalita (
    Nazionalita int NOT NULL PRIMARY KEY,
    Codice nvarchar(2) NULL
)
GO
CREATE TABLE wTmp_Esporta_Fatture_SQL (
    Codice nvarchar(20) NULL,
    CodiceContatore nvarchar(10) NULL,
    Codice_Prodotto nvarchar(20) NULL,
    Tipologia int NULL DEFAULT 0,
    Cd_Iva nvarchar(10) NULL,
    Aliquota_Iva float NULL DEFAULT 0,
    Prezzo_Unitario money NULL DEFAULT 0,
    Sconto float NULL DEFAULT 0,
    Qta float NULL DEFAULT 0,
    Imponibile money NULL DEFAULT 0,
    IVA money NULL DEFAULT 0,
    CodiceN int NULL DEFAULT 0,
    Codice_Prov nvarchar(20) NULL,
    CodiceContatore_Prov nvarchar(10) NULL,
    ID_Prov int NULL DEFAULT 0,
    Cd_Centro int NULL DEFAULT 0,
    DesProdotto nvarchar(255) NULL,
    IdPag int NULL DEFAULT 0,
    Competenza int NULL DEFAULT 0,
    IDRiga int NULL DEFAULT 0,
    ID_Pagamento int NULL DEFAULT 0,
    Data_Acquisto datetime NULL,
    Num_Doc_FE nvarchar(20) NULL,
    Data_Doc_FE datetime NULL,
    Codice_CUP_FE nvarchar(15) NULL,
    Codice_CIG_FE nvarchar(10) NULL,
    Data_Inizio datetime NULL,
    Data_Fine datetime NULL,
    Codice_Contabile nvarchar(10) NULL
)
GO
CREATE VIEW wTmp_Esporta_Fatture AS SELECT * FROM wTmp_Esporta_Fatture_SQL
GO
CREATE TABLE wTmp_VenditeTrans_SQL (
    Cd_Intestazione int NULL,
    Data_Transazione datetime NULL,
    Importo money NULL DEFAULT 0
)
GO
CREATE VIEW wTmp_VenditeTrans AS SELECT * FROM wTmp_VenditeTrans_SQL
GO
CREATE VIEW wTmp_ModPrezzi AS SELECT * FROM wTmp_ModPrezzi_SQL
GO
CREATE TABLE AnagraficaM_Consulenti (
    Codice_Cliente nvarchar(255) NULL,
    Codice_Consulente nvarchar(255) NULL,
    Data_Cambio datetime NULL,
    Data_Registrazione datetime NULL,
    ExMissed nvarchar(255) NULL,
    Stato int NULL DEFAULT 0
)
GO
CREATE TABLE Attivita_Presenze_Manuali (
    AOre datetime NULL,
    Codice nvarchar(255) NULL,
    Codice_Operatore nvarchar(255) NULL,
    DaOre datetime NULL,
    Data_Attivita datetime NULL,
    ID int IDENTITY(1,1),
    IDRif int NULL DEFAULT 0,
    NumPresenze nvarchar(255) NULL,
    Tipologia int NULL DEFAULT 0
)
GO
CREATE TABLE Bigliettazione_Carrello (
    Codice_Cliente nvarchar(255) NULL,
    Codice_PayP nvarchar(255) NULL,
    Codice_Vendita nvarchar(255) NULL,
    Data_PayP datetime NULL,
    Data_Vendita datetime NULL,
    Importo float NULL DEFAULT 0,
    Ora_Vendita datetime NULL,
    Stato int NULL DEFAULT 0
)
GO
CREATE TABLE Bigliettazione_Carrello_Dett (
    Cd_Intestazione int NULL DEFAULT 0,
    Cd_Iva int NULL DEFAULT 0,
    Codice_Acquisto nvarchar(255) NULL,
    Codice_Area nvarchar(255) NULL,
    Codice_Vendita nvarchar(255) NULL,
    Data_Validita datetime NULL,
    Fascia_Ingresso int NULL DEFAULT 0,
    ID int IDENTITY(1,1),
    Importo float NULL DEFAULT 0,
    Notes nvarchar(4000) NULL
)
GO
CREATE TABLE Clienti_Livelli_Natatori (
    Cd_LivNatatorio int NULL DEFAULT 0,
    Codice_Cliente nvarchar(255) NULL,
    Data_Reg datetime NULL,
    ID int IDENTITY(1,1),
    [Note] nvarchar(4000) NULL
)
GO
CREATE TABLE Clienti_WebCom (
    Click_WebCom int NULL DEFAULT 0,
    Codice nvarchar(255) NULL,
    Codice_Cliente nvarchar(255) NULL,
    Codice_Operatore nvarchar(255) NULL,
    Data_Fine datetime NULL,
    Data_Inizio datetime NULL,
    Data_Lettura datetime NULL,
    Data_Reg datetime NULL,
    ID int IDENTITY(1,1),
    ID_WebCom int NULL DEFAULT 0,
    Letto nvarchar(255) NULL,
    SitoWeb nvarchar(255) NULL,
    Testo_WebCom nvarchar(255) NULL,
    Tipo_Azione int NULL DEFAULT 0,
    Tipo_WebCom int NULL DEFAULT 0,
    Tipologia int NULL DEFAULT 0,
    VideoLink nvarchar(255) NULL
)
GO
CREATE TABLE Doc_WebCom (
    Click_WebCom int NULL DEFAULT 0,
    Data_Reg datetime NULL,
    Descrizione_Doc nvarchar(255) NULL,
    DocLink nvarchar(255) NULL,
    ID int IDENTITY(1,1),
    Titolo_Doc nvarchar(255) NULL
)
GO
CREATE TABLE Feedback_Analisi (
    Codice_Attivita nvarchar(255) NULL,
    Codice_Cliente nvarchar(255) NULL,
    Datarif datetime NULL,
    FeedB nvarchar(255) NULL,
    ID_Feed int NULL DEFAULT 0
)
GO
CREATE TABLE Gestione_Azioni_Clienti (
    Cd_Q int NULL DEFAULT 0,
    Codice nvarchar(255) NULL,
    Codice_Cliente nvarchar(255) NULL,
    Codice_Consulente nvarchar(255) NULL,
    Data_Azione datetime NULL,
    Data_Eseguita datetime NULL,
    Eseguita int NULL DEFAULT 0,
    Notes nvarchar(4000) NULL,
    Priorita nvarchar(255) NULL,
    Tipo_Azione int NULL DEFAULT 0,
    Tipo_Azione_Succ nvarchar(255) NULL
)
GO
CREATE TABLE Gestione_Bar (
    Automatico int NULL DEFAULT 0,
    Cd_Intestazione int NULL DEFAULT 0,
    Cd_Iva int NULL DEFAULT 0,
    Cd_Magazzino int NULL DEFAULT 0,
    Codice nvarchar(255) NULL,
    Codice_Articolo nvarchar(255) NULL,
    Codice_Centro nvarchar(255) NULL,
    Codice_Cliente nvarchar(255) NULL,
    Codice_Operatore nvarchar(255) NULL,
    Codice_PayP nvarchar(255) NULL,
    Codice_Promo nvarchar(255) NULL,
    Codice_Vendita nvarchar(255) NULL,
    Data_Acquisto datetime NULL,
    Data_Pagamento datetime NULL,
    Data_PayP datetime NULL,
    Data_Reg datetime NULL,
    Fatto int NULL DEFAULT 0,
    ID int IDENTITY(1,1),
    ID_Dett int NULL DEFAULT 0,
    Last_Date datetime NULL,
    Note_Sconto float NULL DEFAULT 0,
    Notes nvarchar(4000) NULL,
    Pagato int NULL DEFAULT 0,
    Prezzo_Unitario float NULL DEFAULT 0,
    Qta int NULL DEFAULT 0,
    Sconto float NULL DEFAULT 0,
    Tipo_Scadenza int NULL DEFAULT 0,
    Totale float NULL DEFAULT 0,
    Totale_MC float NULL DEFAULT 0,
    Web_Pren int NULL DEFAULT 0
)
GO
CREATE TABLE Gestione_DCard (
    Codice_Cliente nvarchar(255) NULL,
    Costo_DCard float NULL DEFAULT 0,
    ID int IDENTITY(1,1)
)
GO
CREATE TABLE Gestione_ProgSoci (
    Codice_Cliente nvarchar(255) NULL,
    Codice_Operatore nvarchar(255) NULL,
    Data_Reg datetime NULL,
    Progressivo nvarchar(255) NULL,
    Tipo_Scadenza int NULL DEFAULT 0
)
GO
CREATE TABLE Gestione_Questionari_Q (
    Cd_Q int NULL DEFAULT 0,
    Codice_Cliente nvarchar(255) NULL,
    Codice_Operatore nvarchar(255) NULL,
    Data_Reg datetime NULL,
    ID_Questionario int IDENTITY(1,1)
)
GO
CREATE TABLE Gestione_Questionari_Righe_Q (
    Cd_Domanda int NULL DEFAULT 0,
    Cd_Risposta int NULL DEFAULT 0,
    ID_Domanda int IDENTITY(1,1),
    ID_Questionario int NULL DEFAULT 0,
    Risposta nvarchar(255) NULL
)
GO
CREATE TABLE Gestione_Questionari_Risposte_Q (
    ID_Domanda int NULL DEFAULT 0,
    Notes nvarchar(4000) NULL,
    Val_Risposta int NULL DEFAULT 0
)
GO
CREATE TABLE Log_Noleggi_Articoli (
    Cd_Magazzino int NULL DEFAULT 0,
    Codice_Articolo nvarchar(255) NULL,
    Codice_Operatore nvarchar(255) NULL,
    Data_Op datetime NULL,
    Fascia_Ingresso int NULL DEFAULT 0,
    ID int IDENTITY(1,1),
    IDRif int NULL DEFAULT 0,
    Ora_Op datetime NULL,
    Tipo_Op nvarchar(255) NULL
)
GO
CREATE TABLE Partner_Offerte_WebCom (
    AData datetime NULL,
    Click_WebCom int NULL DEFAULT 0,
    DaData datetime NULL,
    Descrizi nvarchar(4000) NULL,
    ID int IDENTITY(1,1),
    ID_Partner int NULL DEFAULT 0,
    OffertaLink nvarchar(255) NULL,
    Titolo_Offerta nvarchar(255) NULL
)
GO
CREATE TABLE Partner_WebCom (
    Attivo int NULL DEFAULT 0,
    Click_WebCom int NULL DEFAULT 0,
    Descrizi nvarchar(4000) NULL,
    ID int IDENTITY(1,1),
    Immagine nvarchar(255) NULL,
    Nome_Partner nvarchar(255) NULL,
    PartnerLink nvarchar(255) NULL
)
GO
CREATE TABLE Registrazioni_Web (
    Cap nvarchar(255) NULL,
    Cd_Cliente int IDENTITY(1,1),
    Citta nvarchar(255) NULL,
    Cliente_Pwd nvarchar(255) NULL,
    Cliente_User nvarchar(255) NULL,
    Codice_Cliente nvarchar(255) NULL,
    Codice_Fisc nvarchar(255) NULL,
    Cognome nvarchar(255) NULL,
    Data_Nascita datetime NULL,
    Data_Registrazione datetime NULL,
    EMail nvarchar(255) NULL,
    ID_Web int NULL DEFAULT 0,
    Indirizzo nvarchar(255) NULL,
    Luogo_Nascita nvarchar(255) NULL,
    Nome nvarchar(255) NULL,
    Notes nvarchar(4000) NULL,
    Provincia nvarchar(255) NULL,
    Sesso int NULL DEFAULT 0,
    Telefono nvarchar(255) NULL,
    Tipo_Prov int NULL DEFAULT 0,
    TipoOp int NULL DEFAULT 0
)
GO
CREATE TABLE Storia_Clienti_Irregolari (
    Campo1 nvarchar(4000) NULL,
    Campo10 nvarchar(255) NULL,
    Campo11 nvarchar(255) NULL,
    Campo12 nvarchar(255) NULL,
    Campo13 nvarchar(255) NULL,
    Campo14 nvarchar(255) NULL,
    Campo15 nvarchar(255) NULL,
    Campo16 nvarchar(255) NULL,
    Campo17 nvarchar(255) NULL,
    Campo18 nvarchar(255) NULL,
    Campo19 nvarchar(255) NULL,
    Campo2 nvarchar(255) NULL,
    Campo20 nvarchar(255) NULL,
    Campo21 nvarchar(255) NULL,
    Campo22 nvarchar(255) NULL,
    Campo3 nvarchar(255) NULL,
    Campo4 nvarchar(255) NULL,
    Campo5 nvarchar(255) NULL,
    Campo6 nvarchar(255) NULL,
    Campo7 nvarchar(255) NULL,
    Campo8 nvarchar(255) NULL,
    Campo9 nvarchar(255) NULL,
    Codice_Centro nvarchar(255) NULL,
    Codice_Cliente nvarchar(255) NULL,
    Codice_Struttura nvarchar(255) NULL,
    Data_Presenza datetime NULL,
    ID_Presenza int NULL DEFAULT 0,
    Ora_Presenza datetime NULL
)
GO
CREATE TABLE SubStrutture_Costi (
    A_Data datetime NULL,
    A_Eta int NULL DEFAULT 0,
    Cd_SubStruttura int NULL DEFAULT 0,
    Codice_Attivita nvarchar(255) NULL,
    Costo_Frequenza float NULL DEFAULT 0,
    Costo_SubStruttura float NULL DEFAULT 0,
    Costo_SubStruttura_Abb float NULL DEFAULT 0,
    Da_Data datetime NULL,
    Da_Eta int NULL DEFAULT 0,
    Dom int NULL DEFAULT 0,
    Gio int NULL DEFAULT 0,
    Lun int NULL DEFAULT 0,
    Mar int NULL DEFAULT 0,
    Mer int NULL DEFAULT 0,
    Ora_Fine datetime NULL,
    Ora_Inizio datetime NULL,
    Sab int NULL DEFAULT 0,
    Unita_Pagamento int NULL DEFAULT 0,
    Ven int NULL DEFAULT 0
)
GO
CREATE TABLE Video_WebCom (
    Attivo int NULL DEFAULT 0,
    Cd_Motivo int NULL DEFAULT 0,
    Click_WebCom int NULL DEFAULT 0,
    Data_Reg datetime NULL,
    Descrizione nvarchar(4000) NULL,
    Email nvarchar(255) NULL,
    ID int IDENTITY(1,1),
    Titolo_Video nvarchar(255) NULL,
    VideoLink nvarchar(255) NULL
)
GO
CREATE TABLE WO_Piani_Lavoro (
    Cd_Piano int NULL DEFAULT 0,
    Codice_Cliente nvarchar(255) NULL,
    Codice_Istruttore nvarchar(255) NULL,
    Data_Fine datetime NULL,
    Data_Inizio datetime NULL,
    Descrizione nvarchar(4000) NULL,
    Doc_Allegato nvarchar(255) NULL,
    [Note] nvarchar(4000) NULL,
    Scheda_Semplice int NULL DEFAULT 0,
    VideoLink nvarchar(255) NULL
)
GO
CREATE TABLE wTmp_Abbonati_Oggi_SQL (
    Codice_Cliente nvarchar(255) NULL,
    DataRif datetime NULL,
    ID_Sessione int NULL DEFAULT 0
)
GO
CREATE TABLE wTmp_Analisi_Iscrizioni_Cambi_SQL (
    Cd_Iscrizione int NULL DEFAULT 0,
    Codice_Abbonamento nvarchar(255) NULL,
    Codice_Cliente nvarchar(255) NULL,
    Codice_Iscrizione nvarchar(255) NULL,
    Costo_Iscrizione float NULL DEFAULT 0,
    Data_Reg datetime NULL,
    Descrizione nvarchar(4000) NULL,
    ID_Sessione int NULL DEFAULT 0,
    Iscrizione_Prec nvarchar(255) NULL,
    Ret float NULL DEFAULT 0,
    Ret_Prec float NULL DEFAULT 0,
    TipoAbb nvarchar(255) NULL
)
GO
CREATE TABLE wTmp_Analisi_Iscrizioni_Rinnovi_SQL (
    Cd_Iscrizione int NULL DEFAULT 0,
    Codice_Abbonamento nvarchar(255) NULL,
    Codice_Cliente nvarchar(255) NULL,
    Codice_Iscrizione nvarchar(255) NULL,
    Costo_Iscrizione float NULL DEFAULT 0,
    Data_Reg datetime NULL,
    Descrizione nvarchar(4000) NULL,
    GRinnovo float NULL DEFAULT 0,
    ID_Sessione int NULL DEFAULT 0,
    Iscrizione_Prec nvarchar(255) NULL
)
GO
CREATE TABLE wTmp_Analisi_Iscrizioni_SQL (
    Abb_Prec nvarchar(255) NULL,
    Cambio int NULL,
    Cd_Iscrizione int NULL DEFAULT 0,
    Codice_Abbonamento nvarchar(255) NULL,
    Codice_Cliente nvarchar(255) NULL,
    Codice_Iscrizione nvarchar(255) NULL,
    Costo_Iscrizione float NULL DEFAULT 0,
    Data_Fine datetime NULL,
    Data_Inizio datetime NULL,
    Data_Reg datetime NULL,
    Descrizione nvarchar(4000) NULL,
    ID_Sessione int NULL DEFAULT 0,
    Iscrizione_Prec nvarchar(255) NULL,
    Scadenza_Prec datetime NULL,
    Scaduta int NULL DEFAULT 0,
    TipoAbb nvarchar(255) NULL,
    TipoAbb_Prec nvarchar(255) NULL
)
GO
CREATE TABLE wTmp_Bloccati_SQL (
    CodiceN int NULL DEFAULT 0,
    Fascia_Ingresso int NULL DEFAULT 0,
    ID_Sessione int NULL DEFAULT 0,
    Livello int NULL DEFAULT 0,
    NomeT nvarchar(255) NULL,
    StrTraceIDSessione nvarchar(255) NULL,
    TotBiglietti int NULL DEFAULT 0
)
GO
CREATE TABLE wTmp_Booking_SQL (
    CodiceN int NULL DEFAULT 0,
    Costo float NULL DEFAULT 0,
    CostoTmp float NULL DEFAULT 0,
    ID_Sessione int NULL DEFAULT 0
)
GO
CREATE TABLE wTmp_DistinteWeb_SQL (
    Cd_figlio nvarchar(255) NULL,
    Cd_Padre nvarchar(255) NULL,
    Cd_Radice nvarchar(255) NULL,
    Codice_Cliente nvarchar(255) NULL,
    Fatto int NULL DEFAULT 0,
    Foglia int NULL DEFAULT 0,
    Livello_figlio nvarchar(255) NULL,
    Livello_padre nvarchar(255) NULL,
    Prodotto_figlio nvarchar(255) NULL
)
GO
CREATE TABLE wTmp_FatturatoIncassato_SQL (
    Automatico int NULL DEFAULT 0,
    Cd_Intestazione int NULL DEFAULT 0,
    Cd_Transazione int NULL DEFAULT 0,
    Codice_Abbonamento nvarchar(255) NULL,
    Codice_Cliente nvarchar(255) NULL,
    Codice_Iscrizione nvarchar(255) NULL,
    Codice_Struttura nvarchar(255) NULL,
    Data_Fine datetime NULL,
    Data_Inizio datetime NULL,
    Data_Mov datetime NULL,
    Data_Reg datetime NULL,
    Descrizione nvarchar(4000) NULL,
    Descrizione2 nvarchar(255) NULL,
    Fatturato float NULL DEFAULT 0,
    Fatturato2 float NULL DEFAULT 0,
    GRinnovo float NULL DEFAULT 0,
    ID int NULL DEFAULT 0,
    ID_Pacchetto int NULL DEFAULT 0,
    ID_Sessione int NULL DEFAULT 0,
    IDRif int NULL DEFAULT 0,
    Impegnato float NULL DEFAULT 0,
    Incassato float NULL DEFAULT 0,
    Pagato int NULL DEFAULT 0,
    Quota float NULL DEFAULT 0,
    Ricevuto float NULL DEFAULT 0,
    Sedute int NULL DEFAULT 0,
    Stato int NULL DEFAULT 0,
    Tipologia int NULL DEFAULT 0,
    Versato float NULL DEFAULT 0,
    Codice_Operatore nvarchar(255) NULL,
    Tipo_Scadenza int NULL DEFAULT 0
)
GO
CREATE TABLE wTmp_MovimentiPN_PF_SQL (
    Cd_Transazione int NULL DEFAULT 0,
    Codice_Abbonamento nvarchar(255) NULL,
    Codice_Cliente nvarchar(255) NULL,
    Codice_Struttura nvarchar(255) NULL,
    CodiceN int NULL DEFAULT 0,
    Data_Mov datetime NULL,
    Data_Pagamento datetime NULL,
    ID_Pacchetto int NULL DEFAULT 0,
    ID_Scadenza int NULL DEFAULT 0,
    ID_Sessione int NULL DEFAULT 0,
    ID_TipoMC int NULL DEFAULT 0,
    Importo float NULL DEFAULT 0,
    Perc_Provv float NULL DEFAULT 0,
    Tipologia int NULL DEFAULT 0
)
GO
CREATE TABLE wTmp_OrariConsentiti_SQL (
    CheckSessione int NULL DEFAULT 0,
    Codice nvarchar(255) NULL,
    Codice_Iscrizione nvarchar(255) NULL,
    DataRif datetime NULL,
    ID_Sessione int NULL DEFAULT 0,
    IDK int NULL DEFAULT 0,
    Ora_Fine datetime NULL,
    Ora_Inizio datetime NULL,
    Prenotato int NULL DEFAULT 0,
    Tipo int NULL DEFAULT 0
)
GO
CREATE TABLE wTmp_OrariConsentitiWeb_SQL (
    APrenotazione int NULL DEFAULT 0,
    Codice nvarchar(255) NULL,
    Codice_Cliente nvarchar(255) NULL,
    Codice_Iscrizione nvarchar(255) NULL,
    DataRif datetime NULL,
    ID_Intervallo int NULL DEFAULT 0,
    ID_Sessione int NULL DEFAULT 0,
    IDK int NULL DEFAULT 0,
    Notes nvarchar(4000) NULL,
    Ora_Fine datetime NULL,
    Ora_Inizio datetime NULL,
    Periodo nvarchar(255) NULL,
    Prenotato int NULL DEFAULT 0,
    Tipo int NULL DEFAULT 0,
    VSessione nvarchar(255) NULL
)
GO
CREATE TABLE wTmp_Presenze_PF_SQL (
    Codice_Cliente nvarchar(255) NULL,
    Data_Presenza datetime NULL,
    ID_Sessione int NULL DEFAULT 0,
    Ora_Presenza datetime NULL
)
GO
CREATE TABLE wTmp_PromoWeb_SQL (
    Codice nvarchar(255) NULL,
    Codice_Abbonamento nvarchar(255) NULL,
    Codice_Articolo nvarchar(255) NULL,
    Codice_Cliente nvarchar(255) NULL,
    Codice_Pacchetto nvarchar(255) NULL,
    Codice_PacchettoM nvarchar(255) NULL,
    Codice_Promo nvarchar(255) NULL,
    Gruppo nvarchar(255) NULL,
    ID_Scadenza int NULL DEFAULT 0,
    ID_TipoMC int NULL DEFAULT 0,
    Importo float NULL DEFAULT 0,
    Importo_Sconto float NULL DEFAULT 0,
    Inizio datetime NULL,
    Modalita int NULL DEFAULT 0,
    Notes nvarchar(4000) NULL,
    Scadenza datetime NULL,
    Sconto float NULL DEFAULT 0,
    Tipo_Promo int NULL DEFAULT 0,
    Tipologia int NULL DEFAULT 0,
    Vendite int NULL DEFAULT 0
)
GO
CREATE TABLE wTmp_Storico_Archivi1_SQL (
    Cd_Transazione int NULL DEFAULT 0,
    ID_Sessione int NULL DEFAULT 0
)
GO
CREATE TABLE wTmp_Vendite_PF_SQL (
    Cd_Transazione int NULL DEFAULT 0,
    Codice_Cliente nvarchar(255) NULL,
    ID_Sessione int NULL DEFAULT 0
)
GO
CREATE TABLE wTmp_Vendite_SQL (
    Aliquota_Iva float NULL DEFAULT 0,
    Cd_Intestazione int NULL DEFAULT 0,
    Cd_IVA int NULL DEFAULT 0,
    Codice nvarchar(255) NULL,
    Codice_Area nvarchar(255) NULL,
    Codice_Consulente nvarchar(255) NULL,
    Codice_Struttura nvarchar(255) NULL,
    CodiceContatore_FA nvarchar(255) NULL,
    CodiceContatore_RI nvarchar(255) NULL,
    CodiceContatore_SC nvarchar(255) NULL,
    DataRif datetime NULL,
    Descrizione nvarchar(4000) NULL,
    Descrizione2 nvarchar(255) NULL,
    Descrizione3 nvarchar(255) NULL,
    ID int IDENTITY(1,1),
    ID_Conv int NULL DEFAULT 0,
    ID_Pacchetto int NULL DEFAULT 0,
    ID_Sessione int NULL DEFAULT 0,
    IDk int NULL DEFAULT 0,
    Importo float NULL DEFAULT 0,
    Importo_Sconto float NULL DEFAULT 0,
    ImportoT float NULL DEFAULT 0,
    Incassato float NULL DEFAULT 0,
    Incassato1 float NULL DEFAULT 0,
    Modalita int NULL DEFAULT 0,
    Note_Sconto float NULL DEFAULT 0,
    Sconto float NULL DEFAULT 0,
    Tipo int NULL DEFAULT 0,
    Tipologia int NULL DEFAULT 0
)
GO
CREATE TABLE Abbonamenti_Strutture_Attivita (
    Codice nvarchar(255) NULL,
    Codice_Abbonamento nvarchar(255) NULL,
    Codice_Struttura nvarchar(255) NULL,
    Tipologia int NULL DEFAULT 0
)
GO
CREATE TABLE Anagrafica_Aree (
    Codice_Area nvarchar(255) NULL,
    Descrizi nvarchar(4000) NULL
)
GO
CREATE TABLE Anagrafica_Aree_Rinnovi (
    ID int IDENTITY(1,1) NOT NULL
)
GO
CREATE TABLE Anagrafica_Azioni (
    Cd_Azione int NULL DEFAULT 0,
    Cd_Azione_Succ int NULL DEFAULT 0,
    Cd_Q int NULL DEFAULT 0,
    Descrizione nvarchar(4000) NULL
)
GO
CREATE TABLE Anagrafica_Domande_Q (
    Cd_Domanda int NULL DEFAULT 0,
    Descrizi nvarchar(4000) NULL
)
GO
CREATE TABLE Anagrafica_Esercizi (
    Codice_Esercizio nvarchar(255) NULL,
    Descrizione nvarchar(4000) NULL,
    Espirazione nvarchar(255) NULL,
    Immagine nvarchar(255) NULL,
    Inspirazione nvarchar(255) NULL,
    SitoWeb nvarchar(255) NULL,
    VideoLink nvarchar(255) NULL
)
GO
CREATE TABLE Anagrafica_Fasce_Eta_Piscina (
    A_Mesi int NULL DEFAULT 0,
    Da_Mesi int NULL DEFAULT 0,
    Descrizione nvarchar(4000) NULL,
    SN int NULL DEFAULT 0
)
GO
CREATE TABLE Anagrafica_Livelli_Natatori (
    Cd_LivNatatorio int NULL DEFAULT 0,
    Descrizione nvarchar(4000) NULL
)
GO
CREATE TABLE Anagrafica_Macchinari (
    Codice_Macchinario nvarchar(255) NULL,
    Descrizione nvarchar(4000) NULL
)
GO
CREATE TABLE Anagrafica_Promozioni (
    Codice_Promo nvarchar(255) NULL,
    Data_Fine datetime NULL,
    Data_Inizio datetime NULL,
    Descrizione nvarchar(4000) NULL,
    Tipo_Promo int NULL DEFAULT 0
)
GO
CREATE TABLE Anagrafica_Questionari_Q (
    Attivo int NULL DEFAULT 0,
    Cd_Q int NULL DEFAULT 0,
    Descrizi nvarchar(4000) NULL
)
GO
CREATE TABLE Anagrafica_Questionari_Righe_Q (
    Cd_Domanda int NULL DEFAULT 0,
    Cd_Q int NULL DEFAULT 0,
    Cd_Risposta int NULL DEFAULT 0,
    [Ord] int NULL DEFAULT 0
)
GO
CREATE TABLE Anagrafica_Risposte_Righe_Q (
    Cd_Risposta int NULL DEFAULT 0,
    Des_Risposta nvarchar(255) NULL,
    Val_Risposta int NULL DEFAULT 0
)
GO
CREATE TABLE Attivita_Macchinari (
    Codice nvarchar(255) NULL,
    Codice_Macchinario nvarchar(255) NULL,
    Durata_Std int NULL DEFAULT 0,
    Durata_Std2 int NULL DEFAULT 0
)
GO
CREATE TABLE Attivita_Personale (
    Codice nvarchar(255) NULL,
    Codice_Personale nvarchar(255) NULL,
    Durata_Std int NULL DEFAULT 0,
    Durata_Std2 int NULL DEFAULT 0,
    Tipologia int NULL DEFAULT 0
)
GO
CREATE TABLE Attivita_Strutture (
    Cd_SubStruttura int NULL DEFAULT 0,
    Codice nvarchar(255) NULL,
    Durata_Std int NULL DEFAULT 0,
    Durata_Std2 int NULL DEFAULT 0
)
GO
CREATE TABLE AutoAgg (
    Service_Pack nvarchar(255) NULL,
    Ver_Prog nvarchar(255) NULL
)
GO
CREATE TABLE Blocco_Prenotazioni_Clienti (
    Codice_Cliente nvarchar(255) NULL,
    Codice_Struttura nvarchar(255) NULL,
    Data_Scadenza datetime NULL
)
GO
CREATE TABLE Capienza_Attivita_Mod (
    AData datetime NULL,
    Codice nvarchar(255) NULL,
    DaData datetime NULL,
    ID int IDENTITY(1,1),
    IDOrario int NULL DEFAULT 0,
    MaxClienti int NULL DEFAULT 0
)
GO
CREATE TABLE Clienti_Assenze_Corsi (
    Codice_Cliente nvarchar(255) NULL,
    Data_Assenza datetime NULL,
    ID_Corso int NULL DEFAULT 0,
    Note_Assenza nvarchar(255) NULL
)
GO
CREATE TABLE Clienti_NoAttivita (
    Codice_Cliente nvarchar(255) NULL,
    Codice_Struttura nvarchar(255) NULL,
    Tipologia int NULL DEFAULT 0
)
GO
CREATE TABLE Clienti_NucleiFamiliari (
    Codice_Cliente nvarchar(255) NULL,
    Codice_Nucleo nvarchar(255) NULL
)
GO
CREATE TABLE Clienti_Omaggi_Premi (
    Codice_Iscrizione nvarchar(255) NULL,
    ID_Pacchetto int NULL DEFAULT 0,
    Qta_Omaggio nvarchar(255) NULL,
    Tipologia int NULL DEFAULT 0
)
GO
CREATE TABLE Corsi_Personale (
    Codice nvarchar(255) NULL,
    ID int IDENTITY(1,1),
    ID_Corso int NULL DEFAULT 0,
    Tipologia int NULL DEFAULT 0
)
GO
CREATE TABLE Corsi_Recuperi (
    Codice_Corso nvarchar(255) NULL,
    Codice_Corso_Rec nvarchar(255) NULL
)
GO
CREATE TABLE Corsi_Strutture (
    Cd_SubStruttura int NULL DEFAULT 0,
    ID_Corso int NULL DEFAULT 0
)
GO
CREATE TABLE Elenco_Corsi_Piscina (
    Codice_Corso nvarchar(255) NULL
)
GO
CREATE TABLE Fasce_Punti_Prenotazioni (
    A_Pren nvarchar(255) NULL,
    Codice nvarchar(255) NULL,
    Da_Pren nvarchar(255) NULL,
    Data_Validita datetime NULL,
    Data_Validita_Fine datetime NULL,
    Punti int NULL DEFAULT 0,
    Tipologia int NULL DEFAULT 0
)
GO
CREATE TABLE Feedback_Gestione (
    AData datetime NULL,
    Codice nvarchar(255) NULL,
    DaData datetime NULL,
    ID int IDENTITY(1,1),
    Notes nvarchar(4000) NULL
)
GO
CREATE TABLE Gestione_OnDemand (
    Codice_Abbonamento nvarchar(255) NULL,
    Codice_Cliente nvarchar(255) NULL,
    Data_Reg datetime NULL,
    ID int IDENTITY(1,1),
    Ora_Reg datetime NULL,
    Scalato int NULL DEFAULT 0,
    Titolo_Video nvarchar(255) NULL
)
GO
CREATE TABLE Gestione_ScadenzeFisse_Associa (
    Codice nvarchar(255) NULL,
    ID_Scadenza int NULL DEFAULT 0,
    Tipo_Scadenza int NULL DEFAULT 0,
    Tipologia int NULL DEFAULT 0
)
GO
CREATE TABLE Gruppi_Dettaglio_Web (
    Cd_Gruppo int NULL DEFAULT 0,
    Codice nvarchar(255) NULL
)
GO
CREATE TABLE Impostazioni_Palestra (
    Email nvarchar(255) NULL,
    Palestra nvarchar(255) NULL,
    Telefono nvarchar(255) NULL
)
GO
CREATE TABLE Istruttori_OnDemand (
    Codice_Cliente nvarchar(255) NULL,
    Data_Fine datetime NULL,
    Data_Inizio datetime NULL,
    Link_Video nvarchar(255) NULL
)
GO
CREATE TABLE Magazzini_Articoli (
    Cd_Magazzino int NULL DEFAULT 0,
    Codice_Articolo nvarchar(255) NULL,
    Giacenza int NULL DEFAULT 0
)
GO
CREATE TABLE Permessi_Utenti (
    Admin int NULL DEFAULT 0,
    Codice_Operatore nvarchar(255) NULL
)
GO
CREATE TABLE Personale_Aree (
    Codice_Area nvarchar(255) NULL,
    Codice_Personale nvarchar(255) NULL
)
GO
CREATE TABLE Promozioni_Abbonamenti (
    Codice_Abbonamento nvarchar(255) NULL,
    Codice_Promo nvarchar(255) NULL,
    Importo_Sconto float NULL DEFAULT 0,
    Notes nvarchar(4000) NULL,
    Sconto float NULL DEFAULT 0,
    Tipologia int NULL DEFAULT 0,
    Totale float NULL DEFAULT 0,
    Stato0 nvarchar(255) NULL,
    Stato1 nvarchar(255) NULL,
    Stato2 nvarchar(255) NULL,
    Stato3 nvarchar(255) NULL,
    Stato4 nvarchar(255) NULL,
    Stato5 nvarchar(255) NULL
)
GO
CREATE TABLE Recuperi (
    Codice_Corso nvarchar(255) NULL
)
GO
CREATE TABLE Righe_Preventivi (
    ID_Preventivo int NULL DEFAULT 0
)
GO
CREATE TABLE Servizi_Personale_Righe (
    Codice nvarchar(255) NULL,
    ID_Servizio int NULL DEFAULT 0,
    Tipologia int NULL DEFAULT 0
)
GO
CREATE TABLE Servizi_Strutture_Righe (
    Cd_SubStruttura int NULL DEFAULT 0,
    ID_Servizio int NULL DEFAULT 0
)
GO
CREATE TABLE Tabella_Centri_Web (
    Codice_Centro nvarchar(255) NULL,
    Descrizi nvarchar(4000) NULL,
    NoMobile int NULL DEFAULT 0
)
GO
CREATE TABLE Tabella_Gruppi_Articoli (
    Codice nvarchar(255) NULL,
    DesGruppo nvarchar(255) NULL
)
GO
CREATE TABLE Tabella_Gruppi_Web (
    Cd_Gruppo int NULL DEFAULT 0,
    Gruppo nvarchar(255) NULL
)
GO
CREATE TABLE Tabella_Magazzini (
    ID int IDENTITY(1,1) NOT NULL
)
GO
CREATE TABLE Tabella_Motivi (
    Cd_Motivo int NULL DEFAULT 0,
    Descrizione nvarchar(4000) NULL,
    Tipo int NULL DEFAULT 0
)
GO
CREATE TABLE Tabella_PrefissiCell (
    Prefisso nvarchar(255) NULL
)
GO
CREATE TABLE Testate_Preventivi (
    Codice_Cliente nvarchar(255) NULL,
    Codice_Consulente nvarchar(255) NULL,
    Confermato int NULL DEFAULT 0,
    Data_Confermato datetime NULL,
    Data_Fine datetime NULL,
    Data_Reg datetime NULL,
    ID_Preventivo int NULL DEFAULT 0
)
GO
CREATE TABLE wCab_Settimana (
    GiornoSet nvarchar(255) NULL,
    ID int IDENTITY(1,1)
)
GO
CREATE TABLE WO_Scadenzario (
    Codice_Cliente nvarchar(255) NULL,
    Codice_Personale nvarchar(255) NULL,
    Data_Scadenza datetime NULL,
    Descrizione nvarchar(4000) NULL
)
GO
CREATE TABLE WO_Sedute (
    Cd_Piano int NULL DEFAULT 0,
    Cd_Seduta int NULL DEFAULT 0,
    Descrizione nvarchar(4000) NULL,
    NRiga int NULL DEFAULT 0
)
GO
CREATE TABLE wTmp_Bigliettazione_Carrello_SQL (
    Data_Validita datetime NULL,
    Fascia_Ingresso int NULL DEFAULT 0,
    IDk int NULL DEFAULT 0,
    Tipo int NULL DEFAULT 0,
    Codice_Area nvarchar(255) NULL
)
GO
CREATE TABLE Agenda_Struttura (
    Cd_SubStruttura int NULL DEFAULT 0,
    Data_Prenotazione datetime NULL,
    DaOre datetime NULL,
    AOre datetime NULL,
    Codice2 nvarchar(255) NULL,
    Descrizione nvarchar(4000) NULL,
    ID int IDENTITY(1,1),
    ID_PivotPrenotazione int NULL DEFAULT 0,
    IDProv int NULL DEFAULT 0,
    Manuale int NULL DEFAULT 0,
    No_Verifica int NULL DEFAULT 0,
    Sostituto int NULL DEFAULT 0,
    Codice_Sostituto nvarchar(255) NULL,
    Tipologia int NULL DEFAULT 0,
    Codice_Centro nvarchar(255) NULL
)
GO
CREATE TABLE Agenda_Macchinario (
    Codice_Macchinario nvarchar(255) NULL,
    Data_Prenotazione datetime NULL,
    DaOre datetime NULL,
    AOre datetime NULL,
    Codice2 nvarchar(255) NULL,
    Descrizione nvarchar(4000) NULL,
    ID int IDENTITY(1,1),
    ID_PivotPrenotazione int NULL DEFAULT 0,
    IDProv int NULL DEFAULT 0,
    Manuale int NULL DEFAULT 0,
    No_Verifica int NULL DEFAULT 0,
    Sostituto int NULL DEFAULT 0,
    Codice_Sostituto nvarchar(255) NULL,
    Tipologia int NULL DEFAULT 0,
    Codice_Centro nvarchar(255) NULL
)
GO
CREATE TABLE Distinte_Abbonamenti (
    Codice_Padre nvarchar(255) NULL,
    Codice_Figlio nvarchar(255) NULL
)
GO
CREATE TABLE Distinte_Pacchetti (
    Codice_Padre nvarchar(255) NULL,
    Codice_Figlio nvarchar(255) NULL
)
GO
CREATE TABLE Distinte_Articoli (
    Codice_Padre nvarchar(255) NULL,
    Codice_Figlio nvarchar(255) NULL
)
GO
CREATE TABLE PF_Campagne (
    ID int IDENTITY(1,1) NOT NULL,
    Data_Inizio datetime NULL,
    Data_Fine datetime NULL
)
GO
CREATE TABLE PF_Catalogo_Premi (
    ID_PF_Campagna int NULL DEFAULT 0,
    IDK int NULL DEFAULT 0,
    Premio nvarchar(255) NULL,
    DesPremio nvarchar(255) NULL,
    Punti int NULL DEFAULT 0,
    Immagine nvarchar(255) NULL,
    Attivo int NULL DEFAULT 0
)
GO
CREATE TABLE PF_Punti_Acquisti (
    ID_PF_Campagna int NULL DEFAULT 0,
    Punti int NULL DEFAULT 0,
    Cd_TipoImp int NULL DEFAULT 0,
    Codice nvarchar(255) NULL,
    CodiceTipo nvarchar(255) NULL,
    Modalita int NULL DEFAULT 0,
    IDk int NULL DEFAULT 0,
    MinGiorniAnticipo nvarchar(255) NULL,
    DataVal_Inizio datetime NULL,
    DataVal_Fine datetime NULL,
    DataUtente datetime NULL,
    Da_Ora datetime NULL,
    A_Ora datetime NULL,
    Da_Data datetime NULL,
    A_Data datetime NULL,
    Importo float NULL DEFAULT 0,
    Presenze int NULL DEFAULT 0,
    Limite_Punti_PF float NULL DEFAULT 0,
    GiorniPerVendita nvarchar(255) NULL,
    MaxImportoVendita float NULL DEFAULT 0,
    Cd_Mese int NULL DEFAULT 0,
    Cd_Settimana int NULL DEFAULT 0
)
GO
CREATE TABLE PF_Punti_DataFissa (
    ID_PF_Campagna int NULL DEFAULT 0,
    Punti int NULL DEFAULT 0,
    Cd_TipoImp int NULL DEFAULT 0,
    Codice nvarchar(255) NULL,
    CodiceTipo nvarchar(255) NULL,
    Modalita int NULL DEFAULT 0,
    IDk int NULL DEFAULT 0,
    MinGiorniAnticipo nvarchar(255) NULL,
    DataVal_Inizio datetime NULL,
    DataVal_Fine datetime NULL,
    DataUtente datetime NULL,
    Da_Ora datetime NULL,
    A_Ora datetime NULL,
    Da_Data datetime NULL,
    A_Data datetime NULL,
    Importo float NULL DEFAULT 0,
    Presenze int NULL DEFAULT 0,
    Limite_Punti_PF float NULL DEFAULT 0,
    GiorniPerVendita nvarchar(255) NULL,
    MaxImportoVendita float NULL DEFAULT 0,
    Cd_Mese int NULL DEFAULT 0,
    Cd_Settimana int NULL DEFAULT 0
)
GO
CREATE TABLE PF_Punti_Importi (
    ID_PF_Campagna int NULL DEFAULT 0,
    Punti int NULL DEFAULT 0,
    Cd_TipoImp int NULL DEFAULT 0,
    Codice nvarchar(255) NULL,
    CodiceTipo nvarchar(255) NULL,
    Modalita int NULL DEFAULT 0,
    IDk int NULL DEFAULT 0,
    MinGiorniAnticipo nvarchar(255) NULL,
    DataVal_Inizio datetime NULL,
    DataVal_Fine datetime NULL,
    DataUtente datetime NULL,
    Da_Ora datetime NULL,
    A_Ora datetime NULL,
    Da_Data datetime NULL,
    A_Data datetime NULL,
    Importo float NULL DEFAULT 0,
    Presenze int NULL DEFAULT 0,
    Limite_Punti_PF float NULL DEFAULT 0,
    GiorniPerVendita nvarchar(255) NULL,
    MaxImportoVendita float NULL DEFAULT 0,
    Cd_Mese int NULL DEFAULT 0,
    Cd_Settimana int NULL DEFAULT 0
)
GO
CREATE TABLE PF_Punti_Presenze (
    ID_PF_Campagna int NULL DEFAULT 0,
    Punti int NULL DEFAULT 0,
    Cd_TipoImp int NULL DEFAULT 0,
    Codice nvarchar(255) NULL,
    CodiceTipo nvarchar(255) NULL,
    Modalita int NULL DEFAULT 0,
    IDk int NULL DEFAULT 0,
    MinGiorniAnticipo nvarchar(255) NULL,
    DataVal_Inizio datetime NULL,
    DataVal_Fine datetime NULL,
    DataUtente datetime NULL,
    Da_Ora datetime NULL,
    A_Ora datetime NULL,
    Da_Data datetime NULL,
    A_Data datetime NULL,
    Importo float NULL DEFAULT 0,
    Presenze int NULL DEFAULT 0,
    Limite_Punti_PF float NULL DEFAULT 0,
    GiorniPerVendita nvarchar(255) NULL,
    MaxImportoVendita float NULL DEFAULT 0,
    Cd_Mese int NULL DEFAULT 0,
    Cd_Settimana int NULL DEFAULT 0
)
GO
CREATE TABLE PF_Punti_Segnalazione (
    ID_PF_Campagna int NULL DEFAULT 0,
    Punti int NULL DEFAULT 0,
    Cd_TipoImp int NULL DEFAULT 0,
    Codice nvarchar(255) NULL,
    CodiceTipo nvarchar(255) NULL,
    Modalita int NULL DEFAULT 0,
    IDk int NULL DEFAULT 0,
    MinGiorniAnticipo nvarchar(255) NULL,
    DataVal_Inizio datetime NULL,
    DataVal_Fine datetime NULL,
    DataUtente datetime NULL,
    Da_Ora datetime NULL,
    A_Ora datetime NULL,
    Da_Data datetime NULL,
    A_Data datetime NULL,
    Importo float NULL DEFAULT 0,
    Presenze int NULL DEFAULT 0,
    Limite_Punti_PF float NULL DEFAULT 0,
    GiorniPerVendita nvarchar(255) NULL,
    MaxImportoVendita float NULL DEFAULT 0,
    Cd_Mese int NULL DEFAULT 0,
    Cd_Settimana int NULL DEFAULT 0
)
GO
CREATE TABLE PF_Punti_Settimana (
    ID_PF_Campagna int NULL DEFAULT 0,
    Punti int NULL DEFAULT 0,
    Cd_TipoImp int NULL DEFAULT 0,
    Codice nvarchar(255) NULL,
    CodiceTipo nvarchar(255) NULL,
    Modalita int NULL DEFAULT 0,
    IDk int NULL DEFAULT 0,
    MinGiorniAnticipo nvarchar(255) NULL,
    DataVal_Inizio datetime NULL,
    DataVal_Fine datetime NULL,
    DataUtente datetime NULL,
    Da_Ora datetime NULL,
    A_Ora datetime NULL,
    Da_Data datetime NULL,
    A_Data datetime NULL,
    Importo float NULL DEFAULT 0,
    Presenze int NULL DEFAULT 0,
    Limite_Punti_PF float NULL DEFAULT 0,
    GiorniPerVendita nvarchar(255) NULL,
    MaxImportoVendita float NULL DEFAULT 0,
    Cd_Mese int NULL DEFAULT 0,
    Cd_Settimana int NULL DEFAULT 0
)
GO
CREATE TABLE PF_Resoconto_Punti (
    ID_PF_Campagna int NULL DEFAULT 0,
    Codice_Cliente nvarchar(255) NULL,
    Codice_Cliente2 nvarchar(255) NULL,
    Cd_TipoImp int NULL DEFAULT 0,
    ID_Iscrizione int NULL DEFAULT 0,
    ID_Presenza int NULL DEFAULT 0,
    ID_Vendita int NULL DEFAULT 0,
    Manuale int NULL DEFAULT 0,
    Punti int NULL DEFAULT 0,
    Codice_Operatore nvarchar(255) NULL
)
GO
CREATE TABLE Anagrafica_Convenzioni (
    ID_Conv int NULL DEFAULT 0,
    Descrizione nvarchar(4000) NULL,
    Data_Inizio datetime NULL,
    Data_Fine datetime NULL
)
GO
CREATE TABLE Convenzioni_Righe (
    ID int IDENTITY(1,1) NOT NULL,
    ID_Conv int NULL DEFAULT 0,
    Tipologia int NULL DEFAULT 0,
    Codice nvarchar(255) NULL,
    ID_Scadenza int NULL DEFAULT 0,
    Sconto float NULL DEFAULT 0,
    Importo_Sconto float NULL DEFAULT 0
)
GO
CREATE VIEW wTmp_Abbonati_Oggi AS SELECT * FROM wTmp_Abbonati_Oggi_SQL
GO
CREATE VIEW wTmp_Analisi_Iscrizioni_Cambi AS SELECT * FROM wTmp_Analisi_Iscrizioni_Cambi_SQL
GO
CREATE VIEW wTmp_Analisi_Iscrizioni_Rinnovi AS SELECT * FROM wTmp_Analisi_Iscrizioni_Rinnovi_SQL
GO
CREATE VIEW wTmp_Analisi_Iscrizioni AS SELECT * FROM wTmp_Analisi_Iscrizioni_SQL
GO
CREATE VIEW wTmp_AzioniGiornaliere AS SELECT * FROM wTmp_AzioniGiornaliere_SQL
GO
CREATE VIEW wTmp_Booking AS SELECT * FROM wTmp_Booking_SQL
GO
CREATE VIEW wTmp_FatturatoIncassato AS SELECT * FROM wTmp_FatturatoIncassato_SQL
GO
CREATE VIEW wTmp_Presenze AS SELECT * FROM wTmp_Presenze_SQL
GO
CREATE VIEW wTmp_Sospesi_Oggi AS SELECT * FROM wTmp_Sospesi_Oggi_SQL
GO
CREATE VIEW wTmp_Storico_Archivi1 AS SELECT * FROM wTmp_Storico_Archivi1_SQL
GO
CREATE VIEW Q_Transazioni AS SELECT Cd_Transazione, Codice_Cliente, Data_Transazione, SUM(Importo) AS TotaleEff FROM Gestione_Vendite GROUP BY Cd_Transazione, Codice_Cliente, Data_Transazione
GO
CREATE VIEW Q_Attivita_Aree AS SELECT Codice_Struttura AS Attivita, Codice_Area FROM Anagrafica_Strutture UNION SELECT Codice_Corso AS Attivita, Codice_Area FROM Anagrafica_Corsi UNION SELECT Codice_Servizio AS Attivita, Codice_Area FROM Anagrafica_Servizi
GO
CREATE VIEW QA_Attivi AS SELECT DISTINCT Codice_Cliente FROM Iscrizioni_Strutture WHERE Scaduta=0
GO
CREATE FUNCTION dbo.Des_Vendita(@Cd_Transazione int) RETURNS nvarchar(4000) AS BEGIN RETURN (SELECT TOP 1 ISNULL(DesVendita, Descrizione) FROM Gestione_Vendite WHERE Cd_Transazione=@Cd_Transazione ORDER BY ID) END
GO
CREATE FUNCTION dbo.Implosione_Gruppi_Abbonamenti(@op int, @Codice nvarchar(255)) RETURNS nvarchar(255) AS BEGIN RETURN ISNULL((SELECT TOP 1 Codice_Padre FROM Distinte_Abbonamenti WHERE Codice_Figlio=@Codice AND Codice_Padre IN (SELECT Codice FROM Tabella_Gruppi)), @Codice) END
GO
CREATE FUNCTION dbo.Implosione_Gruppi_Pacchetti(@op int, @Codice nvarchar(255)) RETURNS nvarchar(255) AS BEGIN RETURN ISNULL((SELECT TOP 1 Codice_Padre FROM Distinte_Pacchetti WHERE Codice_Figlio=@Codice AND Codice_Padre IN (SELECT Codice FROM Tabella_Gruppi)), @Codice) END
GO
