Namespace VariabiliGlobali
''' <summary>
''' The fields are Shared per thread: a request runs on one thread, so it reads only its own mail status, and the
''' instance properties below only read and write the running thread's copy.
''' </summary>
Public Class Globals
    <ThreadStatic> Public Shared ChkInvioMail As Integer
    <ThreadStatic> Public Shared InvioMailErr As String
    <ThreadStatic> Public Shared InvioMailMessage As String

    Public Property valore_ChkInvioMail() As Integer
        Get
            Return ChkInvioMail
        End Get
        Set(ByVal value As Integer)
            ChkInvioMail = value
        End Set
    End Property

    Public Property valore_InvioMailErr() As String
        Get
            Return InvioMailErr
        End Get
        Set(ByVal value As String)
            InvioMailErr = value
        End Set
    End Property

    Public Property valore_InvioMailMessage() As String
        Get
            Return InvioMailMessage
        End Get
        Set(ByVal value As String)
            InvioMailMessage = value
        End Set
    End Property
End Class
End Namespace
