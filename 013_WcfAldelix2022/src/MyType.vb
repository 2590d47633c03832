''' <summary>
''' Holds one Value property; with no type given, it is an Object.
''' </summary>
Public Class MyType
    Public Property Value()

End Class
