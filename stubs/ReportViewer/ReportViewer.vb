' Stand-in for Microsoft.Reporting.WinForms (the report viewer control and its local report renderer), which no
' registry serves. Only the members DorveVex calls: ReportViewer.LocalReport/RefreshReport, LocalReport with its data
' sources, parameters, SubreportProcessing event and Render("PDF"). Render reads the .rdlc named by
' ReportEmbeddedResource from the program's resources and writes a plain PDF (through PdfSharpCore) with the report's
' name, its parameters, the rows of its data set and the rows handed back for each subreport.

Public Class ReportViewer
    Inherits System.Windows.Forms.Control

    Private ReadOnly _localReport As New LocalReport

    Public ReadOnly Property LocalReport As LocalReport
        Get
            Return _localReport
        End Get
    End Property

    ''' <summary>The viewer shows nothing on screen; the report is produced by LocalReport.Render.</summary>
    Public Sub RefreshReport()
        Invalidate()
    End Sub

End Class

Public Class ReportDataSource

    Public Sub New()
    End Sub

    Public Sub New(name As String, value As Object)
        Me.Name = name
        Me.Value = value
    End Sub

    Public Property Name As String
    Public Property Value As Object

End Class

Public Class ReportParameter

    Public Sub New(name As String, value As String)
        Me.Name = name
        Values.Add(value)
    End Sub

    Public Property Name As String
    Public ReadOnly Property Values As New List(Of String)

End Class

Public Class Warning
    Public Property Message As String
End Class

Public Delegate Sub SubreportProcessingEventHandler(sender As Object, e As SubreportProcessingEventArgs)

Public Class SubreportProcessingEventArgs
    Inherits EventArgs

    Public Sub New(reportPath As String, parameters As Dictionary(Of String, ReportParameter))
        Me.ReportPath = reportPath
        Me.Parameters = parameters
    End Sub

    Public ReadOnly Property ReportPath As String
    Public ReadOnly Property Parameters As Dictionary(Of String, ReportParameter)
    Public ReadOnly Property DataSources As New Collection(Of ReportDataSource)

End Class

Public Class LocalReport

    Private ReadOnly _parameters As New Dictionary(Of String, ReportParameter)(StringComparer.OrdinalIgnoreCase)

    Public Property ReportEmbeddedResource As String
    Public ReadOnly Property DataSources As New Collection(Of ReportDataSource)
    Public Event SubreportProcessing As SubreportProcessingEventHandler

    Public Sub SetParameters(parameter As ReportParameter)
        Dim names = Layout().Descendants().Where(Function(x) x.Name.LocalName = "ReportParameter").Select(Function(x) CStr(x.Attribute("Name")))
        If Not names.Contains(parameter.Name, StringComparer.OrdinalIgnoreCase) Then
            Throw New ArgumentException("The report parameter '" & parameter.Name & "' is not defined in " & ReportEmbeddedResource & ".")
        End If
        _parameters(parameter.Name) = parameter
    End Sub

    Public Function Render(format As String, deviceInfo As String, ByRef mimeType As String, ByRef encoding As String,
                           ByRef fileNameExtension As String, ByRef streams() As String, ByRef warnings() As Warning) As Byte()
        ' Any format other than PDF throws here, whereas the real LocalReport also renders Excel,
        ' Word and image output.
        If Not String.Equals(format, "PDF", StringComparison.OrdinalIgnoreCase) Then
            Throw New NotSupportedException("Only PDF rendering is available: " & format)
        End If
        Dim rdl = Layout()
        Dim lines As New List(Of String)
        lines.Add(ReportEmbeddedResource)
        lines.Add("")
        For Each p In rdl.Descendants().Where(Function(x) x.Name.LocalName = "ReportParameter")
            Dim name = CStr(p.Attribute("Name"))
            ' A parameter that was never set prints as empty, whereas the real renderer would use
            ' the default value the .rdlc gives it.
            Dim value = If(_parameters.ContainsKey(name), String.Join(", ", _parameters(name).Values), "")
            lines.Add(name & ": " & value)
        Next
        ' Main data set: the fields the layout declares, one line per row.
        Dim dataSetName = rdl.Descendants().Where(Function(x) x.Name.LocalName = "DataSet").Select(Function(x) CStr(x.Attribute("Name"))).FirstOrDefault()
        Dim fields = rdl.Descendants().Where(Function(x) x.Name.LocalName = "Field").Select(Function(x) CStr(x.Attribute("Name"))).ToList()
        ' Only the layout's first DataSet is filled from its matching data source, and sources
        ' named for any other data set are ignored; the real renderer binds each data set by name.
        Dim source = DataSources.FirstOrDefault(Function(d) String.Equals(d.Name, dataSetName, StringComparison.OrdinalIgnoreCase))
        Dim table = AsTable(If(source Is Nothing, Nothing, source.Value))
        lines.Add("")
        lines.Add(dataSetName & ":")
        AddRows(lines, table, fields)
        ' Subreports: the handler is asked once per distinct value of each "=Fields!X.Value" parameter.
        For Each sr In rdl.Descendants().Where(Function(x) x.Name.LocalName = "Subreport")
            Dim reportName = sr.Elements().Where(Function(x) x.Name.LocalName = "ReportName").Select(Function(x) x.Value).FirstOrDefault()
            Dim pars = sr.Descendants().Where(Function(x) x.Name.LocalName = "Parameter").ToList()
            Dim calls As New List(Of Dictionary(Of String, ReportParameter))
            If pars.Count = 0 OrElse table Is Nothing Then
                calls.Add(New Dictionary(Of String, ReportParameter)(StringComparer.OrdinalIgnoreCase))
            Else
                Dim seen As New HashSet(Of String)
                For Each r As DataRow In table.Rows
                    Dim args As New Dictionary(Of String, ReportParameter)(StringComparer.OrdinalIgnoreCase)
                    For Each p In pars
                        Dim expr = p.Descendants().Where(Function(x) x.Name.LocalName = "Value").Select(Function(x) x.Value).FirstOrDefault()
                        args(CStr(p.Attribute("Name"))) = New ReportParameter(CStr(p.Attribute("Name")), FieldValue(expr, r))
                    Next
                    Dim key = String.Join(vbTab, args.Values.Select(Function(a) a.Values(0)))
                    If seen.Add(key) Then calls.Add(args)
                Next
            End If
            For Each args In calls
                Dim e As New SubreportProcessingEventArgs(reportName, args)
                RaiseEvent SubreportProcessing(Me, e)
                lines.Add("")
                lines.Add(reportName & String.Concat(args.Values.Select(Function(a) " " & a.Name & "=" & a.Values(0))) & ":")
                For Each ds In e.DataSources
                    AddRows(lines, AsTable(ds.Value), Nothing)
                Next
            Next
        Next
        mimeType = "application/pdf"
        encoding = Nothing
        fileNameExtension = "pdf"
        streams = New String() {}
        ' Warnings always come back empty, whereas the real Render reports the problems it meets
        ' while rendering.
        warnings = New Warning() {}
        Return WritePdf(lines)
    End Function

    Private Function Layout() As XDocument
        Dim asm = If(Assembly.GetEntryAssembly(), Assembly.GetCallingAssembly())
        Using s = asm.GetManifestResourceStream(ReportEmbeddedResource)
            If s Is Nothing Then Throw New FileNotFoundException("Report definition not found: " & ReportEmbeddedResource)
            Return XDocument.Load(s)
        End Using
    End Function

    Private Shared Function AsTable(value As Object) As DataTable
        If TypeOf value Is DataTable Then Return DirectCast(value, DataTable)
        If TypeOf value Is DataView Then Return DirectCast(value, DataView).ToTable()
        Return Nothing
    End Function

    ''' <summary>
    ''' Only the plain =Fields!X.Value form is resolved against the row. Any other expression, even
    ''' a constant like =1, goes to the subreport as its literal text, whereas the real renderer
    ''' evaluates it.
    ''' </summary>
    Private Shared Function FieldValue(expr As String, r As DataRow) As String
        Dim m = System.Text.RegularExpressions.Regex.Match(If(expr, ""), "^=\s*Fields!(\w+)\.Value\s*$")
        If m.Success AndAlso r.Table.Columns.Contains(m.Groups(1).Value) Then Return Convert.ToString(r(m.Groups(1).Value))
        Return If(expr, "")
    End Function

    Private Shared Sub AddRows(lines As List(Of String), table As DataTable, fields As List(Of String))
        If table Is Nothing Then Return
        Dim cols = table.Columns.Cast(Of DataColumn)().Where(Function(c) fields Is Nothing OrElse fields.Contains(c.ColumnName, StringComparer.OrdinalIgnoreCase)).ToList()
        For Each r As DataRow In table.Rows
            lines.Add("  " & String.Join(" | ", cols.Select(Function(c) c.ColumnName & "=" & Convert.ToString(r(c)))))
        Next
    End Sub

    Private Shared Function WritePdf(lines As List(Of String)) As Byte()
        Dim doc As New PdfDocument()
        Dim font As New XFont("DejaVu Sans", 8)
        Dim page As PdfPage = Nothing
        Dim gfx As XGraphics = Nothing
        Dim y As Double = 0
        For Each txt In lines.SelectMany(Function(l) Wrap(l, 120))
            If page Is Nothing OrElse y > page.Height.Point - 40 Then
                If gfx IsNot Nothing Then gfx.Dispose()
                page = doc.AddPage()
                gfx = XGraphics.FromPdfPage(page)
                y = 40
            End If
            gfx.DrawString(txt, font, XBrushes.Black, New XPoint(30, y))
            y += 11
        Next
        If gfx IsNot Nothing Then gfx.Dispose()
        If doc.PageCount = 0 Then doc.AddPage()
        Using ms As New MemoryStream()
            doc.Save(ms, False)
            Return ms.ToArray()
        End Using
    End Function

    Private Shared Iterator Function Wrap(line As String, width As Integer) As IEnumerable(Of String)
        line = If(line, "").Replace(vbCr, "").Replace(vbLf, " ")
        Do While line.Length > width
            Yield line.Substring(0, width)
            line = "    " & line.Substring(width)
        Loop
        Yield line
    End Function

End Class
