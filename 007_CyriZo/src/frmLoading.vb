''' <summary>
''' The loading bar shown while frmMain loads (modCommonFunction: ShowLoadingBar, UpdateLoadingBar, CloseLoadingBar).
''' </summary>
Public Class frmLoading

End Class
