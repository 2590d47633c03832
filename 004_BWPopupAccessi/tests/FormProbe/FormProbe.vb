' Test aid for the tray programs (004, 009): starts a WinForms program through its own entry point in this process, so the
' program reads this process's arguments at the same positions as its own, and writes what its open forms show (each
' label's text, each control's colour, whether a picture is loaded) to PROBE_OUT whenever that changes. After
' PROBE_SECONDS it ends the process. PROBE_EXE names the program. PROBE_CLICK ("Item@seconds,...") clicks those menu items
' or buttons of the open forms, as a user would, at those seconds after the start.

Module Probe

    Sub Main(args As String())
        Dim target As Assembly = Assembly.LoadFrom(Environment.GetEnvironmentVariable("PROBE_EXE"))
        Dim outFile As String = Environment.GetEnvironmentVariable("PROBE_OUT")
        Dim seconds As Integer = CInt(Environment.GetEnvironmentVariable("PROBE_SECONDS"))
        Dim watcher As New Thread(Sub() Watch(outFile, seconds))
        watcher.IsBackground = True
        watcher.Start()
        For Each click As String In (If(Environment.GetEnvironmentVariable("PROBE_CLICK"), "")).Split(","c)
            If click.Contains("@") Then
                Dim item As String = click.Split("@"c)(0)
                Dim delay As Integer = CInt(click.Split("@"c)(1)) * 1000
                Dim clicker As New Thread(Sub() ClickAfter(item, delay))
                clicker.IsBackground = True
                clicker.Start()
            End If
        Next
        Dim main As MethodInfo = target.EntryPoint
        main.Invoke(Nothing, If(main.GetParameters().Length = 0, Nothing, New Object() {args}))
    End Sub

    Private Sub Watch(outFile As String, seconds As Integer)
        Dim last As String = ""
        Dim until As Date = Now.AddSeconds(seconds)
        Do While Now < until
            Dim shot As String = Snapshot()
            If shot IsNot Nothing AndAlso shot <> last Then
                File.AppendAllText(outFile, shot & "----" & vbLf)
                last = shot
            End If
            Thread.Sleep(100)
        Loop
        Environment.Exit(0)
    End Sub

    Private Sub ClickAfter(item As String, delay As Integer)
        Thread.Sleep(delay)
        For Each f As Form In Application.OpenForms
            Dim p As PropertyInfo = f.GetType().GetProperty(item, BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic)
            If p IsNot Nothing Then
                Dim target As Object = p.GetValue(f)
                f.BeginInvoke(New MethodInvoker(Sub() CallByName(target, "PerformClick", CallType.Method)))
                Exit For
            End If
        Next
    End Sub

    Private Function Snapshot() As String
        Try
            Dim sb As New StringBuilder
            Dim forms As New List(Of Form)
            For Each f As Form In Application.OpenForms
                forms.Add(f)
            Next
            For Each f As Form In forms
                sb.Append(f.Name).Append(" visible=").Append(f.Visible).Append(vbLf)
                AddControls(sb, f.Name, f.Controls)
            Next
            Return sb.ToString()
        Catch
            Return Nothing
        End Try
    End Function

    Private Sub AddControls(sb As StringBuilder, owner As String, controls As Control.ControlCollection)
        For Each c As Control In controls
            sb.Append(owner).Append(".").Append(c.Name).Append(" visible=").Append(c.Visible)
            sb.Append(" back=").Append(c.BackColor.Name)
            If TypeOf c Is PictureBox Then sb.Append(" image=").Append(DirectCast(c, PictureBox).Image IsNot Nothing)
            sb.Append(" text=").Append(c.Text.Replace(vbCr, "").Replace(vbLf, "\n")).Append(vbLf)
            AddControls(sb, owner, c.Controls)
        Next
    End Sub

End Module
