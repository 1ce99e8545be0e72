''' <summary>
''' An element left out of the import. Properties, as FormIgnoreFiles' grid binds them by name.
''' </summary>
Public Class ClassIgnoredFile
    Public Property Name As String
    Public Property ID As String
    Public Property Motivo As String
End Class
