Imports System.Web
Imports System.ServiceModel.Web
Imports System.Data
Imports System.Data.SqlClient
Imports System.Runtime.InteropServices
Imports System.Web.Script.Serialization
Imports System.Security.Cryptography


Partial Public Class clsWebClass



    Public Function Ins_Canc_Appuntamento(ByRef op As String, ByRef Addetto As String, ByRef DataAttivita As String, ByRef DaOre As String, ByRef AOre As String, ByRef Descrizi As String, ByRef IDAgenda As String) As String
        '---------------------------------------------------------------------------------------------------------
        'inserimento di un intervallo di indisponibilità (op=1) nello spazio dell'addetto per la data richiesta
        'o cancellazione di un appuntamento inserito manualmente (op=2)
        'Op: input
        '1) "1" inserimento di un intervallo di indisponibilità
        '2) "2" cancellazione di un appuntamento inserito manualmente 
        'Addetto: input: stringa "CO2" oppure "IS4", codice addetto
        'Se ISxxxx, allora Istruttore
        'Se COxxxx, allora Consulente
        'Se MExxxx, allora Medico
        'Se FIxxxx, allora Fisioterapista
        'Se ETxxxx, allora Estetista
        'DataAttivita: input: stringa del tipo "DD/MM/YYYY", data del giorno in cui inserire l'intervallo
        'DaOre: input: stringa HH.MM
        'AOre: input: stringa HH.MM
        'Descrizi, input: stringa, Descrizione
        'IDAgenda: stringa, oppure nothing, chiave appuntamento per cancellazione
        '---------------------------------------------------------------------------------------------------------
        'output xml-like
        '1) ESITO, 1 se tutto ok, 0 in caso di errore
        '2) ERRMSG, descrizione errore, se prevista
        '---------------------------------------------------------------------------------------------------------

        Dim sSQL As String
        Dim nomeCampoCodice As String
        Dim nomeTabellaAgenda As String
        Dim nomeTabellaAnagrafica As String
        Dim rec As SqlDataReader
        Dim manuale As Object
        Dim provenienza As Object
        Dim IDCorsoLezione As Object
        Dim Indisponibile As Object
        Dim DataIndisponibile As Object
        Dim TPermParm As Object
        Dim KeyAgenda As Integer

        Const RoutineName As String = "Ins_Canc_Appuntamento"

        'gestione degli errori
        'ATTENZIONE: le parti che NON prevedono ritorno di valori vanno qua
        'le parti che prevedono ritorno di valori vanno circondate da Inizio e Fine
        Try
            'apro la connessione se chiusa
            If Not cnGlob.State = ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If

            TPermParm = 1

            'variabili standard all'inizio di tutte le function
            'inizio routine
            modCommonFun.TuttoOK = 1
            modCommonFun.MsgErrore = Nothing
            'inizio blocco
            Semaphore(101, 1)
            TPermParm = 2

            Select Case Left(Addetto, 2)
                'da Addetto, risalgo all'addetto partendo dal codice operatore
                'carico le variabili
                Case "CO"
                    nomeCampoCodice = "Codice_Consulente"
                    nomeTabellaAgenda = "Agenda_Consulente"
                    nomeTabellaAnagrafica = "Anagrafica_Consulenti"
                Case "IS"
                    nomeCampoCodice = "Codice_Istruttore"
                    nomeTabellaAgenda = "Agenda_Istruttore"
                    nomeTabellaAnagrafica = "Anagrafica_Istruttori"
                Case "ME"
                    nomeCampoCodice = "Codice_Medico"
                    nomeTabellaAgenda = "Agenda_Medico"
                    nomeTabellaAnagrafica = "Anagrafica_Medici"
                Case "FI"
                    nomeCampoCodice = "Codice_Fisioterapista"
                    nomeTabellaAgenda = "Agenda_Fisioterapista"
                    nomeTabellaAnagrafica = "Anagrafica_Fisioterapisti"
                Case "ET"
                    nomeCampoCodice = "Codice_Estetista"
                    nomeTabellaAgenda = "Agenda_Estetista"
                    nomeTabellaAnagrafica = "Anagrafica_Estetisti"
            End Select

            Select Case op
                Case "1"
                    'Prima rilevo le caratteristiche dell'addetto richiesto
                    sSQL = "SELECT TOP 1 Indisponibile, Data_Indisponibile  FROM " & nomeTabellaAnagrafica & " WHERE " & nomeCampoCodice & _
                        "=" & CChrQ(Addetto)
                    rec = GetReaderFromSQL(sSQL, Nothing, 30)
                    If rec.HasRows = True Then
                        Do While rec.Read
                            Indisponibile = rec.Item("Indisponibile")
                            DataIndisponibile = rec.Item("Data_Indisponibile")
                            If Nullo_Vuoto(DataIndisponibile) = 0 Then
                                Exit Do
                            End If
                            DataIndisponibile = Today
                            Exit Do
                        Loop
                    End If
                    rec.Close()
                    'Preso in inizio del blocco Indisponibile, DataIndisponibile in anagrafica addetto
                    'se segnato indisponibile e la data indicata è maggiore o uguale alla data di indisponibilità
                    If Indisponibile And CDate(DataAttivita) >= DataIndisponibile Then
                        MsgErrore = "Attenzione! Nel periodo indicato non è possibile inserire appuntamenti."
                        TuttoOK = 0
                    End If

                    If TuttoOK = 0 Then
                        Exit Select
                    End If
                    sSQL = "INSERT INTO " & nomeTabellaAgenda & " (" & nomeCampoCodice & ", Data_Appuntamento, DaOre, AOre, Descrizione, Manuale) " & _
                        " VALUES (" & CChrQ(Addetto) & ", " & Data_SqlQ(DataAttivita) & ", " & Ora_SqlQ(DaOre) & ", " & Ora_SqlQ(AOre) & ", " & CChrQ(Descrizi) & ", -1)"
                    RunCommandFromSQL(sSQL, Nothing, 30)

                Case "2"
                    KeyAgenda = CInt(CLng(IDAgenda))
                    If Left(Addetto, 2) = "CO" Then
                        sSQL = "SELECT TOP 1 Manuale, 0 AS IDProv, ID_PivotPrenotazione  FROM " & nomeTabellaAgenda & " WHERE ID=" & CInt(KeyAgenda)
                    Else
                        sSQL = "SELECT TOP 1 Manuale, IDProv, ID_PivotPrenotazione  FROM " & nomeTabellaAgenda & " WHERE ID=" & CInt(KeyAgenda)
                    End If
                    rec = GetReaderFromSQL(sSQL, Nothing, 30)
                    If rec.HasRows = True Then
                        Do While rec.Read
                            manuale = rec.Item("Manuale")
                            provenienza = rec.Item("IDProv")
                            IDCorsoLezione = rec.Item("ID_PivotPrenotazione")
                            Exit Do
                        Loop
                    Else
                        MsgErrore = "Attenzione! L'appuntamento selezionato non è cancellabile."
                        TuttoOK = 0
                    End If
                    rec.Close()
                    If TuttoOK <> 0 AndAlso ((manuale = 0) Or (provenienza <> 0) Or (IDCorsoLezione <> 0)) Then
                        MsgErrore = "L'appuntamento è stato inserito dal calendario Corsi/Servizi. Impossibile eliminare!"
                        TuttoOK = 0
                    End If
                    If TuttoOK Then
                        'cancello direttamente l'appuntamento
                        sSQL = "DELETE FROM " & nomeTabellaAgenda & " WHERE ID=" & KeyAgenda
                        RunCommandFromSQL(sSQL, Nothing, 30)
                    End If
            End Select


            'variabili standard alla fine di tutte le function
            'fine blocco
            Semaphore(101, 0)
            TPermParm = 1

            Exit Function


        Catch ex As Exception
            'variabili standard in caso di errore in tutte le function
            modCommonFun.TuttoOK = 0
            modCommonFun.MsgErrore = ex.Message.ToString
            If TPermParm = 2 Then
                'fine blocco
                Semaphore(101, 0)
            End If
            'fine routine
            modCommonFun.WriteLog("Funzione: " & RoutineName & " Numero errore: " & Err.Number & " Messaggio errore: " & modCommonFun.MsgErrore)

        Finally
            Ins_Canc_Appuntamento = "<APPUNTAMENTO>" & "<ESITO>" & modCommonFun.BW_CStr(TuttoOK) & "</ESITO>" & "<ERRMSG><![CDATA[" & _
            MsgErrore & "]]></ERRMSG>" & "</APPUNTAMENTO>"
            rec = Nothing
            If cnGlob.State = ConnectionState.Open Then cnGlob.Close()
        End Try

    End Function


End Class
