' Test aid: runs CyriZo's window in this process through the program's own entry point (modStart.Main), on a UI thread
' of its own, and works it as a user would: clicks run on that thread, message boxes are answered as told, a dialog the
' program opens is filled in and confirmed.

Public Class Window
    Implements IDisposable

    Private ReadOnly ui As Thread
    Private ReadOnly watcher As Thread
    Private stopping As Boolean
    Public ReadOnly Form As frmMain
    ''' <summary>The answer given to the next message boxes (Yes or No; a box with only OK gets OK).</summary>
    Public Answer As DialogResult = DialogResult.Yes
    ''' <summary>The text of every message box shown.</summary>
    Public ReadOnly Messages As New List(Of String)
    ''' <summary>Text typed into an input box.</summary>
    Public InputText As String = Nothing

    Public Sub New(db As String)
        Dim before = Application.OpenForms.Cast(Of Form)().ToArray()
        ui = New Thread(Sub() modStart.Main({ConnStr(db) & ";Persist Security Info=True"}))
        ui.SetApartmentState(ApartmentState.STA)
        ui.IsBackground = True
        ui.Start()
        Form = WaitFor(Of frmMain)(before)
        Dim until = Now.AddSeconds(60)
        ' Load ends by writing today's date in the status bar.
        Dim loaded = FormatDateTime(Today, DateFormat.LongDate)
        Do While Form.slToday.Text <> loaded AndAlso Now < until AndAlso ui.IsAlive
            Thread.Sleep(100)
        Loop
        Assert.Equal(loaded, Form.slToday.Text)
        watcher = New Thread(AddressOf Watch)
        watcher.IsBackground = True
        watcher.Start()
    End Sub

    ''' <summary>Runs an action on the window's thread and waits for it (message boxes it raises are answered meanwhile).</summary>
    Public Sub [Do](action As Action)
        Form.Invoke(action)
    End Sub

    ''' <summary>Waits for an open form of that type.</summary>
    Public Function WaitFor(Of T As Form)(Optional before As Form() = Nothing) As T
        Dim until = Now.AddSeconds(60)
        Do While Now < until
            Dim f = Application.OpenForms.Cast(Of Form)().ToArray().OfType(Of T)().FirstOrDefault(Function(x) before Is Nothing OrElse Not before.Contains(x))
            If f IsNot Nothing AndAlso f.IsHandleCreated Then Return f
            Thread.Sleep(100)
        Loop
        Throw New TimeoutException(GetType(T).Name & " did not open")
    End Function

    ''' <summary>Starts an action that opens a modal dialog, lets the test work the dialog on its thread, and waits for the action to end.</summary>
    Public Sub WithDialog(Of T As Form)(opener As Action, work As Action(Of T))
        Dim r = Form.BeginInvoke(opener)
        Dim d = WaitFor(Of T)()
        Thread.Sleep(300)
        d.Invoke(Sub() work(d))
        Form.EndInvoke(r)
    End Sub

    Private Sub Watch()
        Do Until stopping
            For Each f As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                Dim box As Form = f
                If box.GetType().Name = "MessageBoxForm" AndAlso box.IsHandleCreated AndAlso box.Visible AndAlso box.Tag Is Nothing Then
                    box.Tag = "answered"
                    Dim bt = box.GetType()
                    SyncLock Messages
                        Messages.Add(CStr(bt.GetProperty("UIAMessage", BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(box)))
                    End SyncLock
                    Dim buttons = CType(bt.GetField("msgbox_buttons", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(box), MessageBoxButtons)
                    Dim click = If(buttons = MessageBoxButtons.YesNo OrElse buttons = MessageBoxButtons.YesNoCancel, If(Answer = DialogResult.Yes, "YesClick", "NoClick"), "OkClick")
                    box.BeginInvoke(New MethodInvoker(Sub() bt.GetMethod(click, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(box, {box, EventArgs.Empty})))
                ElseIf InputText IsNot Nothing AndAlso Not f.GetType().Assembly Is GetType(frmMain).Assembly AndAlso f.GetType().Name <> "MessageBoxForm" AndAlso f.IsHandleCreated AndAlso f.Visible AndAlso f.Tag Is Nothing Then
                    Dim boxes = AllControls(f).OfType(Of TextBox)().ToList()
                    Dim ok = AllControls(f).OfType(Of Button)().FirstOrDefault(Function(b) b.DialogResult = DialogResult.OK OrElse b.Text.Replace("&", "") = "OK")
                    If boxes.Count = 1 AndAlso ok IsNot Nothing Then
                        f.Tag = "answered"
                        Dim text = InputText
                        f.BeginInvoke(New MethodInvoker(Sub()
                                                            boxes(0).Text = text
                                                            ok.PerformClick()
                                                        End Sub))
                    End If
                End If
            Next
            Thread.Sleep(200)
        Loop
    End Sub

    Private Shared Function AllControls(c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control)().SelectMany(Function(x) {x}.Concat(AllControls(x)))
    End Function

    ''' <summary>The grid rows of the mailing list: "code|name|surname|email|flag".</summary>
    Public Function MailingRows() As List(Of String)
        Dim rows As New List(Of String)
        [Do](Sub()
                 For Each r As DataGridViewRow In Form.dgvAldelixContactsList.Rows
                     rows.Add(String.Join("|", r.Cells(2).Value, r.Cells(3).Value, r.Cells(4).Value, r.Cells(5).Value, CBool(r.Cells(1).Value)))
                 Next
             End Sub)
        Return rows
    End Function

    ''' <summary>Opens the campaign tab and shows every campaign ("Visualizza").</summary>
    Public Sub ShowCampaigns()
        [Do](Sub()
                 Form.TabControl1.SelectedTab = Form.TabPage3
                 Form.btnViewAllCampaigns.PerformClick()
             End Sub)
    End Sub

    ''' <summary>Selects the campaign row with that title in the campaign grid, as a click on it does.</summary>
    Public Sub SelectCampaign(title As String)
        [Do](Sub()
                 Form.TabControl1.SelectedTab = Form.TabPage3
                 Dim row = Form.dgvCampaigns.Rows.Cast(Of DataGridViewRow)().FirstOrDefault(Function(r) r.Cells("Title").Value.ToString() = title)
                 If row Is Nothing Then Throw New ArgumentException("no campaign " & title & " in " & String.Join(", ", Form.dgvCampaigns.Rows.Cast(Of DataGridViewRow)().Select(Function(r) r.Cells("Title").Value)))
                 Form.dgvCampaigns.CurrentCell = row.Cells(0)
                 row.Selected = True
             End Sub)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        stopping = True
        Try
            Form.Invoke(Sub() Form.Close())
        Catch
        End Try
        ui.Join(30000)
        modMain.dbConnection.Close()
    End Sub

End Class
