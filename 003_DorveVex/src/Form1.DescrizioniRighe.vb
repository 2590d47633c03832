Partial Public Class Form1
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Text of a sale line for the receipt's VAT rows: the DesVendita of the Gestione_Vendite row of the transaction
    ''' with that type and code (Tipologia 0 is a package, whose code is ID_Pacchetto).
    ''' </summary>
    Public Function Descrizione_Transazione(Cd_Transazione As Integer, Tipologia As Integer, Codice As Object, op As Integer) As String
        Dim strSelect As String
        Try
            If Tipologia = 0 Then
                strSelect = "SELECT TOP 1 DesVendita FROM Gestione_Vendite WHERE Cd_Transazione=@Cd_Transazione AND ID_Pacchetto=@Codice"
            Else
                strSelect = "SELECT TOP 1 DesVendita FROM Gestione_Vendite WHERE Cd_Transazione=@Cd_Transazione AND Tipologia=@Tipologia AND Codice=@Codice AND ID_Pacchetto=0"
            End If
            Using Sql As New SqlCommand(strSelect, dbConnection)
                Sql.Parameters.AddWithValue("@Cd_Transazione", Cd_Transazione)
                Sql.Parameters.AddWithValue("@Tipologia", Tipologia)
                Sql.Parameters.AddWithValue("@Codice", Codice)
                Return If(Sql.ExecuteScalar(), "").ToString
            End Using

        Catch ex As Exception
            WriteToFile(Now.ToString & " - Errore funzione " & System.Reflection.MethodBase.GetCurrentMethod.ToString & ": " & ex.Message & vbNewLine, LogFile)
        End Try
    End Function

    ''' <summary>
    ''' Where a receipt line comes from: the description of the sale that the movement ID_Movimento belongs to.
    ''' </summary>
    Public Function Descrizione_Riga_RI(Codice_Struttura As Object, Tipologia As Integer, ID_Movimento As Integer) As String
        Dim strSelect As String
        Try
            strSelect = "SELECT TOP 1 Gestione_Vendite.DesVendita " &
                " FROM PN_Movimenti INNER JOIN Gestione_Vendite ON PN_Movimenti.Cd_Transazione=Gestione_Vendite.Cd_Transazione " &
                " WHERE PN_Movimenti.ID=@ID_Movimento"
            Using Sql As New SqlCommand(strSelect, dbConnection)
                Sql.Parameters.AddWithValue("@ID_Movimento", ID_Movimento)
                Return If(Sql.ExecuteScalar(), "").ToString
            End Using

        Catch ex As Exception
            WriteToFile(Now.ToString & " - Errore funzione " & System.Reflection.MethodBase.GetCurrentMethod.ToString & ": " & ex.Message & vbNewLine, LogFile)
        End Try
    End Function

    ''' <summary>
    ''' Where an invoice line comes from: the manual description when the line has one, else the description of the
    ''' sale that the movement belongs to, as for receipts.
    ''' </summary>
    Public Function Descrizione_Riga_FA(Codice_Prodotto As Object, Tipologia As Integer, ID_Movimento As Integer, DesManuale As Object) As String
        If Not Nullo_Vuoto(DesManuale) Then Return DesManuale.ToString
        Return Descrizione_Riga_RI(Codice_Prodotto, Tipologia, ID_Movimento)
    End Function

    ''' <summary>
    ''' Runs one statement of the new code on dbConnection, its values bound in order as @p0, @p1, ...: a SELECT gives its
    ''' first value, any other statement the rows it affected. Errors are logged as DCountQ and RunCommandFromSQL log theirs.
    ''' </summary>
    Private Function ParamRun(strSQL As String, ParamArray values() As Object) As Object
        Try
            Using Sql As New SqlCommand(strSQL, dbConnection)
                For i As Integer = 0 To UBound(values)
                    Sql.Parameters.AddWithValue("@p" & i, values(i))
                Next
                If strSQL.StartsWith("SELECT") Then Return Sql.ExecuteScalar()
                Return Sql.ExecuteNonQuery()
            End Using

        Catch ex As Exception
            WriteToFile(Now.ToString & " - Errore funzione " & System.Reflection.MethodBase.GetCurrentMethod.ToString & ": " & ex.Message & vbNewLine, LogFile)
        End Try
    End Function


End Class
