' Builds the receipt label for one payment movement by reading every movement of type 8 or 14 in
' its transaction, in due-date then ID order, and finding where the movement falls among them. The
' label joins the payment type name, the installment number and a deposit or fully paid suffix.
' Errors are written to LogFile, and the function then returns Nothing.
Imports System.Data.SqlClient
Imports Microsoft.Reporting.WinForms
Imports System.Drawing.Imaging
Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    Public Function Des_Ricevuta(Cd_Transazione As Integer, ID_Movimento As Integer) As String
        Try
            Dim strRicevuta As String

            ' A missing or zero transaction is labelled as a single, fully paid first installment
            ' without querying.
            If Nullo_Vuoto(Cd_Transazione) = True Or Cd_Transazione = 0 Then
                strRicevuta = "1° RATA - A SALDO"
                Return strRicevuta
            End If

            strRicevuta = ""
            Dim Rata As Integer = 1
            Dim Pos As Integer = 0
            Dim Pagato_SQL As Boolean = True
            Dim Acconto As Boolean = False

            strSQL = "SELECT PN_Movimenti.ID, PN_Movimenti.Pagato, PN_Movimenti.Tipologia, Tabella_Pagamento.Pagamento " _
                & " FROM PN_Movimenti INNER JOIN Gestione_Pagamenti ON PN_Movimenti.CodiceN=Gestione_Pagamenti.ID INNER JOIN Tabella_Pagamento ON Gestione_Pagamenti.Tipo_Scadenza=Tabella_Pagamento.Cd_Pagamento " _
                & " WHERE PN_Movimenti.Tipologia In (8, 14) AND PN_Movimenti.Cd_Transazione=" & Num_SqlQ(Cd_Transazione) _
                & " ORDER BY Gestione_Pagamenti.Scadenza_Pagamento, PN_Movimenti.ID"

            Using DTReader As SqlDataReader = GetReaderFromSQL(strSQL, 30)

            If (DTReader.HasRows) Then
                While (DTReader.Read())

                    ' An unpaid row anywhere in the transaction, before or after the target,
                    ' blocks the " - A SALDO" suffix.
                    If Not DTReader("Pagato") Then Pagato_SQL = False

                    If DTReader("ID") = ID_Movimento Then
                        strRicevuta = strRicevuta & DTReader("Pagamento")
                        Pos = Rata
                        If DTReader("Tipologia") = 14 Then Acconto = True
                    Else
                        ' Type 14 rows are not counted as installments, so with rows typed 8, 14,
                        ' 8 the third row gets Pos 2.
                        If DTReader("Tipologia") <> 14 Then Rata += 1
                    End If

                End While
            End If

            DTReader.Close()
            End Using

            ' Pos stays 0 when ID_Movimento is not among the rows, so an empty string is returned.
            If Pos > 0 Then
                ' For example, Pos 2 with all rows paid gives the payment name followed by "  2°
                ' RATA - A SALDO"; a deposit row gets only " - ACCONTO".
                If Acconto = False Then strRicevuta = strRicevuta & "  " & CStr(Pos) & "° RATA"
                If Acconto = True Then
                    strRicevuta = strRicevuta & " - ACCONTO"
                ElseIf Pagato_SQL = True Then
                    strRicevuta = strRicevuta & " - A SALDO"
                End If
            End If

            Return strRicevuta

        Catch ex As Exception
            WriteToFile(Now.ToString & " - Errore funzione " & System.Reflection.MethodBase.GetCurrentMethod.ToString & ": " & ex.Message & vbNewLine, LogFile)
        End Try
    End Function


End Class
