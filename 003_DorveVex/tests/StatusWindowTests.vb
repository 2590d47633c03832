' The "Gestione Pay" status window that DorveVex.exe shows while it works, seen from the X display the run shares with
' the tests (libX11, which Mono's WinForms itself uses).
Public Class StatusWindowTests

    ''' <summary>
    ''' Sequential layout lets XGetWindowAttributes fill this structure by reference, so the field
    ''' order and sizes must follow Xlib's XWindowAttributes: Integer for its int fields, IntPtr for
    ''' its pointer and long fields.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Private Structure XWindowAttributes
        Public x, y, width, height, border_width, depth As Integer
        Public visual, root As IntPtr
        Public [class], bit_gravity, win_gravity, backing_store As Integer
        Public backing_planes, backing_pixel As IntPtr
        Public save_under As Integer
        Public colormap As IntPtr
        Public map_installed, map_state As Integer
        Public all_event_masks, your_event_mask, do_not_propagate_mask As IntPtr
        Public override_redirect As Integer
        Public screen As IntPtr
    End Structure

    Private Declare Function XOpenDisplay Lib "libX11.so.6" (name As IntPtr) As IntPtr
    Private Declare Function XCloseDisplay Lib "libX11.so.6" (display As IntPtr) As Integer
    Private Declare Function XDefaultRootWindow Lib "libX11.so.6" (display As IntPtr) As IntPtr
    Private Declare Function XQueryTree Lib "libX11.so.6" (display As IntPtr, w As IntPtr, ByRef root As IntPtr, ByRef parent As IntPtr, ByRef children As IntPtr, ByRef count As Integer) As Integer
    Private Declare Function XFetchName Lib "libX11.so.6" (display As IntPtr, w As IntPtr, ByRef name As IntPtr) As Integer
    Private Declare Function XGetWindowAttributes Lib "libX11.so.6" (display As IntPtr, w As IntPtr, ByRef attributes As XWindowAttributes) As Integer
    Private Declare Function XFree Lib "libX11.so.6" (data As IntPtr) As Integer

    ''' <summary>Whether a window with that title is mapped and viewable on the display.</summary>
    Private Shared Function Viewable(title As String) As Boolean
        ' A null name makes Xlib open the display named by the DISPLAY variable. Each call opens
        ' and closes its own connection, so every poll reads the window tree as it is at that
        ' moment.
        Dim d = XOpenDisplay(IntPtr.Zero)
        Try
            Return Viewable(d, XDefaultRootWindow(d), title)
        Finally
            XCloseDisplay(d)
        End Try
    End Function

    ''' <summary>
    ''' Depth-first search from w: it tests w's own title and state, then recurses into each child
    ''' until one matches.
    ''' </summary>
    Private Shared Function Viewable(d As IntPtr, w As IntPtr, title As String) As Boolean
        Dim name As IntPtr, root As IntPtr, parent As IntPtr, children As IntPtr, count As Integer
        ' XFetchName gives a name only when the window has one; that string belongs to Xlib, so it
        ' is copied first and then freed.
        If XFetchName(d, w, name) <> 0 AndAlso name <> IntPtr.Zero Then
            Dim found = Marshal.PtrToStringAnsi(name) = title
            XFree(name)
            Dim a As New XWindowAttributes
            ' A map_state of 2 is Xlib's IsViewable. A window with the right title that is not
            ' viewable does not end the search; its children are still searched.
            If found AndAlso XGetWindowAttributes(d, w, a) <> 0 AndAlso a.map_state = 2 Then Return True
        End If
        ' When the query fails there is no child list to free, so the method returns before the
        ' Try.
        If XQueryTree(d, w, root, parent, children, count) = 0 Then Return False
        Try
            For i = 0 To count - 1
                ' The children array holds pointer-sized window ids, so child i is read at byte
                ' offset i * IntPtr.Size.
                If Viewable(d, Marshal.ReadIntPtr(children, i * IntPtr.Size), title) Then Return True
            Next
        Finally
            ' The Finally frees the list even when a match returns from inside the loop.
            If children <> IntPtr.Zero Then XFree(children)
        End Try
        Return False
    End Function

    <Fact>
    Public Sub StatusWindow_IsOnScreenWhileTheOperationRuns()
        Dim db = NewShop()
        Dim run = Task.Run(Function() DorveVex(db, "6 0 0 OP1"))
        Dim seen = False
        ' Polls every 100 ms. If the run ends before any poll sees the window, seen stays False
        ' and the second assert fails.
        Do Until seen OrElse run.IsCompleted
            seen = Viewable("Gestione Pay")
            Thread.Sleep(100)
        Loop
        ' Result waits for the whole run to end, even after the window has been seen.
        Assert.Equal(0, run.Result)
        Assert.True(seen, "the Gestione Pay window was never mapped during the run")
    End Sub

End Class
