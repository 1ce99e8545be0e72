Imports ImportIFC
Imports Xunit

''' <summary>
''' Select IFC (the model tree), checking in the tree, and the geometry pass of Import Model.
''' </summary>
Public Class TestesLeitura

    <Fact>
    Public Sub CarregarIFC_LeProjetoEstruturaElementosEPropriedades()
        Dim vm As New MainViewModel
        vm.CarregarIFC(Dados("Demo.ifc"))
        ' A successful load sets ImportarIFC.
        Assert.True(vm.ImportarIFC)

        Dim projeto = Assert.Single(vm.Nodes)
        Assert.Equal("Demo Project", projeto.Name)
        ' The project holds one site, and the site holds one building whose children are the two
        ' storeys.
        Dim predio = Assert.Single(Assert.Single(projeto.Children).Children)
        Assert.Equal({"Ground", "First"}, predio.Children.Select(Function(n) n.Name))
        ' The building, the site above it and both storeys are flagged as spatial structure.
        Assert.True(predio.IsSpatialStructureElement AndAlso predio.Parent.IsSpatialStructureElement AndAlso predio.Children.All(Function(n) n.IsSpatialStructureElement))

        Assert.Equal("0Wall000000000000000001", Assert.Single(predio.Children(0).Children).Id)
        Dim primeiro = predio.Children(1)
        Assert.Equal({"Wall", "Frame"}, primeiro.Children.Select(Function(n) n.Name))
        ' Frame holds the beam as a child but is an element, not spatial structure.
        Assert.False(primeiro.Children(1).IsSpatialStructureElement)
        Dim viga = Assert.Single(primeiro.Children(1).Children)
        Assert.Equal({"Beam", "0Beam000000000000000001"}, {viga.Name, viga.Id})
        Assert.Same(primeiro.Children(1), viga.Parent)

        ' Properties come out in order as name and value pairs; the beam has none.
        Assert.Equal({"Description=Load-bearing wall", "FireRating=REI 60"}, primeiro.Children(0).MappedProperties.Select(Function(p) $"{p.NameIFC}={p.Valor}"))
        Assert.Empty(viga.MappedProperties)
    End Sub

    <Fact>
    Public Sub ArquivoQueNaoEIFC_NaoImportaEAbortaAGeometria()
        Dim vm As New MainViewModel
        ' A file that is not IFC makes CarregarIFC throw and leaves ImportarIFC false.
        Assert.ThrowsAny(Of Exception)(Sub() vm.CarregarIFC(Dados("NotIfc.ifc")))
        Assert.False(vm.ImportarIFC)

        Dim xbim As ClasseXBim = Nothing
        ' ClasseXBim on the same file does not throw: it shows one message box, which Capturar
        ' closes, and sets ProcessAborted.
        Assert.StartsWith("Error processing the IFC geometry: ", Assert.Single(Capturar(Sub() xbim = New ClasseXBim(Dados("NotIfc.ifc"), New List(Of TreeNodeWPF)))))
        Assert.True(xbim.ProcessAborted)
    End Sub

    <Fact>
    Public Sub Marcar_DesceAosFilhosERecalculaOsPais()
        Dim vm As New MainViewModel
        vm.CarregarIFC(Dados("Demo.ifc"))
        vm.Nodes(0).IsChecked = True
        Dim predio = vm.Nodes(0).Children(0).Children(0)
        Dim primeiro = predio.Children(1)
        ' Checking the project checks all nine nodes: project, site, building, two storeys, Frame
        ' and the three elements.
        Assert.Equal(9, Marcados(vm.Nodes(0)).Count)

        ' Unchecking the beam, Frame's only child, unchecks Frame, while First stays checked
        ' through its wall.
        primeiro.Children(1).Children(0).IsChecked = False
        Assert.False(primeiro.Children(1).IsChecked)
        Assert.True(primeiro.IsChecked)

        ' With neither child checked, First is unchecked, and the building stays checked through
        ' Ground.
        primeiro.Children(0).IsChecked = False
        Assert.False(primeiro.IsChecked)
        Assert.True(predio.IsChecked)
    End Sub

    <Fact>
    Public Sub ClasseXBim_DaMalhaCorEPosicaoDosElementosMarcadosComGeometria()
        Dim vm As New MainViewModel
        vm.CarregarIFC(Dados("Demo.ifc"))
        vm.Nodes(0).IsChecked = True
        ' The same precision and angle as ImportarDemo, but without IncludeProperties.
        ModuloGeral.ClassConfig = New ClasseConfiguracao With {.Precision = 0.01, .DeflectionAngle = 0.005}

        ' Only checked nodes that have geometry end up in ListaModelos3D, in tree order.
        Dim xbim As New ClasseXBim(vm.DirectoryIFC, Marcados(vm.Nodes(0)))
        Assert.False(xbim.ProcessAborted)
        ' The frame has no geometry of its own.
        Assert.Equal({"0Wall000000000000000001", "0Wall000000000000000002", "0Beam000000000000000001"}, xbim.ListaModelos3D.Select(Function(m) m.ID))

        Dim parede = xbim.ListaModelos3D(0)
        Assert.Equal("Wall", parede.Name)
        ' Coordinates stay in millimetres and local to the element; the placement is held apart in
        ' Transformation.
        Assert.Equal({"0,0,0", "1000,0,0", "0,1000,0", "0,0,1000"}, parede.Coordenadas.Select(Function(p) $"{p.X},{p.Y},{p.Z}"))
        ' Four triangles over four points make a closed tetrahedron, which becomes the 4 faces of
        ' the Wall part.
        Assert.Equal({0, 2, 1, 0, 1, 3, 1, 2, 3, 2, 0, 3}, parede.Indices)
        ' The colour is kept as fractions; on import 0.8, 0.2 and 0.4 become the bytes 204, 51 and
        ' 102.
        Assert.Equal({0.8, 0.2, 0.4}, {parede.SurfaceColour.R, parede.SurfaceColour.G, parede.SurfaceColour.B})
        Assert.Equal({1000.0, 0, 0}, {parede.Transformation.OffsetX, parede.Transformation.OffsetY, parede.Transformation.OffsetZ})

        ' Turned a quarter about Z, on the storey at 3000.
        Dim girada = xbim.ListaModelos3D(1).Transformation
        ' A quarter turn about Z: the X axis maps to (0,1,0), Y to (-1,0,0), and Z is unchanged.
        Assert.Equal({0.0, 1, 0, -1, 0, 0, 0, 0, 1}, {girada.M11, girada.M12, girada.M13, girada.M21, girada.M22, girada.M23, girada.M31, girada.M32, girada.M33})
        Assert.Equal({0.0, 2000, 3000}, {girada.OffsetX, girada.OffsetY, girada.OffsetZ})
        Assert.Equal(0, xbim.ListaModelos3D(1).SurfaceColour.R)

        ' The repeated triangle is dropped; the beam sits in the frame.
        Dim viga = xbim.ListaModelos3D(2)
        ' After the repeated triangle is dropped, the beam's mesh keeps two triangles.
        Assert.Equal({0, 1, 2, 0, 2, 3}, viga.Indices)
        Assert.Equal({500.0, 500, 3000}, {viga.Transformation.OffsetX, viga.Transformation.OffsetY, viga.Transformation.OffsetZ})
    End Sub

    <Fact>
    Public Sub FiltrarTriangulos_TiraDegeneradosERepetidosEMantemAOrdem()
        ' Trace: 2,0,1 is kept; 0,2,1 uses the same three vertices in another order and is
        ' dropped; 3,3,4 repeats a vertex and is dropped; 1,3,2 is kept, with survivors and their
        ' indices in their original order; an empty list gives an empty list.
        Assert.Equal({2, 0, 1, 1, 3, 2}, Geral.FiltrarTriangulos(New List(Of Integer) From {2, 0, 1, 0, 2, 1, 3, 3, 4, 1, 3, 2}))
        Assert.Empty(Geral.FiltrarTriangulos(New List(Of Integer)))
    End Sub

End Class
