' Searches the Anagrafica_Clienti table for customers matching any combination of surname, first
' name, birth date and tax code, and returns the matches as an XML string. The query is built by
' appending one parameterized condition per non-empty criterion, then run on the shared connection
' cnGlob, which is opened here if needed and closed again in Finally. Each row becomes a CLIENTE
' element; the shared TuttoOK and MsgErrore fields carry the outcome and are appended as ESITO and
' ERRMSG to close the ELENCO envelope.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Data.OleDb
Imports System.Math
Imports System.Net.Mail
Imports MailKit.Security
Imports System.Web.Script.Serialization
Imports System.ServiceModel.Configuration
Imports MimeKit
Imports MailKit.Net.Smtp
Imports MailKit
Imports WcfAldelix2022.clsUtility
Imports WcfAldelix2022.clsImportExport
Imports WcfFE

Partial Public Class clsWebClass


    Public Function Ricerca_Cliente_Addetto(ByRef Cognome As String, ByRef Nome As String, ByRef Data_Nascita As String, ByRef CF As String) As String
        Dim strSQL As String
        Dim DStr As String = "Ricerca_Cliente_Addetto"
        Dim rec As SqlDataReader
        Dim RitornoStringa As String
        ID_Sessione = Genera_Random()
        Dim mynomesessione As String = " ID_Sessione=" & ID_Sessione
        Dim OggiStr As Date
        OggiStr = Today
        RitornoStringa = "<ELENCO>"
        Try
            ' The shared connection is reused when already open; otherwise it is given the
            ' connection string and opened.
            If cnGlob.State <> ConnectionState.Open Then
                cnGlob.ConnectionString = strConnection
                cnGlob.Open()
            End If
            ' The status is reset to success on each call, so a failure left by an earlier call is
            ' not reported again.
            TuttoOK = 1
            MsgErrore = Nothing

            Dim cmd As New SqlCommand()
            ' WHERE (1=1) lets every optional filter below start with AND. With all four criteria
            ' empty, every customer is returned.
            strSQL = "SELECT Anagrafica_Clienti.Codice_Cliente, Anagrafica_Clienti.Cognome, Anagrafica_Clienti.Nome, Anagrafica_Clienti.Data_Nascita, " &
               "Anagrafica_Clienti.Codice_Fisc " &
               " FROM Anagrafica_Clienti " &
               " WHERE (1=1)"
            ' For example, Cognome "Rossi" with the other criteria empty adds one condition and
            ' one parameter before ORDER BY.
            If Not Nullo_Vuoto(Cognome) Then
                strSQL = strSQL & " AND Anagrafica_Clienti.Cognome=@Cognome"
                cmd.Parameters.AddWithValue("@Cognome", Cognome)
            End If
            If Not Nullo_Vuoto(Nome) Then
                strSQL = strSQL & " AND Anagrafica_Clienti.Nome=@Nome"
                cmd.Parameters.AddWithValue("@Nome", Nome)
            End If
            If Not Nullo_Vuoto(Data_Nascita) Then
                strSQL = strSQL & " AND Anagrafica_Clienti.Data_Nascita=@Data_Nascita"
                ' CDate parses the text by the current culture; an unparsable date throws and ends
                ' in the Catch block with ESITO 0.
                cmd.Parameters.AddWithValue("@Data_Nascita", CDate(Data_Nascita))
            End If
            If Not Nullo_Vuoto(CF) Then
                strSQL = strSQL & " AND Anagrafica_Clienti.Codice_Fisc=@Codice_Fisc"
                cmd.Parameters.AddWithValue("@Codice_Fisc", CF)
            End If
            strSQL = strSQL & " ORDER BY Anagrafica_Clienti.Cognome, Anagrafica_Clienti.Nome"

            cmd.CommandText = strSQL
            cmd.Connection = cnGlob
            cmd.CommandTimeout = 30
            rec = cmd.ExecuteReader()
            ' An empty result is reported as a failure (ESITO 0) with a warning message, not as an
            ' empty list.
            If rec.HasRows Then
                While rec.Read()
                    Dim DataEdit As String = ""
                    ' Birth dates are sent as dd/MM/yyyy text, or as an empty element when null.
                    If Not Nullo_Vuoto(rec.Item("Data_Nascita")) Then
                        DataEdit = Format(rec.Item("Data_Nascita"), "dd/MM/yyyy")
                    End If
                    RitornoStringa = RitornoStringa & "<CLIENTE>" &
                            "<CODICE><![CDATA[" & StringaZeroSeNullo(rec.Item("Codice_Cliente")) & "]]></CODICE>" &
                            "<COGNOME><![CDATA[" & StringaZeroSeNullo(rec.Item("Cognome")) & "]]></COGNOME>" &
                            "<NOME><![CDATA[" & StringaZeroSeNullo(rec.Item("Nome")) & "]]></NOME>" &
                            "<DATANASCITA>" & StringaZeroSeNullo(DataEdit) & "</DATANASCITA>" &
                            "<CF><![CDATA[" & StringaZeroSeNullo(rec.Item("Codice_Fisc")) & "]]></CF>"
                    RitornoStringa = RitornoStringa & "</CLIENTE>"
                End While
            Else
                TuttoOK = 0
                MsgErrore = "Attenzione! Nessun utente trovato."
            End If
            rec.Close()

        Catch ex As Exception
            ' Any exception sets ESITO to 0 and returns the exception message while also writing
            ' it to the log.
            TuttoOK = 0
            MsgErrore = ex.Message.ToString
            Dim MsgT = "Funzione: " & DStr & " Numero errore: " & Err.Number & " Messaggio errore: " & MsgErrore
            'Inserisce un file di testo nella cartella di esecuzione
            WriteLog(MsgT)
        Finally
            ' These closing tags are added on every path, so the caller always gets ESITO and
            ' ERRMSG even after an error.
            RitornoStringa = RitornoStringa & "<ESITO>" & BW_CStr(TuttoOK) & "</ESITO>"
            RitornoStringa = RitornoStringa & "<ERRMSG><![CDATA[" & MsgErrore & "]]></ERRMSG>"
            RitornoStringa = RitornoStringa & "</ELENCO>"
            Ricerca_Cliente_Addetto = RitornoStringa
            rec = Nothing
            ' Closing here means the next call reopens the shared connection at the top.
            If cnGlob.State = ConnectionState.Open Then
                cnGlob.Close()
            End If
        End Try
    End Function

End Class
