''' <summary>
''' Pairs an Inventor surface body with a name and an RGB colour.
''' </summary>
Public Class BodyComCor
    Public Property Name() As String
    Public Property Body() As Inventor.SurfaceBody
    Public Property Cor() As ClasseModelo3D.CorRGB
End Class
