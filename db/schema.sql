-- The product database (one for every part), in its plainest working form: the tables, views, functions and procedures
-- that the parts' jobs use, with the columns they use. Work tables follow the product's convention: rows go into
-- wTmp_X_SQL and are read, updated and deleted through the view wTmp_X.

CREATE TABLE Impostazioni_Funzionamento (
    EMail_Nome_Mittente nvarchar(100), EMail_Indirizzo_Mittente nvarchar(100), SMTP_Server nvarchar(100),
    SMTP_User nvarchar(100), SMTP_Pwd nvarchar(100), SMTP_Port int DEFAULT 0, SMTP_SSL int DEFAULT 0
)
GO
CREATE TABLE Anagrafica_Clienti (
    Codice_Cliente nvarchar(20), Email_CC nvarchar(100)
)
GO
CREATE TABLE wTmp_Mailing_SQL (
    Codice_Cliente nvarchar(20), Cognome nvarchar(50), Nome nvarchar(50), Email nvarchar(100), Email_CC nvarchar(100),
    Oggetto_Messaggio nvarchar(200), Testo_Messaggio nvarchar(max), Conferma int DEFAULT 0, Formato_Messaggio int DEFAULT 1,
    DesAppuntamento nvarchar(200), DesAbbonamento nvarchar(200), Cliente_Pwd nvarchar(50), Cliente_User nvarchar(50), Voucher nvarchar(50),
    Data_Scadenza1 datetime, Data_Scadenza2 datetime, Data_Scadenza3 datetime, Data_Scadenza4 datetime,
    Data_Scadenza5 datetime, Data_Scadenza6 datetime, Data_Scadenza7 datetime, Data_Scadenza8 datetime,
    Codice_Coupon nvarchar(50), Scadenza_Coupon datetime, Note_Coupon nvarchar(200), Nome_Coupon nvarchar(100),
    Codice_GCard nvarchar(50), Scadenza_GCard datetime, Nome_GCard nvarchar(100), Importo_GCard numeric(18, 2), Importo numeric(18, 2)
)
GO
CREATE VIEW wTmp_Mailing AS SELECT * FROM wTmp_Mailing_SQL
GO
CREATE TABLE wTmp_ClientiEta_SQL (Codice nvarchar(20))
GO
CREATE VIEW wTmp_ClientiEta AS SELECT * FROM wTmp_ClientiEta_SQL
GO
