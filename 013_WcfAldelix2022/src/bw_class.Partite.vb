Imports System.Data.SqlClient

Partial Public Class clsWebClass

    Private Function Annulla_Utilizzo_MoneyCard(ByRef ID As String, ByRef Codice As String, ByRef CodiceM As String, ByRef CodiceN As String, ByRef Importo As String, ByRef Tipo As String, ByRef BE As String) As String
        Const NomeFunzione As String = "Annulla_Utilizzo_MoneyCard"
        Dim RdrC As SqlDataReader
        Dim ImportoNew As Double
        Dim Cliente As Object
        Dim TipoMC As Object
        Dim DescriMC As Object
        Dim Descrizione As Object
        Dim CliNew As Object
        Dim SQLQ As String
        Dim DataLog As String
        Dim OraLog As String

        ' A new random value is stored in the shared ID_Sessione field on every call to
        ' Annulla_Utilizzo_MoneyCard, which reverses a money card payment recorded in
        ' PN_Movimenti.
        ID_Sessione = Genera_Random()
        ID_Sessione.ToString.Concat(" ID_Sessione=", ID_Sessione)

        ' The log date and time are captured once, as dd/MM/yyyy and HH:mm, so the Log_Operatore
        ' row inserted later gets a single timestamp.
        DataLog = Format(Today(), "dd/MM/yyyy")
        OraLog = Format(Now(), "HH:mm")
        Try
            ' The shared connection cnGlob is opened only when it is not already open, and this
            ' function leaves it open afterwards.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' Only Tipo 13 does any work; Tipo 9, or any other value, passes through without
            ' touching the database and the function still returns "1".
            Select Case Tipo
                Case 9  '-- QUOTE STAGIONE

                Case 13 '-- PAGAMENTO CON VOUCHER
                    ' Val keeps only the leading number of CodiceM, so "15abc" becomes 15 and a
                    ' non-numeric code becomes 0.
                    SQLQ = "SELECT TOP 1 Gestione_MoneyCard.Codice_Cliente, Gestione_MoneyCard.ID_TipoMC " & _
                           " FROM Gestione_MoneyCard " & _
                           " WHERE Gestione_MoneyCard.Cd_MoneyCard=" & Val(CodiceM)
                    RdrC = GetReaderFromSQL(SQLQ)
                    ' Because of TOP 1 the loop reads at most one row; if the card is not found,
                    ' Cliente and TipoMC stay Nothing and are still used by the queries below.
                    If RdrC.HasRows = True Then
                        Do While RdrC.Read
                            Cliente = RdrC("Codice_Cliente")
                            TipoMC = RdrC("ID_TipoMC")
                        Loop
                    End If
                    RdrC.Close()

                    '-- RECUPERO NOMINATIVO CLIENTE

                    SQLQ = "SELECT TOP 1 Cognome, Nome, Email, ID_Conv " & _
                           " FROM Anagrafica_Clienti " & _
                           " WHERE Codice_Cliente=" & CChrQ(Cliente)
                    RdrC = GetReaderFromSQL(SQLQ)
                    If RdrC.HasRows = True Then
                        Do While RdrC.Read
                            ' The customer's full name, surname first, is kept only for the
                            ' Dati_Cliente column of the log entry.
                            CliNew = RdrC("Cognome") + " " + RdrC("Nome")
                        Loop
                    End If
                    RdrC.Close()

                    ' The amount given back to the purchased item is the Importo_MC stored on the
                    ' movement, not the Importo argument; for example, an Importo_MC of 12.50
                    ' raises the item's cost by 12.50.
                    ImportoNew = DLookUpQ("Importo_MC", "PN_Movimenti", "ID=" & Val(ID))
                    ' The first two characters of Codice choose the table whose cost is restored,
                    ' and CodiceN identifies the row; a prefix not listed changes no item, yet the
                    ' card, log and movement steps below still run.
                    Select Case Left(Codice, 2)
                        Case "IS"
                            ' Enrollments are matched on Cd_Iscrizione, while every other branch
                            ' matches the row on ID.
                            SQLQ = "UPDATE Gestione_Iscrizioni " & _
                                   " SET Costo_Iscrizione=Costo_Iscrizione+" & Num_SqlQ(ImportoNew) & _
                                   " WHERE Codice_Cliente=" & CChrQ(Cliente) & _
                                   " AND Cd_Iscrizione=" & Val(CodiceN)
                            RunCommandFromSQL(SQLQ)

                        Case "PA"
                            SQLQ = "UPDATE Gestione_Aggiunte " & _
                                   " SET Costo_Aggiunta=Costo_Aggiunta+" & Num_SqlQ(ImportoNew) & _
                                   " WHERE Codice_Cliente=" & CChrQ(Cliente) & _
                                   " AND ID=" & Val(CodiceN)
                            RunCommandFromSQL(SQLQ)

                        Case "ST", "CS", "SE"
                            SQLQ = "UPDATE Gestione_Aggiunte " & _
                                   " SET Costo_Aggiunta=Costo_Aggiunta+" & Num_SqlQ(ImportoNew) & _
                                   " WHERE Codice_Cliente=" & CChrQ(Cliente) & _
                                   " AND ID=" & Val(CodiceN)
                            RunCommandFromSQL(SQLQ)

                        Case "AR"  ' -- BAR
                            ' The unit price is recomputed from the restored total; with Totale
                            ' 10, Qta 2 and an amount of 4, SQL Server evaluates both assignments
                            ' on the old values, giving Prezzo_Unitario (10+4)/2 = 7 and Totale
                            ' 14.
                            SQLQ = "UPDATE Gestione_Bar " & _
                                   " SET Prezzo_Unitario=(Totale+" & Num_SqlQ(ImportoNew) & ")/Qta," & _
                                       " Totale=Totale+" & Num_SqlQ(ImportoNew) & _
                                   " WHERE Codice_Cliente=" & CChrQ(Cliente) & _
                                   " AND ID=" & Val(CodiceN)
                            RunCommandFromSQL(SQLQ)

                        Case "QA", "CM", "QS" '-- CERTIFICATI O TESSERAMENTI
                            SQLQ = "UPDATE AnagraficaC_Clienti " & _
                                   " SET Costo_Certificato=Costo_Certificato+" & Num_SqlQ(ImportoNew) & _
                                   " WHERE Codice_Cliente=" & CChrQ(Cliente) & _
                                   " AND ID=" & Val(CodiceN)
                            RunCommandFromSQL(SQLQ)

                        Case "S4", "S5", "S6"  '-- NOLEGGIO ARMADIETTI MULTIPLI
                            SQLQ = "UPDATE AnagraficaC_Clienti " & _
                                   " SET Costo_Certificato=Costo_Certificato+" & Num_SqlQ(ImportoNew) & _
                                   " WHERE Codice_Cliente=" & CChrQ(Cliente) & _
                                   " AND ID=" & Val(CodiceN)
                            RunCommandFromSQL(SQLQ)

                        Case "DC"   ' -- DOPPIA CARD
                            SQLQ = "UPDATE Gestione_DCard " & _
                                   " SET Costo_DCard=Costo_DCard+" & Num_SqlQ(ImportoNew) & _
                                   " WHERE Codice_Cliente=" & CChrQ(Cliente) & _
                                   " AND ID=" & Val(CodiceN)
                            RunCommandFromSQL(SQLQ)

                    End Select

                    ' The card's used amount is reduced by the Importo argument, so Importo and
                    ' Importo_MC on the movement are expected to agree.
                    SQLQ = "UPDATE Gestione_MoneyCard" & _
                           " SET Importo_Usato=Importo_Usato-" & Num_SqlQ(CDbl(Importo)) & _
                           "WHERE Codice_Cliente=" & CChrQ(Cliente) & _
                           " AND Cd_MoneyCard=" & Val(CodiceM)
                    RunCommandFromSQL(SQLQ)


                    ' A TipoMC of 0 gives a description without a card type name; otherwise the
                    ' type's description from Tabella_MoneyCard is put into the text.
                    If TipoMC = 0 Then
                        Descrizione = "Restituzione importo money card € " & Format(CDbl(Importo), "#,##0.00")
                    Else
                        DescriMC = DLookUpQ("Descrizi", "Tabella_MoneyCard", "ID_TipoMC=" & TipoMC)
                        Descrizione = "Restituzione importo money card " & DescriMC & " € " & Format(CDbl(Importo), "#,##0.00")
                    End If

                    ' The refund is logged under the fixed operator 'WEB' with the customer code
                    ' and name, before the movement row is removed.
                    SQLQ = "INSERT INTO Log_Operatore (Codice_Operatore, Dati_Operatore, Codice_Cliente, Dati_Cliente, Op, Descrizi, Data_Log, Ora_Log) " & _
                           " VALUES ('WEB', 'SERVER WEB', " & CChrQ(Cliente) & ", " & CChrQ(CliNew) & ", 47, " & CChrQ(Descrizione) & ", " & Data_SqlQ(DataLog) & ", " & Ora_SqlQ(OraLog) & ")"
                    RunCommandFromSQL(SQLQ)

                    ' The delete is limited to movements of Tipologia 13 that belong to the card's
                    ' customer, so an ID belonging to another customer or type is left in place.
                    SQLQ = "DELETE" & _
                           " FROM PN_Movimenti " & _
                           " WHERE Codice_Cliente=" & CChrQ(Cliente) & _
                           " AND Tipologia=13 AND ID=" & Val(ID)
                    RunCommandFromSQL(SQLQ)
            End Select

        Catch ex As Exception
            ' The error is also recorded in the shared TuttoOK and MsgErrore fields, so callers
            ' can read the outcome from them.
            TuttoOK = False
            MsgErrore = ex.Message.ToString
            Annulla_Utilizzo_MoneyCard = Nothing

            Dim StringaLog As String = "Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore
            WriteLog(StringaLog)

        Finally
            ' The Finally block sets the result to "1" after success and after a caught error
            ' alike, so only TuttoOK and MsgErrore tell the two apart.
            Annulla_Utilizzo_MoneyCard = "1"
            RdrC = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Gestione_Livelli_Natatori handles swimming levels by op: "1" lists every level as LIVELLO
    ''' elements, "2" deletes one level row of a customer, and "3" adds one; the reply is a
    ''' LIVELLINAT XML string whose ESITO and ERRMSG tails are appended in Finally, even after an
    ''' error.
    ''' </summary>
    Public Function Gestione_Livelli_Natatori(ByRef op As String, ByRef Cliente As String, ByRef ID As String, ByRef Datarif As String, ByRef IDLivello As String, ByRef Notes As String) As String
        Const NomeFunzione As String = "Gestione_Doc"
        Dim SQLQ As String
        Dim DataAgg As Date
        Dim StringaXML As String
        Dim rdr As SqlDataReader

        DataAgg = Today()


        StringaXML = "<LIVELLINAT>"
        Try
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            ' TuttoOK and MsgErrore are shared fields, so they are reset on every call before any
            ' branch can set a failure.
            TuttoOK = 1

            MsgErrore = Nothing


            Select Case op
                Case "1"    '-- LEGGO LIVELLI NATATORI
                    SQLQ = "SELECT Cd_LivNatatorio, Descrizione " & _
                           " FROM Anagrafica_Livelli_Natatori " & _
                           " ORDER BY Descrizione"

                    rdr = GetReaderFromSQL(SQLQ)
                    If rdr.HasRows = True Then
                        Do While rdr.Read
                            StringaXML += "<LIVELLO>"
                            StringaXML += "<ID>" & BW_CStr(rdr("Cd_LivNatatorio")) & "</ID>"
                            ' CDATA lets descriptions containing < or & pass through without
                            ' breaking the XML.
                            StringaXML += "<DESCRIZI><![CDATA[" & StringaZeroSeNullo(rdr("Descrizione")) & "]]></DESCRIZI>"
                            StringaXML += "</LIVELLO>"
                        Loop
                    Else
                        ' An empty level table is reported as a failure rather than as an empty
                        ' list.
                        MsgErrore = "Attenzione! Livelli natatori non gestiti. Operazione annullata."
                        TuttoOK = False
                    End If

                    rdr.Close()

                Case "2"    '-- CANCELLA LIVELLO NATATORIO CLIENTE
                    ' When ID is empty, nothing is deleted and ESITO still reports success.
                    If Not Nullo_Vuoto(ID) Then
                        SQLQ = "DELETE" & _
                               " FROM Clienti_Livelli_Natatori " & _
                               " WHERE Codice_Cliente=" & CChrQ(Cliente) & _
                               " AND ID=" & Val(ID)
                        RunCommandFromSQL(SQLQ)
                    End If

                Case "3"    '-- AGGIUNGI LIVELLO NATATORIO CLIENTE
                    ' The level and the reference date are required, while Notes may be empty and
                    ' is stored as given.
                    If ((Not Nullo_Vuoto(IDLivello)) And (Not Nullo_Vuoto(Datarif))) Then
                        SQLQ = "INSERT INTO Clienti_Livelli_Natatori (Codice_Cliente, Cd_LivNatatorio, Data_Reg, [Note]) " & _
                               " VALUES (" & CChrQ(Cliente) & ", " & Val(IDLivello) & ", " & Data_SqlQ(Datarif) & ", " & CChrQ(Notes) & ")"
                        RunCommandFromSQL(SQLQ)
                    Else
                        MsgErrore = "Attenzione! Impostare i dati obbligatori. Operazione annullata."
                        TuttoOK = False
                    End If

            End Select

        Catch ex As Exception
            TuttoOK = False
            MsgErrore = ex.Message.ToString

            Dim StringaLog As String = "Funzione: " & NomeFunzione & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore
            WriteLog(StringaLog)

        Finally
            ' A successful listing looks like
            ' <LIVELLINAT><LIVELLO>…</LIVELLO><ESITO>…</ESITO><ERRMSG><![CDATA[]]></ERRMSG></LIVELLINAT>.
            StringaXML += "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            StringaXML += "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
            StringaXML += "</LIVELLINAT>"
            Gestione_Livelli_Natatori = StringaXML
            rdr = Nothing

            ' Unlike Annulla_Utilizzo_MoneyCard, this function closes the shared connection, and
            ' the next call reopens it through the state check at its start.
            If cnGlob.State = ConnectionState.Open Then
                cnGlob.Close()
            End If

        End Try
    End Function

End Class
