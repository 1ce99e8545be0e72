''' <summary>
''' Declares the form class; it holds no members of its own.
''' </summary>
Public Class FormIgnoreFiles
End Class
