' Renders the invoice report off-screen and saves it as Fattura.pdf next to the executable. Load
' reads the invoice lines from wTmp_Righe_FA and binds them to the embedded Fatture.rdlc. It
' passes the header and totals held in the _Glo variables as report parameters, then renders to
' PDF. During rendering the report raises SubreportProcessing, and SubreportProcessingEvent
' answers it with VAT totals taken from the same work table. The work table must be filled on
' dbConnection before the form loads, and the form closes itself whether rendering succeeds or
' fails.
Imports System.Data.SqlClient
Imports Microsoft.Reporting.WinForms
Imports System.IO
Public Class frmFatture

    Private Sub frmFatture_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Dim dtb_Righe_Fattura As New DataTable()
        Dim strSelect As String
        Dim resultBytes As Byte()

        Try

            ' The form only hosts ReportViewer1. Hiding it keeps the window from appearing while
            ' the PDF is built, and Load closes it at the end.
            Me.Visible = False

            ' ***** Righe documento *****
            strSelect = "SELECT Imponibile, Iva, Codice, CodiceContatore, wTmp_Righe_FA.ID, Aliquota_IVA, Qta, Prezzo_Unitario, Sconto, Codice_Prodotto, Descrizione, Tipologia, " +
                        "ID_Movimento, wTmp_Righe_FA.Cd_Iva, Cd_Transazione, Codice_Prov, Tabella_IVA.Descrizi AS DesIVA, Notes, Imponibile_L, Iva_L, DesManuale, Des_Prov " +
                        " FROM wTmp_Righe_FA INNER JOIN Tabella_IVA ON wTmp_Righe_FA.Cd_Iva = Tabella_IVA.Cd_IVA"
            ' The inner join drops any line whose Cd_Iva has no match in Tabella_IVA, so such
            ' lines never reach the report. DesIVA gives each line the VAT description from that
            ' table.
            Using Sql As New SqlCommand(strSelect, dbConnection)
                Dim Da As New SqlDataAdapter With {
                    .SelectCommand = Sql
                }
                Da.Fill(dtb_Righe_Fattura)

            End Using

            With ReportViewer1.LocalReport
                ' Clearing first means the report sees only the freshly filled table. "DataSet1"
                ' must match the dataset name declared in Fatture.rdlc, or rendering fails and the
                ' Catch runs.
                .DataSources.Clear()
                .ReportEmbeddedResource = "DorveVex.Fatture.rdlc"
                .DataSources.Add(New ReportDataSource("DataSet1", dtb_Righe_Fattura))

            End With

            ' Must be attached before Render below, since subreports are processed during
            ' rendering and each one gets its rows only from this handler.
            AddHandler ReportViewer1.LocalReport.SubreportProcessing, AddressOf SubreportProcessingEvent

            ' Each SetParameters call sets one parameter by name. A name that Fatture.rdlc does
            ' not declare throws, which sends control to the Catch and leaves no PDF.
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

            Dim paramPagare = New ReportParameter("PagarePar", Pagare_Glo)
            Me.ReportViewer1.LocalReport.SetParameters(paramPagare)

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
                ' Render has already processed the whole report, subreport callbacks included, and
                ' returned the complete PDF in memory. The old file is therefore deleted only once
                ' a new document exists.
                If My.Computer.FileSystem.FileExists(Application.StartupPath & "\Fattura.pdf") Then
                    My.Computer.FileSystem.DeleteFile(Application.StartupPath & "\Fattura.pdf")
                End If
                ' If Fattura.pdf is open elsewhere, the delete or the write fails, and the Catch
                ' below then handles it.
                Using streamToWrite As FileStream = New FileStream(Application.StartupPath & "\Fattura.pdf", FileMode.Create)
                    streamToWrite.Write(resultBytes, 0, resultBytes.Length)
                End Using

                ' Closing from inside Load ends the form as soon as the file is written, so the
                ' result is left in Fattura.pdf.
                Me.Close()

            End With


        Catch ex As Exception
            ' The error is shown to the user rather than logged. Only a failure of the cleanup
            ' below goes to LogFile.
            MsgBox(ex.Message.ToString)
            ' Any older Fattura.pdf is removed so it cannot be mailed in place of this invoice.
            Try
                If My.Computer.FileSystem.FileExists(Application.StartupPath & "\Fattura.pdf") Then
                    My.Computer.FileSystem.DeleteFile(Application.StartupPath & "\Fattura.pdf")
                End If
            Catch exDel As Exception
                WriteToFile(Now.ToString + " - Errore funzione " + System.Reflection.MethodBase.GetCurrentMethod().ToString() + ": " & exDel.Message + vbCrLf, LogFile)
            End Try
            Me.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Called by the LocalReport for each subreport instance while the main report renders. It
    ''' ignores e.Parameters, so every instance receives the same VAT table built from all rows of
    ''' wTmp_Righe_FA.
    ''' </summary>
    Public Sub SubreportProcessingEvent(ByVal sender As Object, ByVal e As SubreportProcessingEventArgs)


        Try
            Dim ds As New DataSet1
            Dim dtb_Pivot_IVA As New DataTable()
            Dim stm_Pivot_IVA As String

            ' ***** Calcolo IVA *****
            stm_Pivot_IVA = "SELECT Codice, CodiceContatore, Cd_Iva, Descrizione AS Descrizi, " +
                            "CASE wTmp_Righe_FA.Sconto WHEN 100 THEN 'Omaggio' ELSE '' END AS Omaggio, " +
                            "ID, CONVERT(decimal(28, 10), SUM(CASE wTmp_Righe_FA.Sconto WHEN 100 THEN wTmp_Righe_FA.Imponibile_L ELSE wTmp_Righe_FA.Imponibile END)) AS TotImp_L, " +
                            "CONVERT(decimal(28, 10), SUM(CASE wTmp_Righe_FA.Sconto WHEN 100 THEN wTmp_Righe_FA.Iva_L ELSE wTmp_Righe_FA.Iva END)) AS TotIva_L, " +
                            "CONVERT(decimal(28, 10), SUM(Imponibile)) AS TotImp, CONVERT(decimal(28, 10), SUM(Iva)) AS TotIva " +
                            " FROM wTmp_Righe_FA " +
                            " GROUP BY Codice, CodiceContatore, Cd_Iva, Descrizione, " +
                            "CASE wTmp_Righe_FA.Sconto WHEN 100 THEN 'Omaggio' ELSE '' END, ID"


            Using Sql As New SqlCommand(stm_Pivot_IVA, dbConnection)
                Dim Da As New SqlDataAdapter With {
                    .SelectCommand = Sql
                }
                Da.Fill(dtb_Pivot_IVA)
            End Using

            'Valorizza il secondo sottoreport
            e.DataSources.Add(New ReportDataSource("DataSet1", dtb_Pivot_IVA))

        Catch ex As Exception
            ' The failure is shown but not rethrown, so control returns to report processing
            ' without data for this subreport instance.
            MessageBox.Show(ex.Message, My.Application.Info.Title, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

End Class
