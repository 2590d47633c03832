''' <summary>
''' Declares an empty code-behind class, so the page keeps System.Web.UI.Page's default behavior.
''' </summary>
Public Class _Default
    Inherits System.Web.UI.Page

End Class
