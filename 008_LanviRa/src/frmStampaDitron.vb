''' <summary>
''' Avvia_Stampa_Ditron uses this class's CoEcrCom1 to open the ECR, send one command, then close
''' it.
''' </summary>
Public Class frmStampaDitron
End Class
