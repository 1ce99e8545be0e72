Imports System.Collections.ObjectModel
Imports Xbim.Ifc
Imports Xbim.Ifc4.Interfaces

''' <summary>
''' DataContext of MainForm: the model tree read from the IFC file.
''' </summary>
Public Class MainViewModel

    Public Property Nodes As New ObservableCollection(Of TreeNodeWPF)
    Public Property ImportarIFC As Boolean
    ''' <summary>The IFC file the tree was read from.</summary>
    Public Property DirectoryIFC As String
    Public Property ListaElementos3D As New List(Of ClasseModelo3D)

    ''' <summary>
    ''' Reads the tree: the IfcProject, its spatial structure by decomposition, the elements each
    ''' spatial element contains and the parts each element aggregates. A file that can't be read
    ''' throws and leaves ImportarIFC False.
    ''' </summary>
    Public Sub CarregarIFC(caminho As String)
        ImportarIFC = False
        Nodes.Clear()
        Using model = IfcStore.Open(caminho)
            Nodes.Add(CriarNo(model.Instances.FirstOrDefault(Of IIfcProject)(), Nothing))
        End Using
        DirectoryIFC = caminho
        ImportarIFC = True
    End Sub

    Private Function CriarNo(objeto As IIfcObjectDefinition, pai As TreeNodeWPF) As TreeNodeWPF
        Dim node As New TreeNodeWPF(Convert.ToString(objeto.Name), Convert.ToString(objeto.GlobalId)) With {
            .Parent = pai,
            .IsSpatialStructureElement = TypeOf objeto Is IIfcSpatialStructureElement
        }

        ' Propriedades de valor único
        Dim Objeto3D = TryCast(objeto, IIfcObject)
        If Objeto3D IsNot Nothing Then
            For Each pset In Objeto3D.IsDefinedBy.Select(Function(r) r.RelatingPropertyDefinition).OfType(Of IIfcPropertySet)()
                For Each prop In pset.HasProperties.OfType(Of IIfcPropertySingleValue)()
                    node.MappedProperties.Add(New ClasseModelo3D.iProperty With {.NameIFC = Convert.ToString(prop.Name), .Valor = Convert.ToString(prop.NominalValue)})
                Next
            Next
        End If

        For Each filho In objeto.IsDecomposedBy.SelectMany(Function(r) r.RelatedObjects)
            node.Children.Add(CriarNo(filho, node))
        Next

        Dim Espacial = TryCast(objeto, IIfcSpatialStructureElement)
        If Espacial IsNot Nothing Then
            For Each elemento In Espacial.ContainsElements.SelectMany(Function(r) r.RelatedElements)
                node.Children.Add(CriarNo(elemento, node))
            Next
        End If

        Return node
    End Function

End Class
