Partial Public Class clsWebClass

    Public Function Rinnovo_ScadenzeFisse(ByRef Cliente As String, ByRef TipoS As String, ByRef TipoID As String, ByRef Datarif As String) As String
        Dim NomeFunzione As String = "Rinnovo_ScadenzeFisse"
        Dim strSQL As String
        Dim oReader As SqlClient.SqlDataReader
        Dim oReader1 As SqlClient.SqlDataReader
        Dim Tp_Certif, CodIva, ScadFissa, LimiteScadFissa
        Dim UnaTantum, Data_Rinnovo, Data_Scadenza, Ora_Reg As Object
        Dim Prog_Lotto As Object
        Dim iIDNucleo As Object
        Dim sNomeCli As String
        Dim CodIntestazione As Object
        Dim Sconto As Object
        Dim FlagUnaTantum As Object
        Dim Codice_Tessera As Object
        Dim cClienteNucleo As Object
        Dim cDescr As Object
        Dim cMoltiplicatore, cUM As Object
        Dim MDaA As Object
        Dim DScad As Object
        Dim Anno_Rifer As Object
        Dim sMsg As String
        Try
            ' TuttoOK starts at 1 and only the Catch block lowers it to 0, so ESITO reports
            ' whether any step threw.
            TuttoOK = 1
            ' cnGlob is shared by the class and Finally closes it on every call, so it is reopened
            ' here before the first query.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If
            ' Today's date and time are captured once as text. The start-date test, Data_Reg and
            ' every log entry (client and family members) therefore carry the same values.
            Dim cOggi As Object = Format(Today, "dd/MM/yyyy")
            Dim cOraReg As Object = Format(Now, "HH:mm")
            sMsg = Nothing
            ' The client's surname and name are used only for Dati_Cliente in the log. An unknown
            ' code leaves sNomeCli unset and the renewal still goes ahead.
            strSQL = "SELECT TOP 1 Cognome, Nome, Email, ID_Conv  FROM Anagrafica_Clienti  WHERE Codice_Cliente=" & CChrQ(Cliente)
            oReader = GetReaderFromSQL(strSQL, Nothing, 30)
            If oReader.HasRows Then
                Do While oReader.Read
                    sNomeCli = oReader.Item("Cognome") + " " + oReader.Item("Nome")
                    Exit Do
                Loop
            End If
            oReader.Close()
            ' TipoID 0 reads the settings of the deadline type itself. Any other value reads the
            ' matching detail row, with its own duration, amount and fixed-date settings. If no
            ' row matches, every value below stays unset.
            If CInt(TipoID) = 0 Then
                strSQL = "SELECT TOP 1 Tipo_Scadenza, Scadenza, Durata_Std, Importo, Cd_Iva, Scadenza_Fissa, Limite_Scadenza_Fissa, UM_Durata " &
                        " FROM Tabella_ScadenzeFisse " &
                        " WHERE Tipo_Scadenza=" & Num_SqlQ(TipoS)
            Else
                strSQL = "SELECT TOP 1 Tipo_Scadenza, Scadenza, Durata_Std, Importo, Cd_Iva, Scadenza_Fissa, Limite_Scadenza_Fissa, UM_Durata " &
                        " FROM ScadenzeFisse_Dettaglio " &
                        " WHERE Tipo_Scadenza=" & Num_SqlQ(TipoS) & " AND ID_Scadenza=" & Num_SqlQ(TipoID)
            End If
            oReader = GetReaderFromSQL(strSQL, Nothing, 30)
            If oReader.HasRows Then
                Do While oReader.Read
                    ' The names differ from the content: Data_Rinnovo receives the standard
                    ' duration (Durata_Std) and Data_Scadenza the amount (Importo), and the rest
                    ' of the method uses them in those roles. Tp_Certif is the description shown
                    ' in the message and the log.
                    Tp_Certif = oReader.Item("Scadenza")
                    Data_Rinnovo = oReader.Item("Durata_Std")
                    Data_Scadenza = oReader.Item("Importo")
                    CodIva = oReader.Item("Cd_Iva")
                    ScadFissa = oReader.Item("Scadenza_Fissa")
                    LimiteScadFissa = oReader.Item("Limite_Scadenza_Fissa")
                    cUM = oReader.Item("UM_Durata")
                    Exit Do
                Loop
            End If
            oReader.Close()
            ' These three flags always come from the generic type row, even when a detail row
            ' supplied the duration and amount above. The type code is bound as parameter @p0
            ' instead of being concatenated.
            oReader = ParamSQL(0, "SELECT TOP 1 Validita_Nucleo, UnaTantum, Prog_Soci FROM Tabella_ScadenzeFisse WHERE Tipo_Scadenza=@p0", ZeroSeNullo(TipoS))
            Do While oReader.Read
                Codice_Tessera = oReader.Item("Validita_Nucleo")
                ' A Validita_Nucleo of 0 clears Codice_Tessera, which makes the family step at the
                ' end skip entirely.
                If Codice_Tessera = 0 Then Codice_Tessera = Nothing
                FlagUnaTantum = oReader.Item("UnaTantum")
                Prog_Lotto = oReader.Item("Prog_Soci")
                Exit Do
            Loop
            oReader.Close()
            ' The new period starts today when the reference date is already past, otherwise the
            ' day after it. With today 15/03, a Datarif of 10/03 starts on 15/03. A Datarif of
            ' 15/03 starts on 16/03, because equal dates are not "less than".
            If CDate(Datarif) < CDate(cOggi) Then
                MDaA = cOggi
            Else
                MDaA = DateAdd("d", 1, Datarif)
            End If
            ' UM_Durata picks the unit, and both units count the start day as day one. Months (1):
            ' start 15/03/2024 with 12 gives 15/03/2025 minus one day, so 14/03/2025. Days (2):
            ' start 01/04 with 30 gives 01/04 plus 29 days, so 30/04. Any other unit leaves DScad
            ' unset.
            Select Case cUM
                Case 1 '.......MESI
                    DScad = DateAdd("d", -1, DateAdd("m", CDbl(Data_Rinnovo), MDaA))
                Case 2
                    DScad = DateAdd("d", CDbl(Data_Rinnovo - 1), MDaA)
            End Select
            ' Only the day and month of Scadenza_Fissa matter. Anno_Rifer is the year of the cap:
            ' the start year when the start falls on or before that day and month, otherwise the
            ' next year.
            If Not Nullo_Vuoto(ScadFissa) Then
                If CDate(MDaA) <= Format(ScadFissa, "dd/MM") & "/" & Year(CDate(MDaA)) Then
                    Anno_Rifer = Year(CDate(MDaA))
                Else
                    Anno_Rifer = Year(CDate(MDaA)) + 1
                End If
                ' A limit date moves the cap to the next year once the start is past it. With
                ' fixed 31/08 and limit 30/06, a start of 15/07/2024 would otherwise be capped at
                ' 31/08/2024; the limit makes it 31/08/2025.
                If Not Nullo_Vuoto(LimiteScadFissa) Then
                    If CDate(MDaA) > Format(LimiteScadFissa, "dd/MM") & "/" & Year(CDate(MDaA)) Then
                        Anno_Rifer = Year(CDate(MDaA)) + 1
                    End If
                End If
                Dim DScadFis As Object = CDate(Format(ScadFissa, "dd/MM") & "/" & Anno_Rifer)
                ' The cap can only shorten the period. Start 15/03/2024 with 12 months gives
                ' 14/03/2025. With fixed 31/08 and no limit the year is 2024, so the end becomes
                ' 31/08/2024.
                If CDate(DScad) > CDate(DScadFis) Then
                    DScad = DScadFis
                End If
            End If
            ' A zero amount means nothing to pay: UnaTantum, written to Pagato, becomes -1, and
            ' Ora_Reg, written to Fatto, becomes 1. A non-zero amount leaves both at 0, so the row
            ' is stored unpaid and the message asks for payment.
            If Data_Scadenza = 0 Then
                UnaTantum = -1
                Ora_Reg = 1
            Else
                UnaTantum = 0
                Ora_Reg = 0
            End If
            ' TipoS values 1 to 6 map to the Tipologia code used to find Cd_Intestazione for this
            ' deadline. Any other value leaves cMoltiplicatore empty.
            Select Case CInt(TipoS)
                Case 1
                    cMoltiplicatore = 10
                Case 2
                    cMoltiplicatore = 11
                Case 3
                    cMoltiplicatore = 12
                Case 4
                    cMoltiplicatore = 21
                Case 5
                    cMoltiplicatore = 22
                Case 6
                    cMoltiplicatore = 23
            End Select

            ' The code specific to this type and detail row wins. When none is found, the row with
            ' a non-zero [Default] in Anagrafica_Intestazioni_FA supplies it.
            CodIntestazione = DLookUpQ("Cd_Intestazione", "Gestione_Ragioni_Sociali", "Tipologia=" & cMoltiplicatore & " And ID_Scadenza=" & Num_SqlQ(TipoID))
            If Nullo_Vuoto(CodIntestazione) Then
                CodIntestazione = DLookUpQ("Cd_Intestazione", "Anagrafica_Intestazioni_FA", "[Default]<>0")
            End If
            ' The message is built before any insert, so if a later insert throws, the caller
            ' receives this text together with ESITO 0.
            sMsg = "ATTENZIONE!: La scadenza fissa: " & Tp_Certif & " è stata rinnovata dalla data " & Format(CDate(MDaA), "dd/MM/yyyy") & " scadenza " & Format(CDate(DScad), "dd/MM/yyyy")
            If UnaTantum = 0 Then
                sMsg &= vbCrLf
                ' The pattern ###0.00 gives two decimals and no thousands separator, e.g. 1250.5
                ' becomes 1250.50.
                sMsg &= "Importo € " & Format(Data_Scadenza, "###0.00") & " per regolarizzare il pagamento aprire il proprio CARRELLO VENDITE."
            End If
            ' Column mapping: MDaA and DScad go to Data_Rinnovo and Data_Scadenza, the amount to
            ' Costo_Certificato, and the type's UnaTantum flag to UnaTantum. Codice_Tessera goes
            ' to Codice_Nucleo. The operator code is 'WEB' and Web_Pren is 1.
            strSQL = "INSERT INTO AnagraficaC_Clienti (Codice_Cliente,Tipo_Certificato,ID_Scadenza," &
                        "Data_Rinnovo,Data_Scadenza,Costo_Certificato,Pagato,Data_Pagamento,Data_Reg," &
                        "Codice_Operatore,Fatto,UnaTantum,Codice_Nucleo,Numero_Tessera,Cd_Intestazione,ID_Disciplina,Agonista,Sconto,Web_Pren)  " &
                        "VALUES (" & CChrQ(Cliente) & "," & Num_SqlQ(TipoS) & "," & Num_SqlQ(TipoID) & "," &
                        Data_SqlQ(MDaA) & "," & Data_SqlQ(DScad) & "," & Num_SqlQ(Data_Scadenza) & "," & Num_SqlQ(UnaTantum) & ",Null," & Data_SqlQ(cOggi) & ",'WEB'," &
                        Num_SqlQ(Ora_Reg) & "," & Num_SqlQ(FlagUnaTantum) & "," & CChrQ(Codice_Tessera) & ",Null," & Num_SqlQ(CodIntestazione) & ",Null,0," & Num_SqlQ(Sconto) & ",1)"
            RunCommandFromSQL(strSQL, Nothing, 30)
            ' When Prog_Soci is non-zero, the client gets a number only if none exists yet for
            ' this type, so later renewals keep the first one. The next value is the maximum plus
            ' one: 41 gives 42, and an empty table gives 1 through ZeroSeNullo.
            If Prog_Lotto <> 0 Then
                If DCountQ("*", "Gestione_ProgSoci", "Tipo_Scadenza=" & Num_SqlQ(TipoS) & " And Codice_Cliente=" & CChrQ(Cliente), 0) = 0 Then
                    cDescr = ZeroSeNullo(DMaxQ("Progressivo", "Gestione_ProgSoci", "Tipo_Scadenza=" & Num_SqlQ(TipoS))) + 1
                    strSQL = "INSERT INTO Gestione_ProgSoci (Codice_Cliente, Tipo_Scadenza, Data_Reg, Progressivo, Codice_Operatore)  " &
                                    "VALUES (" & CChrQ(Cliente) & ", " & Num_SqlQ(TipoS) & ", " & Data_SqlQ(cOggi) & ", " & Num_SqlQ(cDescr) & ", 'WEB')"
                    RunCommandFromSQL(strSQL, Nothing, 30)
                End If
            End If
            ' Each renewal is logged with Op 4 and the deadline description. The same entry is
            ' written later for every family member that gets renewed.
            strSQL = "INSERT INTO Log_Operatore (Codice_Operatore, Dati_Operatore, Codice_Cliente, Dati_Cliente, Op, Descrizi, Data_Log, Ora_Log)  " &
                    "VALUES ('WEB', 'SERVER WEB', " & CChrQ(Cliente) & ", " & CChrQ(sNomeCli) & ", 4, " & CChrQ(Tp_Certif) & ", " & Data_SqlQ(cOggi) & ", " & Ora_SqlQ(cOraReg) & ")"
            RunCommandFromSQL(strSQL, Nothing, 30)
            If Not Nullo_Vuoto(Codice_Tessera) Then
                ' The highest ID among the client's renewal rows is written on each family row as
                ' IDRif_Nucleo.
                iIDNucleo = DMaxQ("ID", "AnagraficaC_Clienti", "Codice_Cliente=" & CChrQ(Cliente))
                strSQL = "SELECT Clienti_NucleiFamiliari.Codice_Cliente, Anagrafica_Clienti.Cognome, Anagrafica_Clienti.Nome  " &
                        "FROM Clienti_NucleiFamiliari INNER JOIN Anagrafica_Clienti ON Clienti_NucleiFamiliari.Codice_Cliente=Anagrafica_Clienti.Codice_Cliente  " &
                        "WHERE Clienti_NucleiFamiliari.Codice_Nucleo=" & CChrQ(Codice_Tessera) & " AND Clienti_NucleiFamiliari.Codice_Cliente<>" & CChrQ(Cliente)
                ' The family members are the other clients whose Codice_Nucleo equals the value in
                ' Codice_Tessera. The client itself is excluded.
                oReader1 = GetReaderFromSQL(strSQL, Nothing, 30)
                If oReader1.HasRows Then
                    Do While oReader1.Read
                        cClienteNucleo = oReader1.Item("Codice_Cliente")
                        ' sNomeCli is overwritten for each member, so every log entry names that
                        ' member.
                        sNomeCli = oReader1.Item("Cognome") + " " + oReader1.Item("Nome")
                        ' A member who already holds a record of this type expiring on or after
                        ' the new start is left alone. With MDaA 15/03/2024, a member expiring
                        ' 20/03/2024 is skipped and one expiring 10/03/2024 is renewed.
                        If DCountQ("*", "AnagraficaC_Clienti", "Tipo_Certificato=" & Num_SqlQ(TipoS) & " And Codice_Cliente=" & CChrQ(cClienteNucleo) & " And Data_Scadenza>=" & Data_SqlQ(MDaA), 0) = 0 Then
                            strSQL = "INSERT INTO AnagraficaC_Clienti (Codice_Cliente,Tipo_Certificato,ID_Scadenza,Data_Rinnovo,Data_Scadenza,Costo_Certificato,Pagato,Data_Pagamento,Data_Reg,Codice_Operatore,Fatto,UnaTantum,IDRif_Nucleo,Codice_Nucleo,Cd_Intestazione,Web_Pren) "
                            ' Member rows copy the client's dates, but their cost is 0 with Pagato
                            ' -1 and Fatto 1 whatever the client's amount is.
                            strSQL = strSQL & "VALUES (" & CChrQ(cClienteNucleo) & "," & Num_SqlQ(TipoS) & "," & Num_SqlQ(TipoID) & "," & Data_SqlQ(MDaA) & "," & Data_SqlQ(DScad) & ",0,-1,Null," & Data_SqlQ(cOggi) & ",'WEB',1," & Num_SqlQ(FlagUnaTantum) & "," & Num_SqlQ(iIDNucleo) & "," & CChrQ(Codice_Tessera) & "," & Num_SqlQ(CodIntestazione) & ",1)"
                            RunCommandFromSQL(strSQL, Nothing, 30)
                            If Prog_Lotto <> 0 Then
                                If DCountQ("*", "Gestione_ProgSoci", "Tipo_Scadenza=" & Num_SqlQ(TipoS) & " And Codice_Cliente=" & CChrQ(cClienteNucleo), 0) = 0 Then
                                    ' The maximum is read again for each member, so consecutive
                                    ' members receive consecutive numbers.
                                    cDescr = ZeroSeNullo(DMaxQ("Progressivo", "Gestione_ProgSoci", "Tipo_Scadenza=" & Num_SqlQ(TipoS))) + 1
                                    strSQL = "INSERT INTO Gestione_ProgSoci (Codice_Cliente, Tipo_Scadenza, Data_Reg, Progressivo, Codice_Operatore)  " &
                                        "VALUES (" & CChrQ(cClienteNucleo) & ", " & Num_SqlQ(TipoS) & ", " & Data_SqlQ(cOggi) & ", " & Num_SqlQ(cDescr) & ", 'WEB')"
                                    RunCommandFromSQL(strSQL, Nothing, 30)
                                End If
                            End If
                            strSQL = "INSERT INTO Log_Operatore (Codice_Operatore, Dati_Operatore, Codice_Cliente, Dati_Cliente, Op, Descrizi, Data_Log, Ora_Log)  " &
                                    "VALUES (" & "'WEB', 'SERVER WEB', " & CChrQ(cClienteNucleo) & ", " & CChrQ(sNomeCli) & ", 4, " & CChrQ(Tp_Certif) & ", " & Data_SqlQ(cOggi) & ", " & Ora_SqlQ(cOraReg) & ")"
                            RunCommandFromSQL(strSQL, Nothing, 30)
                        End If
                    Loop
                End If
                oReader1.Close()
            End If
        Catch ex As Exception
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            ' This value is replaced by the envelope that Finally builds.
            Rinnovo_ScadenzeFisse = Nothing
            WriteLog("Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore)
        Finally
            ' Building the envelope in Finally returns it on success and failure alike. MSG holds
            ' the renewal message and ERRMSG the exception text.
            Rinnovo_ScadenzeFisse = "<RINNOVOSCAD>" &
                    "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>" &
                     "<MSG><![CDATA[" & StringaZeroSeNullo(sMsg) & "]]></MSG>" &
                    "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>" &
                "</RINNOVOSCAD>"
            oReader = Nothing
            oReader1 = Nothing
            If cnGlob.State = ConnectionState.Open Then cnGlob.Close()
        End Try
    End Function

End Class
