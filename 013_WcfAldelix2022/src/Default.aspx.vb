''' <summary>
''' This page has no event handlers, so it only renders its markup.
''' </summary>
Class _Default
    Inherits System.Web.UI.Page

End Class
