' Builds an XML string describing one customer's money card: its latest top-up, up to ten payment
' movements, and an outcome flag with an error message. It first copies matching top-up and ledger
' rows into the work table wTmp_MovimentiPN_SQL, tagging each with the call's ID_Sessione and with
' a kind in the ID column: 1 refund top-up, 2 gift top-up, 3 top-up payment, 4 structure payment.
' It then reads rows back in date order, turning each into DATA, ORARIO, IMPORTO and CAUSALE
' elements. The session's rows are deleted on both the normal and the exception path. The shared
' connection cnGlob is opened on entry if needed and closed in Finally.
Option Strict Off
Option Explicit On

Imports System.ServiceModel.Channels
Imports System.ServiceModel
Imports System.ServiceModel.Web
Imports System.Math
Imports System.Data.SqlClient
Imports System.Web.Script.Serialization


Imports MimeKit
Imports MailKit.Net.Smtp
Imports MailKit
Imports MimeKit.Text

Partial Public Class clsWebClass


    ''' <summary>
    ''' Cliente is matched against Codice_Cliente, and ID against the card code Cd_MoneyCard (for
    ''' kind 4, against PN_Movimenti.CodiceN). Both are ByRef but never reassigned here. A string is
    ''' returned even when an exception occurs.
    ''' </summary>
    Public Function Movimenti_MoneyCard(ByRef Cliente As String, ByRef ID As String) As String
        Dim sSQL As String
        Dim rs As SqlDataReader
        Dim Obj As Object
        Const NomeFunzione As String = "Movimenti_MoneyCard"
        Dim tmpStr As String = ""

        Dim Where As Object
        Dim Data As Object
        Dim Orario As Object
        Dim Importo As Object
        Dim Causale As Object
        Dim Cass As Object
        Dim Tip_Scad As Object


        ' ID_Sessione is a class member, so each call overwrites it. Every insert, update, read
        ' and delete below is restricted to this value, which is what keeps one call's rows in the
        ' shared work table apart from another's.
        ID_Sessione = Genera_Random
        'termine per il Where Delete alla fine di questa procedura
        Where = " ID_Sessione=" & ID_Sessione



        tmpStr = "<DETTAGLIO>"
        Try
            ' An already open cnGlob is reused as is; otherwise its connection string is reset
            ' before opening. Finally closes it in either case, so it is closed after every call.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' TuttoOK and MsgErrore are class members reset for each call. Finally turns them into
            ' the ESITO and ERRMSG elements.
            TuttoOK = 1
            MsgErrore = vbNullString

            'RICARICHE
            'rimborso
            sSQL = "INSERT INTO wTmp_MovimentiPN_SQL (ID, Data_Mov, Ora_Mov, Importo, CodiceN, Codice2N, Tipo_Scadenza, ID_TipoMC, Causale, ID_Sessione) " & " SELECT 1, Gestione_MoneyCard_Ricarica.Data_Ricarica, Gestione_MoneyCard_Ricarica.Last_Date, Gestione_MoneyCard_Ricarica.Importo, Gestione_MoneyCard.Cd_MoneyCard, Gestione_MoneyCard_Ricarica.ID, Gestione_MoneyCard_Ricarica.Ricarica_BE, Gestione_MoneyCard.ID_TipoMC, Gestione_MoneyCard_Ricarica.Note_Sconto, " & ID_Sessione & " FROM Gestione_MoneyCard_Ricarica INNER JOIN Gestione_MoneyCard ON Gestione_MoneyCard_Ricarica.Cd_MoneyCard=Gestione_MoneyCard.Cd_MoneyCard " & " WHERE Gestione_MoneyCard.Codice_Cliente=" & CChrQ(Cliente) & " AND (Gestione_MoneyCard_Ricarica.Ricarica_BE<>0) " & " AND (Gestione_MoneyCard.Cd_MoneyCard = " & Num_SqlQ(ID) & ")"
            ' Kind 1 takes each top-up of this card with Ricarica_BE nonzero, and the next insert
            ' takes kind 2 with Ricarica_Omaggio nonzero, so a top-up with both set yields two
            ' rows. The top-up's own ID goes into Codice2N, Last_Date into Ora_Mov and Ricarica_BE
            ' into Tipo_Scadenza.
            RunCommandFromSQL(sSQL, Nothing, 30)
            'omaggio
            sSQL = "INSERT INTO wTmp_MovimentiPN_SQL (ID, Data_Mov, Ora_Mov, Importo, CodiceN, Codice2N, Tipo_Scadenza, ID_TipoMC, Causale, ID_Sessione) " & " SELECT 2, Gestione_MoneyCard_Ricarica.Data_Ricarica, Gestione_MoneyCard_Ricarica.Last_Date, Gestione_MoneyCard_Ricarica.Importo, Gestione_MoneyCard.Cd_MoneyCard, Gestione_MoneyCard_Ricarica.ID, Gestione_MoneyCard_Ricarica.Ricarica_BE, Gestione_MoneyCard.ID_TipoMC, Gestione_MoneyCard_Ricarica.Note_Sconto, " & ID_Sessione & " FROM Gestione_MoneyCard_Ricarica INNER JOIN Gestione_MoneyCard ON Gestione_MoneyCard_Ricarica.Cd_MoneyCard=Gestione_MoneyCard.Cd_MoneyCard " & " WHERE Gestione_MoneyCard.Codice_Cliente=" & CChrQ(Cliente) & " AND (Gestione_MoneyCard_Ricarica.Ricarica_Omaggio<>0) " & " AND (Gestione_MoneyCard.Cd_MoneyCard = " & Num_SqlQ(ID) & ")"
            RunCommandFromSQL(sSQL, Nothing, 30)

            'PagamentoRicarica
            sSQL = "INSERT INTO wTmp_MovimentiPN_SQL (ID, Data_Mov, Ora_Mov, Importo, CodiceN, Codice2N, Tipo_Scadenza, ID_TipoMC, Causale, ID_Sessione)  SELECT 3, PN_Movimenti.Data_Mov, PN_Movimenti.Ora_Mov, PN_Movimenti.Importo, PN_Movimenti.CodiceN, PN_Movimenti.Codice2N, PN_Movimenti.Tipo_Scadenza, PN_Movimenti.ID_TipoMC, PN_Movimenti.Causale, " & ID_Sessione & " FROM PN_Movimenti INNER JOIN Gestione_MoneyCard_Ricarica ON PN_Movimenti.CodiceN=Gestione_MoneyCard_Ricarica.ID " & " WHERE (PN_Movimenti.Tipologia=9 AND PN_Movimenti.DareAvere=1) " & " AND (PN_Movimenti.Codice_Cliente=" & CChrQ(Cliente) & ") AND (Gestione_MoneyCard_Ricarica.Cd_MoneyCard = " & Num_SqlQ(ID) & ")"
            ' Kind 3 copies ledger rows with Tipologia 9 and DareAvere 1 whose CodiceN joins to a
            ' top-up of this card, so CodiceN there holds the top-up ID.
            RunCommandFromSQL(sSQL, Nothing, 30)
            ' Copying CodiceN into Codice2N makes kind 3 rows carry the top-up ID in Codice2N, the
            ' same column kinds 1 and 2 use for it.
            sSQL = "UPDATE wTmp_MovimentiPN_SQL  SET Codice2N=CodiceN " & " WHERE ID_Sessione=" & ID_Sessione & " AND ID=3"
            RunCommandFromSQL(sSQL, Nothing, 30)

            'PagamentoStruttura
            sSQL = "INSERT INTO wTmp_MovimentiPN_SQL (ID, Data_Mov, Ora_Mov, Importo, Codice_Struttura, Qta, CodiceN, Codice2N, Tipologia, Tipo_Scadenza, ID_TipoMC, ID_Scadenza, Causale, ID_Sessione) " & " SELECT 4, PN_Movimenti.Data_Mov, PN_Movimenti.Ora_Mov, PN_Movimenti.Importo, PN_Movimenti.Codice_Struttura, PN_Movimenti.Qta, PN_Movimenti.CodiceN, PN_Movimenti.Codice2N, PN_Movimenti.Tipologia, PN_Movimenti.Tipo_Scadenza, PN_Movimenti.ID_TipoMC, PN_Movimenti.ID_Scadenza, PN_Movimenti.Causale, " & ID_Sessione & " FROM PN_Movimenti " & " WHERE (PN_Movimenti.Codice_Cliente=" & CChrQ(Cliente) & ") AND (PN_Movimenti.Tipologia=13) AND (PN_Movimenti.DareAvere=1) " & " AND (PN_Movimenti.CodiceN = " & Num_SqlQ(ID) & ")"
            ' Kind 4 copies ledger rows with Tipologia 13 and DareAvere 1 whose CodiceN equals the
            ' card code. Only this insert fills Tipologia, which is how the next two updates
            ' target kind 4 alone.
            RunCommandFromSQL(sSQL, Nothing, 30)
            sSQL = "UPDATE wTmp_MovimentiPN_SQL  SET Codice_Abbonamento=Codice_Struttura " & " WHERE ID_Sessione=" & ID_Sessione & " AND Tipologia=13"
            RunCommandFromSQL(sSQL, Nothing, 30)
            ' This update must run after the previous one because it joins on the value just
            ' copied into Codice_Abbonamento. Where that structure code matches an enrollment's
            ' Codice_Iscrizione, it is replaced by the enrollment's Codice_Abbonamento; otherwise
            ' the structure code stays.
            sSQL = "UPDATE wTmp_MovimentiPN_SQL  SET wTmp_MovimentiPN_SQL.Codice_Abbonamento=Gestione_Iscrizioni.Codice_Abbonamento " & " FROM wTmp_MovimentiPN_SQL INNER JOIN Gestione_Iscrizioni ON wTmp_MovimentiPN_SQL.Codice_Abbonamento=Gestione_Iscrizioni.Codice_Iscrizione " & " WHERE wTmp_MovimentiPN_SQL.ID_Sessione=" & ID_Sessione & " AND wTmp_MovimentiPN_SQL.Tipologia=13"
            RunCommandFromSQL(sSQL, Nothing, 30)

            'compongo stringa d'uscita

            'ultima ricarica
            tmpStr = tmpStr & "<ULTIMARC>"
            ' Only kinds 1 to 3 compete here, and the newest by Data_Mov, then Ora_Mov, wins.
            sSQL = "SELECT TOP 1 ID, Codice_Struttura, Codice2N, Tipologia, ID_Scadenza, Causale, Data_Mov, Ora_Mov, Importo " & " FROM wTmp_MovimentiPN_SQL " & " WHERE ID_Sessione=" & ID_Sessione & " AND ID In (1,2,3) " & " ORDER BY Data_Mov DESC, Ora_Mov DESC"
            rs = GetReaderFromSQL(sSQL, Nothing, 30)
            If rs.HasRows = True Then
                ' TOP 1 together with Exit While means at most one row is read.
                While rs.Read()
                    Data = Format(rs("Data_Mov"), "dd/MM/yyyy")
                    Orario = Format(rs("Ora_Mov"), "HH:mm")
                    ' The pattern always gives two decimals with digit grouping: 1234.5 becomes
                    ' "1,234.50", with the separators following the current culture.
                    Importo = Format(rs("Importo"), "#,##0.00")
                    ' A null or empty Causale is replaced by a fixed label chosen by kind; for
                    ' example, a gift top-up with no Note_Sconto becomes "RICARICA OMAGGIO".
                    If Nullo_Vuoto(rs("Causale")) Then
                        Obj = rs("ID")
                        If Obj = 1 Then
                            Causale = "RICARICA DA RIMBORSO"
                        ElseIf Obj = 2 Then
                            Causale = "RICARICA OMAGGIO"
                        ElseIf Obj = 3 Then
                            Causale = "RICARICA MONEY CARD"
                        End If
                    Else
                        Causale = rs("Causale")
                    End If
                    tmpStr = tmpStr & "<DATA><![CDATA[" & StringaZeroSeNullo(Data) & "]]></DATA>"
                    tmpStr = tmpStr & "<ORARIO><![CDATA[" & StringaZeroSeNullo(Orario) & "]]></ORARIO>"
                    tmpStr = tmpStr & "<IMPORTO>" & Importo & "</IMPORTO>"
                    tmpStr = tmpStr & "<CAUSALE><![CDATA[" & StringaZeroSeNullo(Causale) & "]]></CAUSALE>"
                    Exit While
                End While
            Else
                ' With no top-up, the four elements are still written empty, so ULTIMARC has the
                ' same shape either way.
                tmpStr = tmpStr & "<DATA></DATA>"
                tmpStr = tmpStr & "<ORARIO></ORARIO>"
                tmpStr = tmpStr & "<IMPORTO></IMPORTO>"
                tmpStr = tmpStr & "<CAUSALE></CAUSALE>"
            End If
            rs.Close()
            tmpStr = tmpStr & "</ULTIMARC>"

            'ultimi 10 movimenti
            tmpStr = tmpStr & "<MOVIMENTI>"
            ' Reads up to ten rows of this session with ID 4 from wTmp_MovimentiPN, newest first.
            ' If there are none, MOVIMENTI is written with no children.
            sSQL = "SELECT TOP 10 Codice_Struttura, Codice2N, Tipologia, Tipo_Scadenza, ID_Scadenza, Causale, Data_Mov, Ora_Mov, Importo " & " FROM wTmp_MovimentiPN " & " WHERE ID_Sessione=" & ID_Sessione & " AND ID=4 " & " ORDER BY Data_Mov DESC, Ora_Mov DESC"
            rs = GetReaderFromSQL(sSQL, Nothing, 30)
            If rs.HasRows = True Then
                While rs.Read()
                    tmpStr = tmpStr & "<MOVIMENTO>"
                    Data = Format(rs("Data_Mov"), "dd/MM/yyyy")
                    Orario = Format(rs("Ora_Mov"), "HH:mm")
                    Importo = Format(rs("Importo"), "#,##0.00")
                    Cass = rs("Codice_Struttura")
                    Tip_Scad = rs("Tipo_Scadenza")
                    ' A null or empty Tipo_Scadenza is treated as 0, which matters only for the
                    ' deadline-type prefixes below.
                    If Nullo_Vuoto(Tip_Scad) Then Tip_Scad = 0
                    ' A row without Codice_Struttura keeps its stored Causale; otherwise the first
                    ' two characters of the code pick the table that supplies the description.
                    If Nullo_Vuoto(Cass) Then
                        Causale = rs("Causale")
                    Else
                        Select Case Left(rs("Codice_Struttura"), 2)
                            Case "IS"
                                Causale = DLookUpQ("Descrizione", "Gestione_Iscrizioni", "Codice_Iscrizione=" & CChrQ(rs("Codice_Struttura")))
                            Case "PA"
                                ' For a "PA" code, the single-package table is tried first, and
                                ' the multiple-package table only if that lookup returns nothing.
                                Causale = DLookUpQ("Descrizione", "Anagrafica_Pacchetti", "Codice_Pacchetto=" & CChrQ(rs("Codice_Struttura")))
                                If Nullo_Vuoto(Causale) Then
                                    Causale = DLookUpQ("Descrizione", "Anagrafica_Pacchetti_Multipli", "Codice_PacchettoM=" & CChrQ(rs("Codice_Struttura")))
                                End If
                            Case "ST"
                                Causale = DLookUpQ("Descrizione", "Anagrafica_Strutture", "Codice_Struttura=" & CChrQ(rs("Codice_Struttura")))
                            Case "CS"
                                Causale = DLookUpQ("Descrizione", "Anagrafica_Corsi", "Codice_Corso=" & CChrQ(rs("Codice_Struttura")))
                            Case "SE"
                                Causale = DLookUpQ("Descrizione", "Anagrafica_Servizi", "Codice_Servizio=" & CChrQ(rs("Codice_Struttura")))
                            Case "AR"
                                Causale = DLookUpQ("Descrizione", "Anagrafica_Articoli", "Codice_Articolo=" & CChrQ(rs("Codice_Struttura")))
                            Case "DC"
                                Causale = DLookUpQ("Descrizione", "Anagrafica_DCard", "Codice_DCard=" & CChrQ(rs("Codice_Struttura")))
                            Case "QA"
                                ' For the prefixes QA, CM, QS, S4, S5 and S6 the rule is the same.
                                ' When Tip_Scad is 0, the deadline is looked up by code in
                                ' Tabella_ScadenzeFisse; otherwise it is looked up by the row's
                                ' numeric ID_Scadenza in ScadenzeFisse_Dettaglio.
                                If Tip_Scad = 0 Then
                                    Causale = DLookUpQ("Scadenza", "Tabella_ScadenzeFisse", "Codice_Scadenza=" & CChrQ(rs("Codice_Struttura")))
                                Else
                                    Causale = DLookUpQ("Scadenza", "ScadenzeFisse_Dettaglio", "ID_Scadenza=" & rs("ID_Scadenza"))
                                End If
                            Case "CM"
                                If Tip_Scad = 0 Then
                                    Causale = DLookUpQ("Scadenza", "Tabella_ScadenzeFisse", "Codice_Scadenza=" & CChrQ(rs("Codice_Struttura")))
                                Else
                                    Causale = DLookUpQ("Scadenza", "ScadenzeFisse_Dettaglio", "ID_Scadenza=" & rs("ID_Scadenza"))
                                End If
                            Case "QS"
                                If Tip_Scad = 0 Then
                                    Causale = DLookUpQ("Scadenza", "Tabella_ScadenzeFisse", "Codice_Scadenza=" & CChrQ(rs("Codice_Struttura")))
                                Else
                                    Causale = DLookUpQ("Scadenza", "ScadenzeFisse_Dettaglio", "ID_Scadenza=" & rs("ID_Scadenza"))
                                End If
                            Case "S4"
                                If Tip_Scad = 0 Then
                                    Causale = DLookUpQ("Scadenza", "Tabella_ScadenzeFisse", "Codice_Scadenza=" & CChrQ(rs("Codice_Struttura")))
                                Else
                                    Causale = DLookUpQ("Scadenza", "ScadenzeFisse_Dettaglio", "ID_Scadenza=" & rs("ID_Scadenza"))
                                End If
                            Case "S5"
                                If Tip_Scad = 0 Then
                                    Causale = DLookUpQ("Scadenza", "Tabella_ScadenzeFisse", "Codice_Scadenza=" & CChrQ(rs("Codice_Struttura")))
                                Else
                                    Causale = DLookUpQ("Scadenza", "ScadenzeFisse_Dettaglio", "ID_Scadenza=" & rs("ID_Scadenza"))
                                End If
                            Case "S6"
                                If Tip_Scad = 0 Then
                                    Causale = DLookUpQ("Scadenza", "Tabella_ScadenzeFisse", "Codice_Scadenza=" & CChrQ(rs("Codice_Struttura")))
                                Else
                                    Causale = DLookUpQ("Scadenza", "ScadenzeFisse_Dettaglio", "ID_Scadenza=" & rs("ID_Scadenza"))
                                End If
                            ' "RM" rows get a fixed label with no lookup, and any unlisted prefix
                            ' falls back to the stored Causale.
                            Case "RM"
                                Causale = "PAGAMENTO RICARICA"
                            Case Else
                                Causale = rs("Causale")
                        End Select
                    End If
                    tmpStr = tmpStr & "<DATA><![CDATA[" & StringaZeroSeNullo(Data) & "]]></DATA>"
                    tmpStr = tmpStr & "<ORARIO><![CDATA[" & StringaZeroSeNullo(Orario) & "]]></ORARIO>"
                    ' IMPORTO is written without CDATA, unlike the other three elements.
                    tmpStr = tmpStr & "<IMPORTO>" & Importo & "</IMPORTO>"
                    tmpStr = tmpStr & "<CAUSALE><![CDATA[" & StringaZeroSeNullo(Causale) & "]]></CAUSALE>"
                    tmpStr = tmpStr & "</MOVIMENTO>"
                End While
            End If
            rs.Close()
            ' After MOVIMENTI is closed, every work-table row of this session is deleted using the
            ' Where text built at the start.
            tmpStr = tmpStr & "</MOVIMENTI>"

            'cancello tmp
            sSQL = "DELETE FROM wTmp_MovimentiPN_SQL WHERE " & Where
            RunCommandFromSQL(sSQL, Nothing, 30)

        Catch ex As Exception
            ' On failure, tmpStr keeps whatever it held when the exception was raised, so the
            ' Finally elements follow any partly built section.
            TuttoOK = False '0
            MsgErrore = ex.Message.ToString
            Dim msgTmp As String = "Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore
            WriteLog(msgTmp)
            Try
                ' Failures in this cleanup are swallowed, so MsgErrore keeps the original
                ' exception's message.
                If rs IsNot Nothing AndAlso Not rs.IsClosed Then rs.Close()
                RunCommandFromSQL("DELETE FROM wTmp_MovimentiPN_SQL WHERE " & Where, Nothing, 30)
            Catch
            End Try
        Finally
            ' Finally runs on both paths, so the result always ends with ESITO, ERRMSG and the
            ' closing DETTAGLIO tag.
            tmpStr = tmpStr & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            tmpStr = tmpStr & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
            tmpStr = tmpStr & "</DETTAGLIO>"
            Movimenti_MoneyCard = tmpStr

            rs = Nothing
            ' cnGlob is closed here even if it was already open on entry.
            If cnGlob.State = ConnectionState.Open Then
                cnGlob.Close()
            End If
        End Try

    End Function

End Class
