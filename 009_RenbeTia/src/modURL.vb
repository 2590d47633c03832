Module modURL

    ''' <summary>
    ''' Encodes the push text for the query string: every character other than 0-9, A-Z and a-z
    ''' comes out as %XX (UTF-8 bytes for non-ASCII characters).
    ''' </summary>
    Friend Function URLEncode(ByRef Text As String) As String
        Dim wEsc As String = Uri.EscapeDataString(Text)
        Dim wOut As New System.Text.StringBuilder
        For Each c As Char In wEsc
            If Char.IsLetterOrDigit(c) Or c = "%"c Then
                wOut.Append(c)
            Else
                wOut.Append("%" & Hex(AscW(c)).PadLeft(2, "0"c))
            End If
        Next
        URLEncode = wOut.ToString
    End Function

End Module
