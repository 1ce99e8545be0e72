Imports System.IO
Imports Xbim.Common.Geometry
Imports Xbim.Common.XbimExtensions
Imports Xbim.Ifc
Imports Xbim.Ifc4.Interfaces
Imports Xbim.ModelGeometry.Scene

''' <summary>
''' Geometry pass: one ClasseModelo3D for each checked element that has a mesh. A failure sets
''' ProcessAborted, after a message.
''' </summary>
Public Class ClasseXBim

    ''' <summary>
    ''' One entry per checked product with at least one shape instance, in the order model.Instances
    ''' yields them.
    ''' </summary>
    Public Property ListaModelos3D As New List(Of ClasseModelo3D)
    ''' <summary>
    ''' Set only in the catch; when True the list may still hold models added before the failure.
    ''' </summary>
    Public Property ProcessAborted As Boolean

    Public Sub New(caminhoIFC As String, ListaModelos As List(Of TreeNodeWPF))
        Try
            Using model = IfcStore.Open(caminhoIFC)
                ' Set before the context exists, so the meshes CreateContext builds use this
                ' precision and deflection.
                model.ModelFactors.Precision = ModuloGeral.ClassConfig.Precision
                model.ModelFactors.DeflectionAngle = ModuloGeral.ClassConfig.DeflectionAngle

                Dim context As New Xbim3DModelContext(model)
                context.CreateContext()

                ' Checked ids go in a set, so each product needs one lookup instead of a scan of
                ' the list; a repeated id counts once.
                Dim Marcados As New HashSet(Of String)(ListaModelos.Select(Function(n) n.Id))
                For Each produto In model.Instances.OfType(Of IIfcProduct)()
                    ' Convert.ToString on GlobalId is the same conversion MainViewModel applies
                    ' when it makes the tree nodes, so both sides compare the same text.
                    If Not Marcados.Contains(Convert.ToString(produto.GlobalId)) Then Continue For
                    Dim Modelo = CriarModelo3D(model, context, produto)
                    If Modelo IsNot Nothing Then ListaModelos3D.Add(Modelo)
                Next
            End Using
        Catch ex As Exception
            ProcessAborted = True
            MsgBox("Error processing the IFC geometry: " & ex.Message, vbCritical, "Import IFC")
        End Try
    End Sub

    ''' <summary>
    ''' The meshes of the element's shape instances in one list of points and triangles, in the
    ''' element's own coordinates, with the placement of the first instance. Nothing without a mesh.
    ''' </summary>
    Private Function CriarModelo3D(model As IfcStore, context As Xbim3DModelContext, produto As IIfcProduct) As ClasseModelo3D
        Dim Instancias = context.ShapeInstancesOf(produto).ToList()
        If Instancias.Count = 0 Then Return Nothing

        Dim Modelo As New ClasseModelo3D With {
            .ID = Convert.ToString(produto.GlobalId),
            .Name = Convert.ToString(produto.Name),
            .Coordenadas = New List(Of XbimPoint3D),
            .Transformation = Instancias(0).Transformation
        }
        Dim Indices As New List(Of Integer)

        For Each instancia In Instancias
            Dim geometria As IXbimShapeGeometryData = context.ShapeGeometry(instancia.ShapeGeometryLabel)
            Using leitor As New BinaryReader(New MemoryStream(geometria.ShapeData))
                Dim malha = leitor.ReadShapeTriangulation()
                ' Face indices count from this mesh's first vertex, so they shift by the vertices
                ' merged so far: after 8 from the first instance, the second instance's index 0
                ' becomes 8.
                Dim inicio = Modelo.Coordenadas.Count
                Modelo.Coordenadas.AddRange(malha.Vertices)
                For Each face In malha.Faces
                    Indices.AddRange(face.Indices.Select(Function(i) i + inicio))
                Next
            End Using

            ' Cor da superfície (0 a 1)
            Dim estilo = TryCast(model.Instances(instancia.StyleLabel), IIfcSurfaceStyle)
            ' TryCast gives Nothing for a style label that is not a surface style; ?. then yields
            ' Nothing and the colour stays as it was.
            Dim sombreamento = estilo?.Styles.OfType(Of IIfcSurfaceStyleShading)().FirstOrDefault()
            ' Each shaded instance overwrites the colour, so the last one sets it.
            If sombreamento IsNot Nothing Then
                Modelo.SurfaceColour = New ClasseModelo3D.CorRGB With {
                    .R = sombreamento.SurfaceColour.Red,
                    .G = sombreamento.SurfaceColour.Green,
                    .B = sombreamento.SurfaceColour.Blue
                }
            End If
        Next

        ' Three indices per triangle, passed through Geral.FiltrarTriangulos before being stored.
        Modelo.Indices = Geral.FiltrarTriangulos(Indices)
        Return Modelo
    End Function

End Class
