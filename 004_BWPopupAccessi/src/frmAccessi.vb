''' <summary>
''' Popup of one check-in (TipoOp 1). frmAvvio creates it with the values of the check-in, shows it
''' and closes it after Tempo_Attesa seconds, keeping the UI thread busy in the meantime.
''' </summary>
Public Class frmAccessi

    Public Sub New(Cognome As Object, Nome As Object, Abbonamento As Object, Foto As Object, Sem As Object, Terminale As Object, Testo As Object, Cognome_Cnsl As Object, Nome_Cnsl As Object)
        InitializeComponent()
        LblCliente.Text = Cognome & " " & Nome
        LblAbbonamento.Text = Abbonamento
        LblIngresso.Text = Terminale
        LblTesto.Text = Testo
        LblConsulente.Text = Trim(Cognome_Cnsl & " " & Nome_Cnsl)
        ' As in frmAccessi1: any nonzero flag sum is red, 0 is green.
        If Sem <> 0 Then
            ShpSemaforo.BackColor = Color.Red
        Else
            ShpSemaforo.BackColor = Color.Green
        End If
        If Not Nullo_Vuoto(Foto) Then
            If Not Nullo_Vuoto(Dir(Foto)) Then
                Using wImgFile As Image = Image.FromFile(Foto)
                    ImgFoto.Image = New Bitmap(wImgFile)
                End Using
            End If
        End If
    End Sub

    ''' <summary>
    ''' The caller sleeps on the UI thread right after Show, so Show lets the window appear and paint
    ''' (a short run of the message queue) before returning.
    ''' </summary>
    Public Shadows Sub Show()
        MyBase.Show()
        For i As Integer = 1 To 10
            Application.DoEvents()
            System.Threading.Thread.Sleep(20)
        Next
    End Sub

End Class
