''' <summary>
''' Shared helpers for blank-string checks, quoting, a default-date test and the loading progress
''' bar on the frmLoading default instance. The loading routines all work on that one form.
''' ShowLoadingBar or ShowLoadingBarMarquee must run first to show it and set the bar's style, range
''' and font. UpdateLoadingBar then moves and labels the bar, and CloseLoadingBar disposes the bar
''' and closes the form.
''' </summary>
Module modCommonFunction

    Public Function IsNullOrWhiteSpaceOrEmpty(ByVal pParam As String) As Boolean

        Dim IsOk As Boolean = False

        If String.IsNullOrWhiteSpace(pParam) = True Then
            IsOk = True
        ElseIf String.IsNullOrEmpty(pParam) Then
            IsOk = True
        End If

        Return IsOk

    End Function

    Public Function AddSingleQuote(ByVal pName As String) As String

        ' Len of Nothing is 0, so both Nothing and "" give Nothing, while "abc" gives 'abc'.
        If Len(pName) = 0 Then
            AddSingleQuote = Nothing
        Else
            AddSingleQuote = "'" & pName & "'"
        End If

    End Function

    Public Function AddQuote(ByVal pName As String) As String
        AddQuote = """" & pName & """"
    End Function

    Public Sub ShowLoadingBar(ByVal pMin, ByVal pMax)
        frmLoading.Show()
        frmLoading.pbLoading.Style = ProgressBarStyle.Continuous
        frmLoading.pbLoading.Minimum = pMin
        frmLoading.pbLoading.Maximum = pMax
        frmLoading.pbLoading.Font = frmLoading.lblFont.Font
    End Sub

    Public Sub CloseLoadingBar()
        On Error Resume Next
        frmLoading.pbLoading.Dispose()
        frmLoading.Close()
    End Sub

    Public Sub UpdateLoadingBar(ByVal pTextToShow As String, ByVal pValue As Integer)

        Dim xStart As Single
        Dim yStart As Single
        Dim SizeCaractere As SizeF
        Dim gPb As Graphics
        Dim myProgressbar As ProgressBar = frmLoading.pbLoading

        'barra per indicare procedura corrente
        With myProgressbar

            ' Marquee bars skip the value. In other styles the value must lie between Minimum and
            ' Maximum, or the ProgressBar raises an error.
            If .Style <> ProgressBarStyle.Marquee Then
                .Value = pValue
                Dim percent As String = CInt(.Value / .Maximum * 100).ToString & "%"
            End If

            gPb = .CreateGraphics
            SizeCaractere = gPb.MeasureString(pTextToShow, .Font, .Width)

            ' Centres the text on the bar: a 200-pixel bar and 60-pixel text give an xStart of 70.
            xStart = CSng((.Width / 2) - (SizeCaractere.Width / 2))
            yStart = CSng((.Height / 2) - (SizeCaractere.Height / 2))

            gPb.DrawString(pTextToShow, .Font, Brushes.Black, xStart, yStart)
            gPb.Dispose()

        End With

    End Sub

    Public Sub ShowLoadingBarMarquee()
        frmLoading.Show()
        frmLoading.pbLoading.Style = ProgressBarStyle.Marquee
        frmLoading.pbLoading.MarqueeAnimationSpeed = 30
        frmLoading.pbLoading.Font = frmLoading.lblFont.Font
    End Sub

    Public Function IsDateNothing(ByVal pDate As Date) As Boolean

        Dim b As Boolean = True

        ' A Date is never Nothing, so the result rests only on the comparison with the default
        ' Date value that Nothing converts to.
        If IsNothing(pDate) = False AndAlso pDate <> Nothing Then
            b = False
        End If

        Return b

    End Function

End Module
