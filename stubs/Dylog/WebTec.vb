' Stands in for Dylog.WebTec, the client of the PA Digitale e-invoicing intermediary (login, licence, validation,
' sending, queue status). Its licence server is not to be had: WT_GetLicense always refuses, and the calls that need a
' granted licence refuse the same way. Nothing leaves this machine.
Namespace Dylog.WebTec

    Public Class WebTecManager

        Private Const Rifiuto As String = "Licenza PA Digitale non concessa"

        Private User As String
        Private Password As String

        Public [Error] As String = ""
        Public ErrorCode As Integer
        Public LicenseID As String

        Public Sub Login(ByVal UserID As String, ByVal Pwd As String)
            User = UserID
            Password = Pwd
            [Error] = ""
            ErrorCode = 0
        End Sub

        ''' <summary>The licence server: it always refuses, whatever the licence ID.</summary>
        Public Function WT_GetLicense() As License
            Rifiuta()
            Return New License
        End Function

        Public Sub FAE_Verify(ByVal FileName As String, ByVal Options As String)
            Rifiuta()
        End Sub

        Public Function FAE_Send(ByVal FileName As String, ByVal Signed As Boolean, ByVal Channel As String) As Integer
            Rifiuta()
            Return 0
        End Function

        Public Function FAE_GetStatus(ByVal ID As Integer) As StatusCoda
            Rifiuta()
            Return New StatusCoda
        End Function

        Private Sub Rifiuta()
            [Error] = Rifiuto & " (licenza " & LicenseID & ")"
            ErrorCode = -1
        End Sub
    End Class

    Public Class License
        Public Enabled As Boolean
        Public FEPAEnabled As Boolean
    End Class

    Public Class StatusCoda
        Public Code As Integer
    End Class

End Namespace
