Imports ImportIFC
Imports ImportIFC.ClasseConfiguracao
Imports Inventor
Imports Xunit

''' <summary>
''' Import Model into the active assembly of the Inventor stand-in, for each structure.
''' </summary>
Public Class TestesImportacao

    ''' <summary>
    ''' xUnit builds a new instance for each Fact, so every test gets its own Inventor application
    ''' with a fresh assembly open and the add-in activated, and nothing carries over from the test
    ''' before.
    ''' </summary>
    Private ReadOnly App As Inventor.Application = AtivarAddIn()

    ''' <summary>
    ''' Casts the active document, so this throws if a part is active; the test that makes a part
    ''' active never reads it.
    ''' </summary>
    Private ReadOnly Property Montagem As AssemblyComponentDefinition
        Get
            Return CType(App.ActiveDocument, AssemblyDocument).ComponentDefinition
        End Get
    End Property

    <Fact>
    Public Sub Assembly_SubmontagensPecasCompartilhadasEIProperties()
        ' ImportarDemo already asserts that no message box opened; the expected file name joins
        ' DiretorioSaida, set by Importar, with the base name of Demo.ifc.
        Dim inv = ImportarDemo(TipoEstruturaImportacao.Assembly)
        Assert.Equal("C:\Out\Demo.iam", App.ActiveDocument.FullFileName)
        Assert.Empty(inv.ListaArquivosExcluidos)

        Dim ocorrencias = Montagem.Occurrences
        ' The two walls' occurrences are numbered after their shared part, while Frame, which
        ' holds a child element, comes in as a subassembly.
        Assert.Equal({"Wall:1", "Wall:2", "Frame"}, ocorrencias.Select(Function(o) o.Name))
        ' Identical meshes share one part.
        Assert.Same(ocorrencias(0).Definition, ocorrencias(1).Definition)
        Dim parede = CType(ocorrencias(0).Definition.Document, PartDocument)
        ' The Replace lets the check pass whether the path was joined with a backslash or a slash
        ' before Wall.
        Assert.Equal("C:\Out/Wall.ipt", parede.FullFileName.Replace("\Wall", "/Wall"))
        ' The wall mesh has four triangles, as the geometry test shows, and here the single body
        ' has one face per triangle, 4 in all.
        Assert.Equal(4, Assert.Single(parede.ComponentDefinition.SurfaceBodies).Faces.Count)
        ' The appearance name ends with the colour bytes that the next lines read back: 0.8, 0.2
        ' and 0.4 times 255 give 204, 51 and 102.
        Assert.Equal("galriVo_204_51_102", parede.ActiveAppearance.DisplayName)
        Dim cor = parede.ActiveAppearance("generic_diffuse").Value
        Assert.Equal(New Byte() {204, 51, 102}, {cor.Red, cor.Green, cor.Blue})
        ' The element's IFC properties land in Inventor property sets: Description in the
        ' design-tracking set, FireRating as a user-defined property.
        Assert.Equal("Load-bearing wall", parede.PropertySets("Design Tracking Properties")("Description").Value)
        Assert.Equal("REI 60", parede.PropertySets("Inventor User Defined Properties")("FireRating").Value)

        ' Millimetres to centimetres, the rotation carried over.
        Dim m = ocorrencias(1).Transformation
        ' Cell(row, column) holds the xbim matrix transposed, so M12 = 1 appears at Cell(2,1) and
        ' M21 = -1 at Cell(1,2); the offsets of 2000 and 3000 mm become 200 and 300.
        Assert.Equal({0.0, -1, 200, 1, 0, 300}, {m.Cell(1, 1), m.Cell(1, 2), m.Cell(2, 4), m.Cell(2, 1), m.Cell(2, 2), m.Cell(3, 4)})

        Dim viga = Assert.Single(CType(ocorrencias(2).Definition, AssemblyComponentDefinition).Occurrences)
        Assert.Equal("Beam:1", viga.Name)
        ' The beam's offset of 500, 500, 3000 mm shows as 50, 50, 300 inside the Frame
        ' subassembly, and its two triangles give 2 faces.
        Assert.Equal({50.0, 50, 300}, {viga.Transformation.Cell(1, 4), viga.Transformation.Cell(2, 4), viga.Transformation.Cell(3, 4)})
        Assert.Equal(2, CType(viga.Definition, PartComponentDefinition).SurfaceBodies(1).Faces.Count)
    End Sub

    <Fact>
    Public Sub MultiBodyPart_UmCorpoNomeadoEColoridoPorElemento()
        ImportarDemo(TipoEstruturaImportacao.MultiBodyPart)
        Dim peca = CType(Assert.Single(Montagem.Occurrences).Definition, PartComponentDefinition)
        ' Feature names are made unique with a suffix, while each body keeps its element's name,
        ' so both wall bodies are called Wall.
        Assert.Equal({"Wall", "Wall_1", "Beam"}, peca.Features.Select(Function(f) f.Name))
        Assert.Equal({"Wall", "Wall", "Beam"}, peca.SurfaceBodies.Select(Function(b) b.Name))
        Assert.Equal({4, 4, 2}, peca.SurfaceBodies.Select(Function(b) b.Faces.Count))
        ' Each body takes its own element's colour; only the first wall has a non-zero one.
        Assert.Equal({"galriVo_204_51_102", "galriVo_0_0_0", "galriVo_0_0_0"}, peca.SurfaceBodies.Select(Function(b) b.Appearance.DisplayName))
    End Sub

    <Fact>
    Public Sub MultiBodyPart_CorpoSemFaceNaoTiraONomeDoSeguinte()
        ' Broken comes first and yields no body; the check is that the next body still gets its
        ' own name rather than that of the skipped element.
        Dim triangulo = Elemento("Plate", {New Double() {0, 0, 0}, New Double() {10, 0, 0}, New Double() {0, 10, 0}}, New List(Of Integer) From {0, 1, 2})
        Dim inv As ClasseInventor = Nothing
        Assert.Empty(Importar(Modelo(Degenerado, triangulo), TipoEstruturaImportacao.MultiBodyPart, inv))
        Dim peca = CType(Assert.Single(Montagem.Occurrences).Definition, PartComponentDefinition)
        Assert.Equal("Plate", Assert.Single(peca.SurfaceBodies).Name)
    End Sub

    <Fact>
    Public Sub CompositePart_UneOsSolidosEOQueNaoSeUneFicaAParte()
        ImportarDemo(TipoEstruturaImportacao.CompositePart)
        Dim peca = CType(Assert.Single(Montagem.Occurrences).Definition, PartComponentDefinition)
        ' The open beam can't be united: its own feature first, then the union of both walls.
        Assert.Equal({2, 8}, peca.SurfaceBodies.Select(Function(b) b.Faces.Count))
    End Sub

    ''' <summary>An element with the given points and triangles.</summary>
    Private Function Elemento(nome As String, pontos As Double()(), indices As List(Of Integer)) As ClasseModelo3D
        ' The ID is the name with a leading 0, which is what the ignored-files grid later shows
        ' for Broken.
        Return New ClasseModelo3D With {.ID = $"0{nome}", .Name = nome, .Indices = indices,
            .Coordenadas = pontos.Select(Function(p) New Xbim.Common.Geometry.XbimPoint3D(p(0), p(1), p(2))).ToList()}
    End Function

    ''' <summary>A project whose site holds the elements, all checked.</summary>
    Private Function Modelo(ParamArray elementos As ClasseModelo3D()) As TreeNodeWPF
        ' Only the root is checked here; checking cascades down to the site and its elements, so
        ' Marcados returns all of them with the root first.
        Dim raiz As New TreeNodeWPF("Project")
        ' The site is flagged as spatial structure, while the element nodes added below are not.
        Dim site As New TreeNodeWPF("Site") With {.Parent = raiz, .IsSpatialStructureElement = True}
        raiz.Children.Add(site)
        For Each e In elementos
            site.Children.Add(New TreeNodeWPF(e.Name, e.ID) With {.Parent = site, .Modelo3D = e})
        Next
        raiz.IsChecked = True
        Return raiz
    End Function

    ''' <summary>
    ''' Its three points lie on one line, so the single triangle has no area and the body built from
    ''' it has no faces.
    ''' </summary>
    Private ReadOnly Degenerado As ClasseModelo3D = Elemento("Broken", {New Double() {0, 0, 0}, New Double() {1, 1, 1}, New Double() {2, 2, 2}}, New List(Of Integer) From {0, 1, 2})

    <Fact>
    Public Sub ElementoSemFace_VaiParaAListaDeIgnorados()
        Dim inv As ClasseInventor = Nothing
        ' Importing only the degenerate element shows no message and adds no occurrence; the
        ' element is recorded in ListaArquivosExcluidos instead.
        Assert.Empty(Importar(Modelo(Degenerado), TipoEstruturaImportacao.Assembly, inv))
        Assert.Empty(Montagem.Occurrences)

        Using form As New FormIgnoreFiles
            form.DataGridView1.DataSource = inv.ListaArquivosExcluidos
            ' The form is shown so the grid creates its handle and builds its rows from the data
            ' source.
            form.Show()
            Dim linha = Assert.Single(form.DataGridView1.Rows.Cast(Of Windows.Forms.DataGridViewRow)())
            Assert.Equal({"Broken", "0Broken", "The body has no faces."}, {linha.Cells("Name").Value, linha.Cells("ID").Value, linha.Cells("Motivo").Value})
        End Using
    End Sub

    <Fact>
    Public Sub DocumentoAtivoNaoEMontagem_MostraOErroEDesfaz()
        ' Adding a part makes it the active document, so the import finds no assembly to place
        ' into.
        Dim peca = App.Documents.Add(DocumentTypeEnum.kPartDocumentObject, "", True)
        Dim inv As ClasseInventor = Nothing
        Assert.StartsWith("Error: ", Assert.Single(Importar(Modelo(Degenerado), TipoEstruturaImportacao.Assembly, inv)))
        ' The part stays unsaved, and no document is left open beyond the assembly and the part.
        Assert.Equal("", peca.FullFileName)
        Assert.Equal(2, App.Documents.Count)
    End Sub

    <Fact>
    Public Sub Cancelar_ParaAImportacaoEDesfazTudo()
        ' A large mesh, so the import is still running when Cancel is pressed.
        Dim pontos = Enumerable.Range(0, 20001).Select(Function(i) New Double() {i, i Mod 2, 0}).ToArray()
        ' 20001 points and 19999 triangles i, i+1, i+2 form a zigzag strip in the XY plane; since
        ' y alternates between 0 and 1, no triangle is degenerate.
        Dim indices = Enumerable.Range(0, 19999).SelectMany(Function(i) {i, i + 1, i + 2}).ToList()
        Dim raiz = Modelo(Elemento("Grid", pontos, indices))

        ' The click comes from another thread because Importar blocks this one; it polls every 50
        ' ms until the progress form has a handle, waits 500 ms more, then clicks Cancel through
        ' Invoke on the form's own thread.
        Dim botao As New Threading.Thread(
            Sub()
                Dim frm As FormProgresso = Nothing
                While frm Is Nothing OrElse Not frm.IsHandleCreated
                    Threading.Thread.Sleep(50)
                    frm = Windows.Forms.Application.OpenForms.OfType(Of FormProgresso)().FirstOrDefault()
                End While
                Threading.Thread.Sleep(500)
                frm.Invoke(Sub() frm.btnCancelar.PerformClick())
            End Sub)
        botao.Start()

        Dim inv As ClasseInventor = Nothing
        ' Cancelling shows exactly one message and leaves only the starting assembly open, with
        ' nothing placed in it.
        Assert.Equal({"Process canceled by user"}, Importar(raiz, TipoEstruturaImportacao.Assembly, inv))
        Assert.True(inv.ProcessIsCanceled)
        Assert.Empty(Montagem.Occurrences)
        Assert.Single(App.Documents)
    End Sub

End Class
