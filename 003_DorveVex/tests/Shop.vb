' A club database with DorveVex's settings pointed at the stand-ins, its sales and instalments, the runs of
' DorveVex.exe and what the billing stand-ins were sent.
Public Module Shop

    ''' <summary>Today's date as a SQL literal.</summary>
    Public Function Today() As String
        Return "'" & Date.Today.ToString("yyyy-MM-dd") & "'"
    End Function

    ''' <summary>A fresh database: settings (ServicePay and SmallPay on the stand-ins, mail through the SMTP stand-in),
    ''' operator OP1, letterhead 1 (merchant = the database name), payment types, customer CL1 and VAT codes.</summary>
    Public Function NewShop(Optional servicePay As Boolean = True) As String
        Dim db = NewDb("dorvevex")
        Seed(db,
            "INSERT INTO Impostazioni_Funzionamento (APIKey_ServicePay, Merchant_ServicePay, SecretKey_ServicePay, URL_ServicePay, URL_SmallPay, ID_SmallPay, Merchant_SmallPay, Dominio_SmallPay, Cd_Iva, Obbligo_Doc_Associati, Codice_Operatore_Incassi, Codice_Cliente_Fittizio, Codice_Centro, EMail_Tipo, EMail_Nome_Mittente, EMail_Indirizzo_Mittente, SMTP_Server, SMTP_Port, SMTP_SSL, Cd_Modello_Invio_Doc, Multi_Cassa) " &
            "VALUES (" & If(servicePay, "'KEY-1', 'MERCH', '0123456789abcdef', 'http://127.0.0.1:18000/servicepay/'", "NULL, NULL, NULL, NULL") &
            ", 'http://127.0.0.1:18000/smallpay/', 'UNIQUE-1', 'SPM-1', '" & db & "', '22', 0, 'OP1', 'FITT', 'C1', 1, 'Palestra Test', 'palestra@example.it', '127.0.0.1', 2525, 0, 1, 0)",
            "INSERT INTO Anagrafica_Operatori (Codice_Operatore, Nome, Cognome) VALUES ('OP1', 'Mario', 'Bianchi')",
            "INSERT INTO Anagrafica_Intestazioni_FA (Cd_Intestazione, Descrizione, Merchant_ServicePay, Gestione_Fatture, Gestione_Ricevute, Bollo_SuRic, Bollo_SuFat, Bollo_Importo, Bollo_ImportoRif, Bollo_Des) VALUES (1, 'Palestra Srl', '" & db & "', 0, 2, -1, -1, 2, 77.47, 'Imposta di bollo')",
            "INSERT INTO Tabella_Pagamento (Cd_Pagamento, Pagamento, Tipo_Integrazione, Servizio_SmallPay) VALUES (1, 'Contanti', 0, NULL)",
            "INSERT INTO Tabella_Pagamento (Cd_Pagamento, Pagamento, Tipo_Integrazione, Servizio_SmallPay) VALUES (2, 'Carta ServicePay', 2, NULL)",
            "INSERT INTO Tabella_Pagamento (Cd_Pagamento, Pagamento, Tipo_Integrazione, Servizio_SmallPay) VALUES (4, 'Rate SmallPay', 4, 'SVC-1')",
            "INSERT INTO Tabella_Pagamento (Cd_Pagamento, Pagamento, Tipo_Integrazione, Servizio_SmallPay) VALUES (5, 'SEPA ServicePay', 5, NULL)",
            "INSERT INTO Anagrafica_Clienti (Codice_Cliente, Cognome, Nome, EMail, Codice_Fisc, Invio_Doc) VALUES ('CL1', 'Rossi', 'Anna', '" & db & "@example.it', 'RSSNNA90A41A944X', 1)",
            "INSERT INTO Tabella_Iva (Cd_Iva, Aliquota, Descrizi) VALUES ('22', 22, 'Iva 22%')",
            "INSERT INTO Tabella_Iva (Cd_Iva, Aliquota, Descrizi, Natura_FE) VALUES ('E10', 0, 'Esente art. 10', 'N4')",
            "INSERT INTO Tabella_Modelli_SMS (Cd_Modello_SMS, DesModello_SMS, Oggetto_Messaggio) VALUES (1, 'In allegato il documento del suo pagamento.', 'Documento')")
        Return db
    End Function

    Public Sub Seed(db As String, ParamArray sql() As String)
        For Each s In sql
            Exec(db, s)
        Next
    End Sub

    ''' <summary>Sale Cd_Transazione 101 of CL1 (one line, 600.00, VAT 22) with its instalments (payment type, amount,
    ''' due date as yyyy-MM-dd).</summary>
    Public Sub Sale(db As String, cd As Integer, tipo As Integer, ParamArray rate() As String)
        Seed(db, "INSERT INTO Gestione_Vendite (Cd_Transazione, Codice_Cliente, Data_Transazione, DesVendita, Cd_Intestazione, Codice_Centro, Codice, Tipologia, Importo, Cd_Iva) " &
                 "VALUES (" & cd & ", 'CL1', '2026-01-10', 'Abbonamento annuale', 1, 'C1', '7', 4, 600, '22')")
        For Each r In rate
            Dim p = r.Split(" "c)
            Seed(db, "INSERT INTO Gestione_Pagamenti (Cd_Transazione, Codice_Cliente, Tipo_Scadenza, Costo_Pagamento, Scadenza_Pagamento, Scadenza_Pagamento_Orig) " &
                     "VALUES (" & cd & ", 'CL1', " & tipo & ", " & p(0) & ", '" & p(1) & "', '" & p(1) & "')")
        Next
    End Sub

    ''' <summary>Runs DorveVex.exe against the database with the given operation arguments and returns its exit code.</summary>
    Public Function DorveVex(db As String, args As String) As Integer
        Return Run(Exe("003_DorveVex", "DorveVex"), "127.0.0.1,14330 " & db & " " & args)
    End Function

    ''' <summary>What the billing stand-in keeps (servicepay or smallpay).</summary>
    Public Function Billing(name As String) As Dictionary(Of String, Object)
        Return New JavaScriptSerializer().Deserialize(Of Dictionary(Of String, Object))(File.ReadAllText(Path.Combine(RunDir("services"), name & ".json")))
    End Function

    Public Function RemoteSale(saleId As Object) As Dictionary(Of String, Object)
        Return Billing("servicepay")("sales")(CStr(saleId))
    End Function

    Public Function RemotePlan(db As String, cd As Integer) As Dictionary(Of String, Object)
        Return Billing("smallpay")("plans")(db & "/" & cd)
    End Function

    ''' <summary>A test's own call on a billing stand-in, e.g. to mark an instalment paid.</summary>
    Public Function Post(url As String, json As String) As String
        Using wc As New WebClient()
            wc.Headers(HttpRequestHeader.ContentType) = "application/json"
            Return wc.UploadString("http://127.0.0.1:18000/" & url, json)
        End Using
    End Function

    ''' <summary>The rows of a query as text: fields joined by "|", rows by ";", numbers as 245.9.</summary>
    Public Function Rows(db As String, sql As String) As String
        Dim t = Table(db, sql)
        Return String.Join(";", t.Rows.Cast(Of Data.DataRow).Select(Function(r) String.Join("|", r.ItemArray.Select(Function(v) If(TypeOf v Is Decimal OrElse TypeOf v Is Double, CDec(v).ToString("0.##", Globalization.CultureInfo.InvariantCulture), Convert.ToString(v))))))
    End Function

    ''' <summary>The mails the SMTP stand-in kept for an address.</summary>
    Public Function MailsTo(address As String) As String()
        Dim dir = RunDir("mail")
        If Not Directory.Exists(dir) Then Return New String() {}
        Return Directory.GetFiles(dir, "*.eml").Select(Function(f) File.ReadAllText(f)).Where(Function(t) t.Contains(address)).ToArray()
    End Function

    ''' <summary>The text of the PDF a mail carries under the file name given. The report stand-in's PDFs hold Flate
    ''' streams whose Tj strings are glyph ids; the font's ToUnicode map gives each its character.</summary>
    Public Function AttachedPdfText(mail As String, name As String) As String
        Dim latin = Encoding.GetEncoding(28591)
        Dim pdf = latin.GetString(Convert.FromBase64String(Regex.Match(mail, "filename=" & name & "\r?\n\r?\n([\w+/=\r\n]+)").Groups(1).Value))
        Dim text = String.Concat(Regex.Matches(pdf, "stream\r?\n(.*?)endstream", RegexOptions.Singleline).Cast(Of Match).Select(Function(m)
            Using r As New StreamReader(New DeflateStream(New MemoryStream(latin.GetBytes(m.Groups(1).Value), 2, m.Groups(1).Length - 2), CompressionMode.Decompress), latin)
                Return r.ReadToEnd()
            End Using
        End Function))
        Dim glyphs = Regex.Matches(text, "<([0-9A-F]{4})><\1><([0-9A-F]{4})>").Cast(Of Match).ToDictionary(Function(m) m.Groups(1).Value, Function(m) ChrW(Convert.ToInt32(m.Groups(2).Value, 16)))
        Dim line = Function(t As Match) String.Concat(Regex.Matches(Regex.Replace(t.Groups(1).Value, "\s", ""), "....").Cast(Of Match).Select(Function(g) glyphs(g.Value)))
        Return String.Join(vbLf, Regex.Matches(text, "<([0-9A-F\s]+)>\s*Tj").Cast(Of Match).Select(line))
    End Function

End Module
