''' <summary>
''' Holds one node of a 3D model: integer indices, Xbim 3D points, a colour, a transformation matrix
''' and child nodes, which together form a tree; nested types carry an IFC-to-Inventor property name
''' mapping and RGB components.
''' </summary>
Public Class ClasseModelo3D
    ''' <summary>
    ''' Identificador universal exclusivo
    ''' </summary>
    Public Property ID() As String
    Public Property Name() As String
    ''' <summary>
    ''' Indices starts as an empty list, while Coordenadas stays Nothing until it is assigned.
    ''' </summary>
    Public Property Indices As New List(Of Integer)
    Public Property Coordenadas() As List(Of Xbim.Common.Geometry.XbimPoint3D)
    ''' <summary>
    ''' Cor do objeto
    ''' </summary>
    Public Property SurfaceColour() As CorRGB
    ''' <summary>
    ''' Lista de filhos
    ''' </summary>
    Public Property Filhos() As New List(Of ClasseModelo3D)
    Public Property Transformation() As Xbim.Common.Geometry.XbimMatrix3D
    Public Class iProperty
        Public Property NameIFC As String
        Public Property NameInventor As String
        Public Property Valor As String
    End Class
    Public Structure CorRGB
        Public R As Double
        Public G As Double
        Public B As Double
    End Structure
End Class
