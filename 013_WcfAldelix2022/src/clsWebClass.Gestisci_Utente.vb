Imports System.Data.SqlClient
Imports System.Web.HttpUtility
Imports MailKit
Imports System.Net.Mail
Imports MimeKit

Partial Public Class clsWebClass

    ''' <summary>
    ''' Dispatches on op and builds one XML string under GESTACC. "1" returns the customer's
    ''' profile, "2" saves address and phone data and logs a requested email change, "4" lists past
    ''' purchases, "5" changes the password after checking the current one, and "6" lists valid
    ''' tickets grouped by sale code. "3" and any other value add nothing. Each branch appends to
    ''' MieRighe, and the Finally block adds ESITO and ERRMSG, so the caller gets a closed document
    ''' whether or not an exception occurred.
    ''' </summary>
    Public Function Gestisci_Utente(ByRef op As String, ByRef Codice_Cliente As String, ByRef Cognome As String, ByRef Nome As String, ByRef Indirizzo As String, ByRef Citta As String, ByRef Provincia As String, ByRef Cap As String, ByRef EMail As String, ByRef Cellulare As String, ByRef Cliente_User As String, ByRef Cliente_Pwd As String, ByRef ID As String, ByRef Email_new As String, ByRef Pwd_new As String) As String
        Dim MieRighe As String

        Dim Cod_Citta As Object, Note As Object

        Dim ID_Web As Object

        Dim strSQL As String
        Dim rsLocal As SqlDataReader

        Dim CodiceVendita As String
        Dim DatiCliente As String

        Dim SQL_RS2 As SqlDataReader

        Dim CodOgg As String

        Dim CurrData As Date

        Dim NomeFunzione As String = "Gestisci_Utente"

        ' A new session identifier is stored on each call; here it is written only to debug
        ' output.
        ID_Sessione = Genera_Random()
        Debug.Print(" ID_Sessione=" & ID_Sessione)

        ' Today has no time part. Op "2" stores it as the registration date, and op "6" uses it as
        ' the earliest accepted Data_Inizio, so tickets starting today are still listed.
        CurrData = Today


        MieRighe = "<GESTACC>"
        Try

            ' The shared connection is opened only when it is not already open, and the Finally
            ' block closes it, so each call leaves it closed.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' Status is reset on each call. Branches set TuttoOK to 0 on a business failure, and
            ' the Catch does so on an exception.
            TuttoOK = 1
            MsgErrore = Nothing


            Select Case op

                Case "1" ' Richiedi dati utente
                    ' The LEFT JOIN keeps customers whose Codice_Citta has no match in
                    ' Anagrafica_Citta; CITTA then comes from a null Descrizione.
                    strSQL = "SELECT TOP 1 Anagrafica_Clienti.Codice_Cliente, Anagrafica_Clienti.Cognome, Anagrafica_Clienti.Nome, Anagrafica_Clienti.Indirizzo, Anagrafica_Citta.Descrizione, Anagrafica_Clienti.Provincia, Anagrafica_Clienti.Cap, Anagrafica_Clienti.EMail," &
                        " Anagrafica_Clienti.Cellulare, Anagrafica_Clienti.Codice_Fisc, Anagrafica_Clienti.Cliente_User " &
                        " FROM Anagrafica_Clienti" &
                        " LEFT JOIN Anagrafica_Citta ON Anagrafica_Clienti.Codice_Citta=Anagrafica_Citta.Codice_Citta " &
                        " WHERE Anagrafica_Clienti.Codice_Cliente=" & CChrQ(Codice_Cliente)
                    rsLocal = GetReaderFromSQL(strSQL, Nothing, 30)
                    If rsLocal.HasRows Then
                        Do While rsLocal.Read
                            MieRighe = MieRighe & "<NOME><![CDATA[" & StringaZeroSeNullo(rsLocal("Nome")) & "]]></NOME>"
                            MieRighe = MieRighe & "<COGNOME><![CDATA[" & StringaZeroSeNullo(rsLocal("Cognome")) & "]]></COGNOME>"
                            MieRighe = MieRighe & "<INDIRIZZO><![CDATA[" & StringaZeroSeNullo(rsLocal("Indirizzo")) & "]]></INDIRIZZO>"
                            MieRighe = MieRighe & "<CITTA><![CDATA[" & StringaZeroSeNullo(rsLocal("Descrizione")) & "]]></CITTA>"
                            MieRighe = MieRighe & "<PROVINCIA><![CDATA[" & StringaZeroSeNullo(rsLocal("Provincia")) & "]]></PROVINCIA>"
                            MieRighe = MieRighe & "<CAP><![CDATA[" & StringaZeroSeNullo(rsLocal("Cap")) & "]]></CAP>"
                            MieRighe = MieRighe & "<CELLULARE><![CDATA[" & StringaZeroSeNullo(rsLocal("Cellulare")) & "]]></CELLULARE>"
                            MieRighe = MieRighe & "<EMAIL><![CDATA[" & StringaZeroSeNullo(rsLocal("EMail")) & "]]></EMAIL>"
                            MieRighe = MieRighe & "<CODFISC><![CDATA[" & StringaZeroSeNullo(rsLocal("Codice_Fisc")) & "]]></CODFISC>"
                            MieRighe = MieRighe & "<USER><![CDATA[" & StringaZeroSeNullo(rsLocal("Cliente_User")) & "]]></USER>"
                            ' Only the first row is used: TOP 1 already limits the result, and
                            ' Exit Do stops after it.
                            Exit Do
                        Loop
                    Else
                        ' An unknown customer still gets every element, empty, so the reply keeps
                        ' the same shape, but ESITO becomes 0 with a message.
                        MieRighe = MieRighe & "<NOME></NOME>"
                        MieRighe = MieRighe & "<COGNOME></COGNOME>"
                        MieRighe = MieRighe & "<INDIRIZZO></INDIRIZZO>"
                        MieRighe = MieRighe & "<CITTA></CITTA>"
                        MieRighe = MieRighe & "<PROVINCIA></PROVINCIA>"
                        MieRighe = MieRighe & "<CAP></CAP>"
                        MieRighe = MieRighe & "<CELLULARE></CELLULARE>"
                        MieRighe = MieRighe & "<EMAIL></EMAIL>"
                        MieRighe = MieRighe & "<CODFISC></CODFISC>"
                        MieRighe = MieRighe & "<USER></USER>"
                        MsgErrore = "Attenzione! Utente non registrato."
                        TuttoOK = 0
                    End If
                    rsLocal.Close()

                Case "2" ' Salva le modifiche all'Anagrafica del singolo cliente
                    ' The typed city is matched on its exact description. A match gives its code
                    ' and no note. No match leaves the code as Nothing and keeps the typed text in
                    ' Note, so it is stored as a note instead. When Citta is empty, neither
                    ' variable is assigned here.
                    If Not Nullo_Vuoto(Citta) Then
                        strSQL = "SELECT TOP 1 Codice_Citta " &
                            " FROM Anagrafica_Citta " &
                            " WHERE Descrizione=" & CChrQ(Citta)
                        rsLocal = GetReaderFromSQL(strSQL, Nothing, 30)
                        If rsLocal.HasRows Then
                            Do While rsLocal.Read
                                Cod_Citta = rsLocal("Codice_Citta")
                                Note = Nothing
                                Exit Do
                            Loop
                        Else
                            Cod_Citta = Nothing
                            Note = " Città indicata: '" & Citta & "'"
                        End If
                        rsLocal.Close()
                    End If
                    ' The customer row is updated by Codice_Cliente. Names and the stored EMail
                    ' are not part of this statement.
                    strSQL = "UPDATE Anagrafica_Clienti " &
                        " SET Indirizzo=" & CChrQ(Indirizzo) &
                        ", Codice_Citta=" & CChrQ(Cod_Citta) &
                        ", Provincia=" & CChrQ(Provincia) &
                        ", Cap=" & CChrQ(Cap) &
                        ", Cellulare=" & CChrQ(Cellulare)
                    If Not Nullo_Vuoto(Note) Then
                        ' The note is appended to the existing notes, and ISNULL starts from an
                        ' empty string when [Note] is null. Example: null notes and Citta "Xyz"
                        ' give " Città indicata: 'Xyz'".
                        strSQL = strSQL & ", [Note]=ISNULL([Note], '')+" & CChrQ(Note)
                    End If
                    strSQL = strSQL & " WHERE Codice_Cliente=" & CChrQ(Codice_Cliente)
                    RunCommandFromSQL(strSQL, Nothing, 30)

                    ' A new email is not written to the customer. Instead, a Registrazioni_Web row
                    ' with TipoOp 2, today's date and a random ID_Web records the request, and the
                    ' reply echoes the address with ATTIVAZ 1. Without a new email, both elements
                    ' come back empty.
                    If Not Nullo_Vuoto(Email_new) Then
                        ID_Web = Genera_Random()
                        strSQL = "INSERT INTO Registrazioni_Web (Codice_Cliente, EMail, Data_Registrazione, TipoOp, ID_Web) " &
                             " VALUES (" & CChrQ(Codice_Cliente) & ", " & CChrQ(Email_new) & "," & Data_SqlQ(CurrData) & ", 2, " & Num_SqlQ(ID_Web) & ")"
                        RunCommandFromSQL(strSQL, Nothing, 30)
                        MieRighe = MieRighe & "<EMAIL><![CDATA[" & StringaZeroSeNullo(Email_new) & "]]></EMAIL>"
                        MieRighe = MieRighe & "<ATTIVAZ>1</ATTIVAZ>"
                    Else
                        MieRighe = MieRighe & "<EMAIL></EMAIL>"
                        MieRighe = MieRighe & "<ATTIVAZ></ATTIVAZ>"
                    End If

                ' Op "3" has no body and returns only ESITO 1.
                Case "3"

                Case "4" ' Richiedi Storico Biglietti
                    ' Tickets and bar items are merged, each limited to rows with a non-empty
                    ' Codice_Vendita. A positive amount is reduced by Sconto percent before
                    ' conversion: Importo 50 with Sconto 10 gives 50-(50/100.00*10)=45, and the
                    ' 100.00 keeps the division decimal. Otherwise the _MC amount is used. UNION
                    ' drops identical rows, Qta is always 1, and the final ORDER BY sorts the
                    ' whole union newest first.
                    strSQL = "SELECT Gestione_Biglietti.ID, Gestione_Biglietti.Data_Acquisto, ISNULL(Anagrafica_Aree.Descrizi, 'GENERICA') AS DesArea, Anagrafica_Biglietti.Descrizione, 1 AS Qta," &
                        " CASE WHEN Gestione_Biglietti.Importo>0 THEN dbo.Conversione_Euro_Dett(Gestione_Biglietti.Importo-(Gestione_Biglietti.Importo/100.00*Gestione_Biglietti.Sconto)) ELSE Gestione_Biglietti.Importo_MC END AS Importo," &
                        " Gestione_Biglietti.Notes " &
                        " FROM Gestione_Biglietti" &
                        " INNER JOIN Anagrafica_Biglietti ON Gestione_Biglietti.Codice_Biglietto=Anagrafica_Biglietti.Codice_Biglietto" &
                        " INNER JOIN Anagrafica_Strutture ON Anagrafica_Biglietti.Codice_Struttura=Anagrafica_Strutture.Codice_Struttura" &
                        " LEFT JOIN Anagrafica_Aree ON Anagrafica_Strutture.Codice_Area=Anagrafica_Aree.Codice_Area " &
                        " WHERE Gestione_Biglietti.Codice_Cliente=" & CChrQ(Codice_Cliente) &
                        " AND (Gestione_Biglietti.Codice_Vendita Is Not Null AND Gestione_Biglietti.Codice_Vendita<>'') " &
                        " UNION " &
                        "SELECT Gestione_Bar.ID, Gestione_Bar.Data_Acquisto, ISNULL(Anagrafica_Aree.Descrizi, 'GENERICA') AS DesArea, Anagrafica_Articoli.Descrizione, 1 AS Qta," &
                        " CASE WHEN Gestione_Bar.Totale>0 THEN dbo.Conversione_Euro_Dett(Gestione_Bar.Totale-(Gestione_Bar.Totale/100.00*Gestione_Bar.Sconto)) ELSE Gestione_Bar.Totale_MC END AS Importo," &
                        " Null AS Notes " &
                        " FROM Gestione_Bar" &
                        " INNER JOIN Anagrafica_Articoli ON Gestione_Bar.Codice_Articolo=Anagrafica_Articoli.Codice_Articolo" &
                        " LEFT JOIN Anagrafica_Aree ON Anagrafica_Articoli.Codice_Area=Anagrafica_Aree.Codice_Area " &
                        " WHERE Gestione_Bar.Codice_Cliente=" & CChrQ(Codice_Cliente) &
                        " AND (Gestione_Bar.Codice_Vendita Is Not Null AND Gestione_Bar.Codice_Vendita<>'') " &
                        " ORDER BY Data_Acquisto DESC"
                    rsLocal = GetReaderFromSQL(strSQL, Nothing, 30)
                    If rsLocal.HasRows Then
                        Do While rsLocal.Read
                            MieRighe = MieRighe & "<VENDITA>"
                            ' Data_Acquisto goes through StringaZeroSeNullo with no explicit date
                            ' format, unlike the amount below.
                            MieRighe = MieRighe & "<DATA><![CDATA[" & StringaZeroSeNullo(rsLocal("Data_Acquisto")) & "]]></DATA>"
                            MieRighe = MieRighe & "<AREA><![CDATA[" & StringaZeroSeNullo(rsLocal("DesArea")) & "]]></AREA>"
                            MieRighe = MieRighe & "<DESVENDITA><![CDATA[" & StringaZeroSeNullo(rsLocal("Descrizione")) & "]]></DESVENDITA>"
                            ' The amount gets two decimals with grouping, so 1234.5 becomes
                            ' "1,234.50", with separators taken from the current culture.
                            MieRighe = MieRighe & "<IMPORTO>" & Format(rsLocal("Importo"), "#,##0.00") & "</IMPORTO>"
                            MieRighe = MieRighe & "<NOTEVENDITA><![CDATA[" & StringaZeroSeNullo(rsLocal("Notes")) & "]]></NOTEVENDITA>"
                            MieRighe = MieRighe & "</VENDITA>"
                        Loop
                    End If
                    rsLocal.Close()

                Case "5" ' Control Password
                    ' The password is changed only if a row has both the given code and the
                    ' current password. A wrong password gives ESITO 0 and no update.
                    strSQL = "SELECT TOP 1 Codice_Cliente " &
                        " FROM Anagrafica_Clienti " &
                        " WHERE Codice_Cliente=" & CChrQ(Codice_Cliente) &
                        " AND Cliente_Pwd=" & CChrQ(Cliente_Pwd)
                    rsLocal = GetReaderFromSQL(strSQL, Nothing, 30)
                    If Not rsLocal.HasRows Then
                        MsgErrore = "Attenzione! Password non riconosciuta."
                        TuttoOK = 0
                    End If
                    ' The reader is closed before the UPDATE runs on the same connection.
                    rsLocal.Close()

                    If TuttoOK = 1 Then
                        strSQL = "UPDATE Anagrafica_Clienti " &
                            " SET Cliente_Pwd=" & CChrQ(Pwd_new) &
                            " WHERE Codice_Cliente=" & CChrQ(Codice_Cliente)
                        RunCommandFromSQL(strSQL, Nothing, 30)
                    End If

                Case "6" ' Richiedi i biglietti nominali e gli altri codici validi
                    ' DISTINCT applies to the whole selected row, so one sale code with two start
                    ' dates yields two VENDITA elements. Only non-expired tickets with a sale code
                    ' and a start date from today on are taken, in start order.
                    strSQL = "SELECT DISTINCT Gestione_Biglietti.Codice_Vendita, Gestione_Biglietti.Data_Inizio, Anagrafica_Clienti.Cognome, Anagrafica_Clienti.Nome, Anagrafica_Clienti.Codice_Bis " &
                        " FROM Gestione_Biglietti" &
                        " INNER JOIN Anagrafica_Clienti ON Gestione_Biglietti.Codice_Cliente=Anagrafica_Clienti.Codice_Cliente " &
                        " WHERE Gestione_Biglietti.Codice_Cliente=" & CChrQ(Codice_Cliente) &
                        " AND Gestione_Biglietti.Scaduta=0" &
                        " AND (Gestione_Biglietti.Codice_Vendita Is Not Null AND Gestione_Biglietti.Codice_Vendita<>'') " &
                        " AND Gestione_Biglietti.Data_Inizio>=" & Data_SqlQ(CurrData) &
                        " ORDER BY Gestione_Biglietti.Data_Inizio"
                    rsLocal = GetReaderFromSQL(strSQL, Nothing, 30)
                    If rsLocal.HasRows Then
                        Do While rsLocal.Read
                            CodiceVendita = rsLocal("Codice_Vendita")
                            DatiCliente = rsLocal("Cognome") + " " + rsLocal("Nome")

                            MieRighe = MieRighe & "<VENDITA>"
                            MieRighe = MieRighe & "<CODCLIENTE><![CDATA[" & StringaZeroSeNullo(Codice_Cliente) & "]]></CODCLIENTE>"
                            MieRighe = MieRighe & "<DATICLIENTE><![CDATA[" & StringaZeroSeNullo(DatiCliente) & "]]></DATICLIENTE>"
                            MieRighe = MieRighe & "<CODVENDITA><![CDATA[" & StringaZeroSeNullo(CodiceVendita) & "]]></CODVENDITA>"

                            ' For each sale, Tipo 1 rows are the tickets of that sale. Tipo 2 rows
                            ' are rented articles: Log_Noleggi_Articoli entries with Tipo_Op 0,
                            ' linked through PN_Movimenti of Tipologia 5 to bar rows of the same
                            ' customer and sale. Tickets come first, each type ordered by
                            ' description. The Tipo 2 part has no area and uses Data_Op as its
                            ' date.
                            strSQL = "SELECT 1 AS Tipo, Gestione_Biglietti.ID, Gestione_Biglietti.Codice_Biglietto AS Codice, Gestione_Biglietti.Data_Inizio," &
                                " ISNULL(Anagrafica_Aree.Descrizi, 'GENERICA') AS DesArea, Anagrafica_Biglietti.Descrizione," &
                                " CASE WHEN Gestione_Biglietti.Importo>0 THEN dbo.Conversione_Euro_Dett(Gestione_Biglietti.Importo-(Gestione_Biglietti.Importo/100.00*Gestione_Biglietti.Sconto)) ELSE Gestione_Biglietti.Importo_MC END AS Importo," &
                                " Gestione_Biglietti.Notes " &
                                " FROM Gestione_Biglietti" &
                                " INNER JOIN Anagrafica_Biglietti ON Gestione_Biglietti.Codice_Biglietto=Anagrafica_Biglietti.Codice_Biglietto" &
                                " INNER JOIN Anagrafica_Strutture ON Anagrafica_Biglietti.Codice_Struttura=Anagrafica_Strutture.Codice_Struttura" &
                                " LEFT JOIN Anagrafica_Aree ON Anagrafica_Strutture.Codice_Area=Anagrafica_Aree.Codice_Area " &
                                " WHERE Gestione_Biglietti.Codice_Cliente=" & CChrQ(Codice_Cliente) &
                                " AND Gestione_Biglietti.Codice_Vendita=" & CChrQ(CodiceVendita) &
                                " UNION " &
                                "SELECT 2 AS Tipo, Log_Noleggi_Articoli.ID, Log_Noleggi_Articoli.Codice_Articolo AS Codice, Log_Noleggi_Articoli.Data_Op AS Data_Inizio, Null AS DesArea, Anagrafica_Articoli.Descrizione," &
                                " CASE WHEN Gestione_Bar.Totale>0 THEN dbo.Conversione_Euro_Dett(Gestione_Bar.Totale-(Gestione_Bar.Totale/100.00*Gestione_Bar.Sconto)) ELSE Gestione_Bar.Totale_MC END AS Importo," &
                                " Gestione_Bar.Notes " &
                                " FROM Log_Noleggi_Articoli" &
                                " INNER JOIN PN_Movimenti ON Log_Noleggi_Articoli.IDRif=PN_Movimenti.ID" &
                                " INNER JOIN Gestione_Bar ON PN_Movimenti.CodiceN=Gestione_Bar.ID" &
                                " INNER JOIN Anagrafica_Articoli ON Gestione_Bar.Codice_Articolo=Anagrafica_Articoli.Codice_Articolo " &
                                " WHERE Log_Noleggi_Articoli.Tipo_Op=0 AND PN_Movimenti.Codice_Cliente=" & CChrQ(Codice_Cliente) &
                                " AND PN_Movimenti.Tipologia=5 AND Gestione_Bar.Codice_Cliente=" & CChrQ(Codice_Cliente) &
                                " AND Gestione_Bar.Codice_Vendita=" & CChrQ(CodiceVendita) &
                                " ORDER BY Tipo, Descrizione"
                            ' This reader is opened while rsLocal is still positioned on the
                            ' current sale. It is closed before the outer loop reads the next
                            ' sale.
                            SQL_RS2 = GetReaderFromSQL(strSQL, Nothing, 30)
                            If SQL_RS2.HasRows Then
                                Do While SQL_RS2.Read
                                    ' Ticket codes join the customer code and the row ID, so "C01"
                                    ' and ID 57 give "C0157". Article rows use the article code
                                    ' unchanged.
                                    Select Case SQL_RS2("Tipo")
                                        Case 1
                                            CodOgg = Codice_Cliente + CStr(SQL_RS2("ID"))
                                        Case 2
                                            CodOgg = SQL_RS2("Codice")
                                    End Select

                                    MieRighe = MieRighe & "<OGGETTO>"
                                    MieRighe = MieRighe & "<TIPO>" & BW_CStr(SQL_RS2("Tipo")) & "</TIPO>"
                                    MieRighe = MieRighe & "<CODICE><![CDATA[" & StringaZeroSeNullo(CodOgg) & "]]></CODICE>"
                                    MieRighe = MieRighe & "<DESCODICE><![CDATA[" & StringaZeroSeNullo(SQL_RS2("Descrizione")) & "]]></DESCODICE>"
                                    MieRighe = MieRighe & "<DATAVAL><![CDATA[" & StringaZeroSeNullo(SQL_RS2("Data_Inizio")) & "]]></DATAVAL>"
                                    MieRighe = MieRighe & "<AREA><![CDATA[" & StringaZeroSeNullo(SQL_RS2("DesArea")) & "]]></AREA>"
                                    MieRighe = MieRighe & "<IMPORTO>" & Format(SQL_RS2("Importo"), "#,##0.00") & "</IMPORTO>"
                                    MieRighe = MieRighe & "<NOTECODICE><![CDATA[" & StringaZeroSeNullo(SQL_RS2("Notes")) & "]]></NOTECODICE>"
                                    MieRighe = MieRighe & "</OGGETTO>"
                                Loop
                            End If
                            SQL_RS2.Close()

                            MieRighe = MieRighe & "</VENDITA>"
                        Loop
                    End If
                    rsLocal.Close()
            End Select

        Catch excLinq As Exception

            ' Fragments appended before the failure stay in MieRighe. The reply can therefore hold
            ' partial data followed by ESITO 0 and the exception message, which is also logged.
            TuttoOK = 0
            MsgErrore = excLinq.Message.ToString()
            Dim strErrore As String = "Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore
            WriteLog(strErrore)

        Finally

            ' This runs in every case and closes the document with the status and message.
            MieRighe = MieRighe & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            MieRighe = MieRighe & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"

            MieRighe = MieRighe & "</GESTACC>"

            Gestisci_Utente = MieRighe

            rsLocal = Nothing
            SQL_RS2 = Nothing

            ' Closing here means the next call reopens the connection from strConnection.
            If cnGlob.State = ConnectionState.Open Then
                cnGlob.Close()
            End If

        End Try

    End Function

End Class
