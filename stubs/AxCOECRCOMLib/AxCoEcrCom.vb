' Stand-in for the Ditron ECR ActiveX control (AxCOECRCOMLib.AxCoEcrCom) and the serial receipt printer behind it.
' COM does not exist under Mono, so this plain control plays both: Open takes "PORT = n,CURDIR = '<folder>'",
' EcrCmd("@ <script>, <log>") reads the receipt script, prints it into the journal <CURDIR>\AxCoEcrCom.journal
' and writes its outcome to <log>; bare names are taken from CURDIR. Only the members 008_LanviRa uses.

Public Class AxCoEcrCom
    Inherits Control
    Implements System.ComponentModel.ISupportInitialize

    Public Const JOURNAL As String = "AxCoEcrCom.journal"

    Private _port As Integer
    Private _curDir As String
    Private _opened As Boolean

    Public Property OcxState As AxHost.State
    Public Property EventMask As Integer
    Public Property EnableTradDC As Boolean
    Public Property OperatingMode As Integer

    Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
    End Sub

    Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
    End Sub

    ''' <summary>0 when the port number is valid and the work folder exists, 1 otherwise.</summary>
    Public Function Open(params As String) As Integer
        _port = 0
        _curDir = Nothing
        For Each part As String In params.Split(","c)
            Dim kv = part.Split(New Char() {"="c}, 2)
            If kv.Length < 2 Then Continue For
            Dim value As String = kv(1).Trim().Trim("'"c)
            Select Case kv(0).Trim().ToUpperInvariant()
                Case "PORT" : Integer.TryParse(value, _port)
                Case "CURDIR" : _curDir = value
            End Select
        Next
        _opened = _port > 0 AndAlso Not String.IsNullOrEmpty(_curDir) AndAlso Directory.Exists(_curDir)
        Return If(_opened, 0, 1)
    End Function

    Public Function Close() As Integer
        _opened = False
        Return 0
    End Function

    ''' <summary>"@ script, log": prints the script's lines. ret starts with "OK." on success.</summary>
    Public Function EcrCmd(command As String, ByRef ret As String) As Integer
        If Not _opened Then
            ret = "ERR. ECR non aperta"
            Return 1
        End If
        Dim args = command.TrimStart("@"c, " "c).Split(","c)
        Dim script As String = InDir(args(0).Trim())
        Dim log As String = If(args.Length > 1, InDir(args(1).Trim()), Nothing)
        Dim lines As String()
        Try
            lines = File.ReadAllLines(script)
            File.AppendAllText(Path.Combine(_curDir, JOURNAL), "PORT " & _port & " " & Path.GetFileName(script) & vbCrLf & String.Join(vbCrLf, lines) & vbCrLf)
            ret = "OK. " & lines.Length & " righe stampate"
        Catch ex As Exception
            ret = "ERR. " & ex.Message
        End Try
        If log IsNot Nothing Then File.WriteAllText(log, ret)
        Return If(ret.StartsWith("OK."), 0, 1)
    End Function

    Private Function InDir(name As String) As String
        Return If(Path.IsPathRooted(name), name, Path.Combine(_curDir, name))
    End Function

End Class
