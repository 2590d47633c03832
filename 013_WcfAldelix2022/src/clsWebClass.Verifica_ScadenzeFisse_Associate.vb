Imports System.ServiceModel.Channels
Imports MailKit
Imports MimeKit
Imports System.Web.Script.Serialization
Imports System.ServiceModel.Web
Imports System.Web
Imports System.Data.SqlClient

Partial Public Class clsWebClass
    ''' <summary>
    ''' Finds the fixed-term fees (ScadenzeFisse) linked to this Tipologia and Codice that the
    ''' client does not yet hold past Datarif. For each one it works out start and end dates and the
    ''' price, and when op is 1 it writes the rows to AnagraficaC_Clienti, together with member
    ''' numbers, operator log rows and free rows for the client's family nucleus. It returns a
    ''' message listing the fees that carry a cost, or Nothing when none do or an error occurs; none
    ''' of the ByRef parameters is reassigned here.
    ''' </summary>
    Private Function Verifica_ScadenzeFisse_Associate _
                (ByRef op, ByRef Cliente, ByRef Tipologia, ByRef Codice, ByRef Datarif, ByRef Codice_Centro)
        Dim rs As SqlDataReader
        Dim rs1 As SqlDataReader
        Dim EsitoCreaNotaA
        Dim oggi, adesso
        Dim recag As String
        Dim importo_riga
        Dim importo_scadenza
        Dim Tipo_Scadenza
        Dim ID_Scadenza
        Dim Validita_Nucleo
        Dim nome_cliente
        Dim Scadenza As String
        Dim Costo_Certificato
        Dim applica_sconto_soci
        Dim proseguo
        Dim DataScadenza
        Dim DataScadFissa
        Dim Limite_Scadenza_Fissa
        Dim Durata_Scadenza
        Dim Unita_Misura_Durata_Scadenza
        Dim ContestoRag
        Dim Prog_Soci
        Dim UnaTantum
        Dim Cd_Intestazione
        Dim Cd_Intestaz
        Dim Cd_Iva
        Dim fissa
        Dim Data_Scad_Fissa
        Dim ultimoID
        Dim modaliSconto
        Dim sconto
        Dim SconteraPrezzo
        Dim NoteSconto
        Dim percentuale_sconto
        Dim nome_nucleo
        Dim codice_cliente
        Dim Tipo_Certificato
        Dim UnaTantumSoci
        Dim myProgressivo
        Dim msgRitorno As String
        Dim nome_routine As String
        nome_routine = "Verifica_ScadenzeFisse_Associate"
        Try
            ' ConnectionState value 1 is Open, so the shared cnGlob connection is opened only when
            ' it is not already open; this method leaves it open when it returns.
            If cnGlob.State <> 1 Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If
            ' TuttoOK is the class-wide success flag that Finally reads again; it is set to 1 here
            ' and only the Catch block sets it to 0.
            TuttoOK = 1
            ' oggi and adesso are fixed once, so every row written during this call carries the
            ' same registration date and log time.
            oggi = Format(Today, "dd/MM/yyyy")
            adesso = Format(Now, "HH:mm")
            ' recag stays 0 until a fee with a non-zero price is met, and it decides whether the
            ' caller gets the message or Nothing.
            recag = 0
            msgRitorno = "ATTENZIONE!: i servizi selezionati richiedono il pagamento delle seguenti quote che verranno inserite nel carrello vendite: " & vbCrLf

            Dim sqlStr As String
            ' Only Cognome and Nome are read, to fill Dati_Cliente in the operator log; the other
            ' selected columns are unused.
            sqlStr = "SELECT TOP 1 Cognome, Nome, Email, ID_Conv  FROM Anagrafica_Clienti " &
            " WHERE Codice_Cliente=" & CChrQ(Cliente)
            rs = GetReaderFromSQL(sqlStr, Nothing, 30)
            If rs.HasRows Then
                Do While rs.Read
                    nome_cliente = rs("Cognome") + " " + rs("Nome")
                    Exit Do
                Loop
            End If
            rs.Close()

            ' Selects the fees associated with this Tipologia and Codice, leaving out any
            ' ID_Scadenza the client already holds with an expiry after Datarif, so a fee still
            ' running is not added again; client rows with ID_Scadenza 0 or below never exclude
            ' anything.
            sqlStr = "SELECT Tipo_Scadenza, ID_Scadenza " &
            " FROM Gestione_ScadenzeFisse_Associa " &
            " WHERE Tipologia=" & Num_SqlQ(Tipologia) &
            " AND Codice=" & CChrQ(Codice) &
            " AND ID_Scadenza Not In " &
            " (SELECT ID_Scadenza FROM AnagraficaC_Clienti WHERE Codice_Cliente=" & CChrQ(Cliente) &
            " AND Data_Scadenza>" & Data_SqlQ(Datarif) &
            " AND ID_Scadenza>0)"
            rs = GetReaderFromSQL(sqlStr, Nothing, 30)
            If rs.HasRows Then
                Do While rs.Read
                    Tipo_Scadenza = rs("Tipo_Scadenza")
                    ID_Scadenza = rs("ID_Scadenza")
                    sqlStr = "SELECT TOP 1 Validita_Nucleo, UnaTantum, Prog_Soci  FROM Tabella_ScadenzeFisse " &
                    " WHERE Tipo_Scadenza=" & Tipo_Scadenza
                    rs1 = GetReaderFromSQL(sqlStr, Nothing, 30)
                    If rs1.HasRows Then
                        Do While rs1.Read
                            Validita_Nucleo = rs1("Validita_Nucleo")
                            ' A stored 0 becomes Nothing, so that 0 is not used as a nucleus code
                            ' in the family step further down.
                            If Validita_Nucleo = 0 Then
                                Validita_Nucleo = Nothing
                            End If
                            Prog_Soci = rs1("Prog_Soci")
                            UnaTantum = rs1("UnaTantum")
                            Exit Do
                        Loop
                    End If
                    rs1.Close()

                    ' Reads the standard duration, price, VAT code, unit of duration and optional
                    ' fixed expiry day and limit for this fee; only the first matching row is
                    ' used.
                    sqlStr = "SELECT TOP 1 Tipo_Scadenza, Scadenza, Durata_Std, Importo, " &
                    "Cd_Iva, Scadenza_Fissa, Limite_Scadenza_Fissa, UM_Durata " &
                    " FROM ScadenzeFisse_Dettaglio " &
                    " WHERE Tipo_Scadenza=" & Tipo_Scadenza &
                    " AND ID_Scadenza=" & ID_Scadenza
                    rs1 = GetReaderFromSQL(sqlStr, Nothing, 30)

                    If rs1.HasRows Then
                        Do While rs1.Read
                            Scadenza = rs1("Scadenza")
                            Durata_Scadenza = rs1("Durata_Std")
                            Costo_Certificato = rs1("Importo")
                            Tipo_Certificato = rs1("Tipo_Scadenza")
                            Cd_Iva = rs1("Cd_Iva")
                            DataScadFissa = rs1("Scadenza_Fissa")
                            Limite_Scadenza_Fissa = rs1("Limite_Scadenza_Fissa")
                            Unita_Misura_Durata_Scadenza = rs1("UM_Durata")
                            Exit Do
                        Loop
                    End If
                    rs1.Close()
                    ' Datarif is the start of the new coverage (saved as Data_Rinnovo) and the
                    ' base of every date calculation below.
                    ContestoRag = Datarif

                    ' UM_Durata 1 counts Durata_Std in months and ends the day before the same day
                    ' of the month, so a start on the 15th with 12 months ends on the 14th twelve
                    ' months later. UM_Durata 2 counts days inclusively, so 30 days from the 1st
                    ' end on the 30th.
                    Select Case Unita_Misura_Durata_Scadenza
                        Case 1
                            DataScadenza = DateAdd("d", -1, DateAdd("m", Durata_Scadenza, ContestoRag))
                        Case 2
                            DataScadenza = DateAdd("d", (Durata_Scadenza - 1), ContestoRag)
                    End Select

                    ' A duration of 0 months would end the day before the start, so the end date
                    ' is clamped so it never falls before the start.
                    If CDate(ContestoRag) > CDate(DataScadenza) Then
                        DataScadenza = ContestoRag
                    End If
                    ' A fixed expiry sets a day and month at which the fee ends, whatever its
                    ' duration. Its year is the start year when the start falls on or before that
                    ' day, and the next year otherwise.
                    If Not Nullo_Vuoto(DataScadFissa) Then
                        If (CDate(ContestoRag) <= CDate(Format(DataScadFissa, "dd/MM") & "/" & Year(ContestoRag))) Then
                            fissa = Year(ContestoRag)
                        Else
                            fissa = Year(ContestoRag) + 1
                        End If

                        ' The optional limit day moves the fixed expiry to next year when the
                        ' start falls after it. With fixed 31/08 and limit 30/06, a start in May
                        ' uses 31/08 of the same year, while a start in July uses 31/08 of the
                        ' following year.
                        If Not Nullo_Vuoto(Limite_Scadenza_Fissa) Then
                            If CDate(ContestoRag) > CDate(Format(Limite_Scadenza_Fissa, "dd/MM") & "/" & Year(ContestoRag)) Then
                                fissa = Year(ContestoRag) + 1
                            End If
                        End If

                        Data_Scad_Fissa = CDate(Format(DataScadFissa, "dd/MM") & "/" & fissa)

                        ' The fixed date can only shorten the coverage. A 12-month fee started in
                        ' May is cut to 31/08 of that year, while a 1-month fee keeps its own end.
                        If CDate(DataScadenza) > CDate(Data_Scad_Fissa) Then
                            DataScadenza = Data_Scad_Fissa
                        End If
                    End If

                    ' A fee with price 0 is written as paid (-1) and done (1) and is not listed in
                    ' the message. A priced fee is written as unpaid and not done, and sets recag.
                    If Costo_Certificato = 0 Then
                        applica_sconto_soci = -1
                        proseguo = 1
                    Else
                        applica_sconto_soci = 0
                        proseguo = 0
                    End If


                    ' The billing header comes from the row configured for this fee type and ID,
                    ' falling back to the header flagged as default.
                    Cd_Intestaz = DLookUpQ("Cd_Intestazione", "Gestione_Ragioni_Sociali", "Tipologia=" & Tipo_Scadenza & " And ID_Scadenza=" & ID_Scadenza)
                    If Nullo_Vuoto(Cd_Intestaz) Then
                        Cd_Intestaz = DLookUpQ("Cd_Intestazione", "Anagrafica_Intestazioni_FA", "[Default]<>0")
                    End If

                    If applica_sconto_soci = 0 Then
                        recag = 1
                        msgRitorno = msgRitorno & " - " & Scadenza & " importo € " & Format(Costo_Certificato, "###0.00") & vbCrLf
                    End If
                    ' Rows are written only when op is 1; with any other value the loop only
                    ' builds the message of priced fees.
                    If op = 1 Then
                        sconto = 0

                        ' A web promotion for this client and fee changes the price written to the
                        ' row. With Importo_Sconto 0, Sconto is a percentage: a price of 50 with
                        ' Sconto 10 gives 50 - 0.5*10 = 45. Otherwise Importo_Sconto is subtracted
                        ' directly: 50 with 5 gives 45. Without a promotion the full price is used
                        ' and sconto stays 0.
                        sqlStr = "SELECT Sconto, Importo_Sconto, Notes " &
                        " FROM wTmp_PromoWeb_SQL " &
                        " WHERE Tipologia In (10,11,12,15,16,17) AND Modalita=2 AND Codice_Cliente=" & CChrQ(Cliente) &
                        " AND ID_Scadenza=" & Num_SqlQ(ID_Scadenza)
                        rs1 = GetReaderFromSQL(sqlStr, Nothing, 30)
                        If rs1.HasRows Then
                            Do While rs1.Read
                                modaliSconto = 2
                                sconto = rs1("Sconto")
                                importo_scadenza = rs1("Importo_Sconto")
                                NoteSconto = rs1("Notes")
                                If importo_scadenza = 0 Then
                                    SconteraPrezzo = Costo_Certificato - ((Costo_Certificato / 100) * sconto)
                                    importo_riga = Conversione_Euro_Dett(SconteraPrezzo)
                                Else
                                    SconteraPrezzo = Costo_Certificato - importo_scadenza
                                    importo_riga = Conversione_Euro_Dett(SconteraPrezzo)
                                End If
                                Exit Do
                            Loop
                        Else
                            importo_riga = Costo_Certificato
                        End If
                        rs1.Close()

                        ' The client's own row: Pagato takes applica_sconto_soci, Fatto takes
                        ' proseguo, Costo_Certificato takes the possibly discounted importo_riga,
                        ' and Web_Pren is set to 1 with operator 'WEB'.
                        sqlStr = "INSERT INTO AnagraficaC_Clienti " &
                        "(Codice_Cliente,Tipo_Certificato,ID_Scadenza,Data_Rinnovo,Data_Scadenza,Costo_Certificato," &
                        "Pagato,Data_Pagamento,Data_Reg,Codice_Operatore,Fatto,UnaTantum,Codice_Nucleo,Numero_Tessera," &
                        "Cd_Intestazione,ID_Disciplina,Agonista,Sconto,Web_Pren,Codice_Centro) " &
                        " VALUES (" & CChrQ(Cliente) & "," & Tipo_Scadenza & "," &
                        Num_SqlQ(ID_Scadenza) & "," & Data_SqlQ(ContestoRag) & "," &
                        Data_SqlQ(DataScadenza) & "," & Num_SqlQ(importo_riga) & "," &
                        Num_SqlQ(applica_sconto_soci) & ",Null,"
                        sqlStr = sqlStr & Data_SqlQ(oggi) & ",'WEB',"
                        sqlStr = sqlStr & Num_SqlQ(proseguo) & "," & Num_SqlQ(UnaTantum) & "," &
                        CChrQ(Validita_Nucleo) & ",Null," &
                        Num_SqlQ(Cd_Intestaz) & ",Null,0," & Num_SqlQ(sconto) & ",1," &
                        CChrQ(Codice_Centro) &
                        ")"
                        RunCommandFromSQL(sqlStr, Nothing, 30)
                        ' For fee types with member numbering, a client who has no number yet for
                        ' this type gets the current highest Progressivo of the type plus 1, for
                        ' example 42 when the highest is 41.
                        If Prog_Soci <> 0 Then
                            If DCountQ("*", "Gestione_ProgSoci", "Tipo_Scadenza=" & Tipo_Scadenza &
                            " And Codice_Cliente=" & CChrQ(Cliente), 0) = 0 Then
                                myProgressivo = ZeroSeNullo(DMaxQ("Progressivo", "Gestione_ProgSoci", "Tipo_Scadenza=" & Tipo_Scadenza)) + 1
                                sqlStr = "INSERT INTO Gestione_ProgSoci " &
                                "(Codice_Cliente, Tipo_Scadenza, Data_Reg, Progressivo, Codice_Operatore) " &
                                " VALUES (" & CChrQ(Cliente) & ", " & Tipo_Scadenza & ", " & Data_SqlQ(oggi) &
                                ", " & Num_SqlQ(myProgressivo) & ", 'WEB')"
                                RunCommandFromSQL(sqlStr, Nothing, 30)
                            End If
                        End If
                        ' Every fee written for the client adds one Log_Operatore entry, with Op 4
                        ' and the fee description.
                        sqlStr = "INSERT INTO Log_Operatore " &
                        "(Codice_Operatore, Dati_Operatore, Codice_Cliente, Dati_Cliente, Op, Descrizi, Data_Log, Ora_Log) " &
                        " VALUES ('WEB', 'SERVER WEB', " & CChrQ(Cliente) & ", " & CChrQ(nome_cliente) &
                        ", 4, " & CChrQ(Scadenza) & ", " & Data_SqlQ(oggi) & ", " & Ora_SqlQ(adesso) & ")"
                        RunCommandFromSQL(sqlStr, Nothing, 30)
                        'Fine Inserimento Log Operatore

                        'Gestione Nuclei Familiari
                        If Not Nullo_Vuoto(Validita_Nucleo) Then
                            ' This is read after the client's row has been inserted, so that row
                            ' is among those counted. The highest ID found is stored in
                            ' IDRif_Nucleo of each family row.
                            ultimoID = DMaxQ("ID", "AnagraficaC_Clienti", "Codice_Cliente=" & CChrQ(Cliente))

                            sqlStr = "SELECT Clienti_NucleiFamiliari.Codice_Cliente, Anagrafica_Clienti.Cognome, " &
                            "Anagrafica_Clienti.Nome " &
                            " FROM Clienti_NucleiFamiliari " &
                            "INNER JOIN Anagrafica_Clienti ON Clienti_NucleiFamiliari.Codice_Cliente=Anagrafica_Clienti.Codice_Cliente " &
                            " WHERE Clienti_NucleiFamiliari.Codice_Nucleo=" & CChrQ(Validita_Nucleo) &
                            " AND Clienti_NucleiFamiliari.Codice_Cliente<>" & CChrQ(Cliente)
                            rs1 = GetReaderFromSQL(sqlStr, Nothing, 30)

                            If rs1.HasRows Then
                                Do While rs1.Read
                                    codice_cliente = rs1("Codice_Cliente")
                                    nome_cliente = rs1("Cognome") + " " + rs1("Nome")
                                    ' A member who already holds a row of this fee type expiring
                                    ' on or after the start date is skipped. The others get a row
                                    ' with cost 0, marked paid and done, with the same start and
                                    ' end dates as the client.
                                    If DCountQ("*", "AnagraficaC_Clienti", "Tipo_Certificato=" & Tipo_Scadenza & " And " &
                                    "Codice_Cliente=" & CChrQ(codice_cliente) & " And Data_Scadenza>=" & Data_SqlQ(ContestoRag), 0) = 0 Then

                                        sqlStr = "INSERT INTO AnagraficaC_Clienti " &
                                        "(Codice_Cliente,Tipo_Certificato,ID_Scadenza,Data_Rinnovo,Data_Scadenza,Costo_Certificato," &
                                        "Pagato,Data_Pagamento,Data_Reg,Codice_Operatore,Fatto,UnaTantum,IDRif_Nucleo," &
                                        "Codice_Nucleo,Cd_Intestazione,Web_Pren,Codice_Centro) "
                                        sqlStr = sqlStr & "VALUES (" & CChrQ(codice_cliente) & "," & Tipo_Scadenza & "," &
                                        Num_SqlQ(ID_Scadenza) & "," & Data_SqlQ(ContestoRag) & "," &
                                        Data_SqlQ(DataScadenza) & ",0,-1,Null," & Data_SqlQ(oggi) & ",'WEB',1," & Num_SqlQ(UnaTantum) &
                                        "," & Num_SqlQ(ultimoID) & "," & CChrQ(Validita_Nucleo) & "," &
                                        Num_SqlQ(Cd_Intestaz) & ",1," &
                                        CChrQ(Codice_Centro) &
                                        ")"
                                        RunCommandFromSQL(sqlStr, Nothing, 30)

                                        ' Family members are numbered by the same rule as the
                                        ' client, each checked separately.
                                        If Prog_Soci <> 0 Then
                                            If DCountQ("*", "Gestione_ProgSoci", "Tipo_Scadenza=" & Tipo_Scadenza &
                                            " And Codice_Cliente=" & CChrQ(codice_cliente), 0) = 0 Then
                                                myProgressivo = ZeroSeNullo(DMaxQ("Progressivo", "Gestione_ProgSoci", "Tipo_Scadenza=" & Tipo_Scadenza)) + 1
                                                sqlStr = "INSERT INTO Gestione_ProgSoci " &
                                                "(Codice_Cliente, Tipo_Scadenza, Data_Reg, Progressivo, Codice_Operatore) " &
                                                " VALUES (" & CChrQ(codice_cliente) & ", " & Tipo_Scadenza & ", " & Data_SqlQ(oggi) &
                                                ", " & Num_SqlQ(myProgressivo) & ", 'WEB')"
                                                RunCommandFromSQL(sqlStr, Nothing, 30)
                                            End If
                                        End If
                                        sqlStr = "INSERT INTO Log_Operatore " &
                                        "(Codice_Operatore, Dati_Operatore, Codice_Cliente, Dati_Cliente, Op, Descrizi, Data_Log, Ora_Log) " &
                                        " VALUES ('WEB', 'SERVER WEB', " & CChrQ(codice_cliente) & ", " & CChrQ(nome_cliente) &
                                        ", 4, " & CChrQ(Scadenza) & ", " & Data_SqlQ(oggi) & ", " & Ora_SqlQ(adesso) & ")"
                                        RunCommandFromSQL(sqlStr, Nothing, 30)
                                    End If
                                Loop
                            End If
                            rs1.Close()
                        End If
                    End If
                Loop
            End If
            rs.Close()
            ' The result set here is set again in Finally, which decides the final value: Nothing
            ' when no priced fee was found or an error was caught, and the message otherwise.
            If recag = 0 Then
                Verifica_ScadenzeFisse_Associate = Nothing
            Else
                Verifica_ScadenzeFisse_Associate = msgRitorno
            End If
        Catch ex As Exception
            ' An error stops the processing of the remaining fees. Rows already written stay in
            ' place, and the error is only logged.
            TuttoOK = 0
            Verifica_ScadenzeFisse_Associate = Nothing
            MsgErrore = ex.Message.ToString
            WriteLog("Funzione: " & nome_routine & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
        Finally
            If recag = 0 Or TuttoOK = 0 Then
                Verifica_ScadenzeFisse_Associate = Nothing
            Else
                Verifica_ScadenzeFisse_Associate = msgRitorno
            End If
            ' Closes any reader left open by an error and releases both references.
            If rs IsNot Nothing AndAlso Not rs.IsClosed Then rs.Close()
            If rs1 IsNot Nothing AndAlso Not rs1.IsClosed Then rs1.Close()
            rs = Nothing
            rs1 = Nothing
        End Try
    End Function
End Class
