''' <summary>
''' A vertex of the body definition with the point it was made from.
''' </summary>
Public Class VertexCacheItem
    Public Property Vertex As Inventor.VertexDefinition
    Public Property Point As Inventor.Point
End Class
