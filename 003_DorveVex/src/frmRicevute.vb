' Renders the receipt report off-screen and saves it as Ricevuta.pdf next to the executable. Load
' reads the receipt lines from wTmp_Righe_Ricevute and binds them to the embedded Ricevute.rdlc,
' passing the header and totals from the _Glo variables as parameters, then renders to PDF. Unlike
' the invoice, each subreport is filled per transaction. SubreportProcessingEvent reads the
' subreport's cd_Transazione parameter and loads only the matching rows of wTmp_CalcoloIva. Both
' work tables must be filled before the form loads, and errors raised in Load go to LogFile
' instead of a message box.
Imports System.Data.SqlClient
Imports Microsoft.Reporting.WinForms
Imports System.IO
Public Class frmRicevute

    Private Sub frmRicevute_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Dim dtb_Righe_Ricevute As New DataTable()
        Dim strSelect As String
        Dim resultBytes As Byte()

        Try

            Me.Visible = False

            ' ***** Righe documento *****
            strSelect = "SELECT Tipologia, Cd_Transazione, Descrizione, Des_Prov, Importo " +
                  " FROM wTmp_Righe_Ricevute"
            ' There is no join or filter here, so every row wTmp_Righe_Ricevute holds at load time
            ' becomes a receipt line.
            Using Sql As New SqlCommand(strSelect, dbConnection)
                Dim Da As New SqlDataAdapter With {
                    .SelectCommand = Sql
                }
                Da.Fill(dtb_Righe_Ricevute)

            End Using

            With ReportViewer1.LocalReport
                ' Clearing first leaves only the fresh table bound. "DataSet1" must match the
                ' dataset name in Ricevute.rdlc.
                .DataSources.Clear()
                .ReportEmbeddedResource = "DorveVex.Ricevute.rdlc"
                .DataSources.Add(New ReportDataSource("DataSet1", dtb_Righe_Ricevute))

            End With

            ' Attached before Render, which is what triggers the subreport callbacks.
            AddHandler ReportViewer1.LocalReport.SubreportProcessing, AddressOf SubreportProcessingEvent

            Dim paramCodice = New ReportParameter("CodicePar", Codice_Glo)
            Me.ReportViewer1.LocalReport.SetParameters(paramCodice)

            Dim paramData_Reg = New ReportParameter("Data_RegPar", Data_Reg_Glo)
            Me.ReportViewer1.LocalReport.SetParameters(paramData_Reg)

            Dim paramDesRagSoc = New ReportParameter("RagSocPar", DesRagSoc_Glo)
            Me.ReportViewer1.LocalReport.SetParameters(paramDesRagSoc)

            Dim paramIntestatario = New ReportParameter("IntestatarioPar", Intestatario_Glo)
            Me.ReportViewer1.LocalReport.SetParameters(paramIntestatario)

            Dim paramNote = New ReportParameter("NotePar", Note_Glo)
            Me.ReportViewer1.LocalReport.SetParameters(paramNote)

            Dim paramNote_Stampa = New ReportParameter("Note_StampaPar", Note_Stampa_Glo)
            Me.ReportViewer1.LocalReport.SetParameters(paramNote_Stampa)

            Dim paramNote_Ente = New ReportParameter("Note_EntePar", Note_Ente_Glo)
            Me.ReportViewer1.LocalReport.SetParameters(paramNote_Ente)

            Dim paramImponibile = New ReportParameter("ImponibilePar", Imponibile_Glo)
            Me.ReportViewer1.LocalReport.SetParameters(paramImponibile)

            Dim paramIva = New ReportParameter("IVAPar", IVA_Glo)
            Me.ReportViewer1.LocalReport.SetParameters(paramIva)


            ' No PagarePar is passed for the receipt. Any parameter Ricevute.rdlc declares without
            ' a default and without a value set here makes Render fail.
            Dim paramTotale = New ReportParameter("TotalePar", Totale_Glo)
            Me.ReportViewer1.LocalReport.SetParameters(paramTotale)

            Dim paramBollo_Des = New ReportParameter("Bollo_DesPar", Bollo_Des_Glo)
            Me.ReportViewer1.LocalReport.SetParameters(paramBollo_Des)

            Dim paramBollo_Importo = New ReportParameter("Bollo_ImportoPar", Bollo_Importo_Glo)
            Me.ReportViewer1.LocalReport.SetParameters(paramBollo_Importo)

            Me.ReportViewer1.RefreshReport()


            ' Creazione PDF
            With ReportViewer1.LocalReport
                Dim mimeType As String
                Dim encoding As String
                Dim extension As String
                Dim streamids As String()
                Dim warnings As Microsoft.Reporting.WinForms.Warning()
                ' Setup the report viewer object and get the array of bytes
                resultBytes = .Render("PDF", "", mimeType, encoding, extension, streamids, warnings)
                ' Deletion runs only after Render has returned the full PDF in memory.
                If My.Computer.FileSystem.FileExists(Application.StartupPath & "\Ricevuta.pdf") Then
                    My.Computer.FileSystem.DeleteFile(Application.StartupPath & "\Ricevuta.pdf")
                End If

                ' A locked Ricevuta.pdf makes the delete or the write fail, and the Catch below
                ' then handles it.
                Using streamToWrite As FileStream = New FileStream(Application.StartupPath & "\Ricevuta.pdf", FileMode.Create)
                    streamToWrite.Write(resultBytes, 0, resultBytes.Length)
                End Using

                ' Both paths end by closing the form. On success the new Ricevuta.pdf is written;
                ' on failure the Catch tries to remove any older one.
                Me.Close()

            End With


        Catch ex As Exception
            ' Failures here are written to LogFile; any older Ricevuta.pdf
            ' is removed so it cannot be used in place of this receipt.
            WriteToFile(Now.ToString + " - Errore funzione " + System.Reflection.MethodBase.GetCurrentMethod().ToString() + ": " & ex.Message + vbCrLf, LogFile)
            Try
                If My.Computer.FileSystem.FileExists(Application.StartupPath & "\Ricevuta.pdf") Then
                    My.Computer.FileSystem.DeleteFile(Application.StartupPath & "\Ricevuta.pdf")
                End If
            Catch exDel As Exception
                WriteToFile(Now.ToString + " - Errore funzione " + System.Reflection.MethodBase.GetCurrentMethod().ToString() + ": " & exDel.Message + vbCrLf, LogFile)
            End Try
            Me.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Runs once per subreport instance during Render. Unlike the invoice handler, it filters by
    ''' the transaction passed to each instance, so each instance receives only that transaction's
    ''' rows.
    ''' </summary>
    Public Sub SubreportProcessingEvent(ByVal sender As Object, ByVal e As SubreportProcessingEventArgs)


        Try
            Dim ds As New DataSet1
            Dim dtb_Pivot_IVA As New DataTable()
            Dim stm_Pivot_IVA As String
            Dim Cd_Transazione As Integer

            ' Values(0) is a string, and assigning it to an Integer converts it, so a non-numeric
            ' value throws and lands in the Catch below. Example: "17" becomes 17, and the query
            ' then ends with Cd_Transazione=17.
            Cd_Transazione = e.Parameters("cd_Transazione").Values(0)

            ' ***** Calcolo IVA *****
            stm_Pivot_IVA = "SELECT Cd_Transazione, DesVendita, Importo, Imponibile, Iva, Aliquota_Iva" +
                           " FROM wTmp_CalcoloIva WHERE Cd_Transazione=" & Cd_Transazione

            Using Sql As New SqlCommand(stm_Pivot_IVA, dbConnection)

                Dim Da As New SqlDataAdapter With {
                    .SelectCommand = Sql
                }
                Da.Fill(dtb_Pivot_IVA)

            End Using

            'Valorizza il secondo sottoreport
            e.DataSources.Add(New ReportDataSource("DataSet1", dtb_Pivot_IVA))

        Catch ex As Exception
            ' The failure is shown but not rethrown, so processing continues without data for this
            ' instance.
            MessageBox.Show(ex.Message, My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

End Class
