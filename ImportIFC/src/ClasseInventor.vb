Imports System.Diagnostics.CodeAnalysis
Imports System.IO
Imports System.Linq.Expressions
Imports System.Threading
Imports Inventor
Imports Xbim.Common.Geometry
Public Class ClasseInventor

    Private inventorApp As Inventor.Application = Globals.g_inventorApplication
    Dim oTrans As Inventor.Transaction
    Dim frm As New FormProgresso
    Private progressoThread As Thread
    Private geometriasCriadas As New Dictionary(Of String, PartDocument)


    ' Propriedade para acessar a lista de arquivos excluídos
    Public ListaArquivosExcluidos As List(Of ClassIgnoredFile)
    Private ListaArquivosInseridos As List(Of String)


    Private TotalArquivos As Integer
    ' Variável para rastrear o progresso
    Private ArquivosProcessados As Integer = 0

    Private ModoImportacaoAtual As ClasseConfiguracao.TipoEstruturaImportacao
    Private IncluirIProperties As Boolean

    Public Property ProcessIsCanceled As Boolean

    '=== Controle de Progresso ===
    Private Sub IniciarProgresso()
        ' The progress form runs its own message loop on a separate STA thread, as Windows Forms
        ' requires, so it keeps repainting and can take a cancel click while the Inventor calls
        ' below block this thread.
        progressoThread = New Thread(
            Sub()
                frm = New FormProgresso()
                frm.ProgressBar1.MarqueeAnimationSpeed = 10
                System.Windows.Forms.Application.Run(frm)
            End Sub)
        progressoThread.SetApartmentState(ApartmentState.STA)
        progressoThread.Start()

        ' Espera o formulário ser criado antes de continuar
        Do While frm Is Nothing OrElse Not frm.IsHandleCreated
            ' The field starts out holding a form made on this thread, whose handle is never
            ' created, so the loop waits for the worker thread's form. Invoke needs a window
            ' handle.
            Thread.Sleep(100)
            System.Windows.Forms.Application.DoEvents()
        Loop
    End Sub

    Private Sub FecharProgresso()
        If frm IsNot Nothing AndAlso frm.IsHandleCreated Then
            ' Close has to run on the form's own thread. Closing ends Application.Run there, which
            ' lets Join return.
            frm.Invoke(New Action(Sub() frm.Close()))
            progressoThread.Join() ' aguarda a thread finalizar
        End If
    End Sub

    ''' <summary>
    ''' Every access to the form goes through Invoke. Until the handle exists, updates are skipped
    ''' without error.
    ''' </summary>
    Private Sub AtualizarProgresso(valor As Integer, texto As String,
    Optional Estilo As ProgressBarStyle = ProgressBarStyle.Continuous)
        If frm IsNot Nothing AndAlso frm.IsHandleCreated Then
            frm.Invoke(Sub()
                           frm.ProgressBar1.Style = Estilo
                           frm.AtualizarProgresso(valor, texto)
                       End Sub)
        End If

    End Sub

    Private Sub AtualizarSubProgresso(valor As String, Optional isText As Boolean = False)
        If frm IsNot Nothing AndAlso frm.IsHandleCreated Then
            frm.Invoke(Sub() frm.AtualizarSubProgresso(valor, isText))
        End If
    End Sub

    ''' <summary>
    ''' Cancelado is read on the form's thread. Before the form is ready this reports False.
    ''' </summary>
    Private Function FoiCancelado() As Boolean
        If frm IsNot Nothing AndAlso frm.IsHandleCreated Then
            Return CBool(frm.Invoke(Function() frm.Cancelado))
        End If
        Return False
    End Function

    '*********************************************
    '*         CRIAÇÃO DE MODELOS 3D              *
    '*********************************************
    '=== Cria Assembly ===
    Public Sub CriarOcorrenciaNaMontagem(Estrutura As TreeNodeWPF, ConfigExport As ClasseConfiguracao)
        IniciarProgresso()

        '' conta todos os arquivos que serão processados dentro de MontagemRaiz
        Dim GetSelfAndDescendants As Func(Of TreeNodeWPF, IEnumerable(Of TreeNodeWPF)) = Nothing
        ' Yields the given node and every checked node beneath it, even a checked node under an
        ' unchecked parent. Only the first child of the root is counted, so the root needs at
        ' least one child or First throws.
        GetSelfAndDescendants = Function(node) node.Children.SelectMany(Function(f) GetSelfAndDescendants(f)).Where(Function(f) f.IsChecked).Prepend(node).Where(Function(n) n.IsChecked)
        Dim EstruturaItens = GetSelfAndDescendants(Estrutura.Children.First())


        ' Total de arquivos a serem processados
        TotalArquivos = EstruturaItens.Count

        ListaArquivosExcluidos = New List(Of ClassIgnoredFile)
        ListaArquivosInseridos = New List(Of String)

        ' Turned back on in Finally, so an error cannot leave the screen frozen.
        inventorApp.ScreenUpdating = False

        ModoImportacaoAtual = ConfigExport.EstruturaImportacao
        IncluirIProperties = ConfigExport.IncludeProperties

        Try
            ' One transaction wraps every change, so Abort on cancel or error rolls back the whole
            ' import. The active document must be an assembly, because the cast below fails
            ' otherwise and lands in Catch.
            oTrans = inventorApp.TransactionManager.StartTransaction(inventorApp.ActiveDocument, "Create Model")

            'Create new component file.
            Dim assemblyDoc As AssemblyDocument = inventorApp.ActiveDocument
            Dim FullFileName As String = $"{DiretorioSaida}\{System.IO.Path.GetFileNameWithoutExtension(IFCFileName)}.iam"
            ' Stops before renaming the active assembly to a path that another open document
            ' already holds.
            For Each doc As Document In Globals.g_inventorApplication.Documents
                If doc.FullFileName.Equals($"{DiretorioSaida}\{System.IO.Path.GetFileNameWithoutExtension(IFCFileName)}.iam") Then
                    Throw New InvalidOperationException($"The assembly file '{System.IO.Path.GetFileNameWithoutExtension(IFCFileName)}.iam' is already open.")
                End If
            Next
            assemblyDoc.FullFileName = FullFileName
            Dim compDef As AssemblyComponentDefinition = assemblyDoc.ComponentDefinition


            ' Redireciona conforme o modo configurado
            Select Case ConfigExport.EstruturaImportacao
                Case ClasseConfiguracao.TipoEstruturaImportacao.Assembly
                    InsertOccurence(Estrutura.Children(0), compDef)
                Case ClasseConfiguracao.TipoEstruturaImportacao.MultiBodyPart
                    CriarMultiBodyPart(Estrutura.Children(0), assemblyDoc)
                Case ClasseConfiguracao.TipoEstruturaImportacao.CompositePart
                    CriarCompositePart(Estrutura.Children(0), assemblyDoc)
            End Select

            If frm.Cancelado Then
                MsgBox("Process canceled by user", vbExclamation, "Import IFC")
                oTrans.Abort()
                oTrans = Nothing
            End If

        Catch ex As Exception
            oTrans.Abort()
            oTrans = Nothing
            MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical)
        Finally

            FecharProgresso()

            inventorApp.ScreenUpdating = True

            ' Runs even after an error or a cancel, so the view is always reoriented and fitted.
            Dim oCam As Camera = Globals.g_inventorApplication.ActiveView.Camera
            oCam.ViewOrientationType = ViewOrientationTypeEnum.kIsoTopRightViewOrientation
            oCam.Fit()

            ' Update the camera to the new settings.
            oCam.Apply()

            ProcessIsCanceled = frm.Cancelado

            ' An aborted transaction is already over, and End would throw.
            If oTrans IsNot Nothing Then oTrans.End()
        End Try

    End Sub

    ''' <summary>
    ''' Walks the checked tree depth-first. Spatial structure elements add no level of their own,
    ''' and their children go straight into the current assembly. Other items with children become a
    ''' subassembly, and leaves become part occurrences.
    ''' </summary>
    Private Sub InsertOccurence(EstruturaItens As TreeNodeWPF, assemblyDef As AssemblyComponentDefinition)
        If frm.Cancelado Then Exit Sub
        For Each ItemArvore As TreeNodeWPF In EstruturaItens.Children

            If Not ItemArvore.IsChecked Then Continue For

            If frm.Cancelado Then Exit Sub

            ' Atualiza o progresso na thread da UI
            Dim percent As Integer = CInt((ArquivosProcessados / TotalArquivos) * 100)
            AtualizarProgresso(percent, $"Process element: {ItemArvore.Name}")


            Try

                ' Spatial elements skip the ArquivosProcessados += 1 at the end of the loop and so never
                ' advance the counter.
                If ItemArvore.IsSpatialStructureElement Then

                    ' Processa filhos recursivamente
                    InsertOccurence(ItemArvore, assemblyDef)
                    Continue For

                End If

                ' When the item has children, PartAtual only supplies the occurrence name. Its own
                ' mesh is not placed.
                Dim PartAtual As ClasseModelo3D = ItemArvore.Modelo3D
                ' Se existe subitens processa recursivamente
                If ItemArvore.Children.Count > 0 Then
                    ' Cria sub montagem para este item
                    'Create new component file.
                    If PartAtual Is Nothing Then

                        Dim SubMontagem As AssemblyDocument = inventorApp.Documents.Add(DocumentTypeEnum.kAssemblyDocumentObject, "", False)
                        ' Keeps the text before the first colon, so "A:B" gives "A".
                        Dim SubMontageName As String = ItemArvore.Name.Split(":").First
                        Dim SubMontagemPath As String = GerarNomeUnico(DiretorioSaida, SubMontageName, "iam", ListaArquivosInseridos)
                        SubMontagem.FullFileName = SubMontagemPath
                        ListaArquivosInseridos.Add(SubMontagemPath)
                        Dim t1 As Matrix = inventorApp.TransientGeometry.CreateMatrix
                        Dim Occurence0 = assemblyDef.Occurrences.AddByComponentDefinition(SubMontagem.ComponentDefinition, t1)
                        Try
                            ' Occurrence names must be unique within an assembly and a duplicate
                            ' throws. The fallback appends the progress counter.
                            Occurence0.Name = ItemArvore.Name
                        Catch ex As Exception
                            Occurence0.Name = $"{ItemArvore.Name}_{ArquivosProcessados}"
                        End Try

                        'Create new component file.

                        InsertOccurence(ItemArvore, SubMontagem.ComponentDefinition)

                        If ClassConfig.IncludeProperties Then AdicionarIProperties(SubMontagem, ItemArvore)

                    Else

                        Dim SubMontagem As AssemblyDocument = inventorApp.Documents.Add(DocumentTypeEnum.kAssemblyDocumentObject, "", False)
                        Dim SubMontageName As String = ItemArvore.Name.Split(":").First
                        Dim SubMontagemPath As String = GerarNomeUnico(DiretorioSaida, SubMontageName, "iam", ListaArquivosInseridos)
                        SubMontagem.FullFileName = SubMontagemPath
                        ListaArquivosInseridos.Add(SubMontagemPath)
                        Dim t1 As Matrix = inventorApp.TransientGeometry.CreateMatrix
                        Dim Occurence0 = assemblyDef.Occurrences.AddByComponentDefinition(SubMontagem.ComponentDefinition, t1)

                        Try
                            Occurence0.Name = PartAtual.Name
                        Catch ex As Exception
                            Occurence0.Name = $"{PartAtual.Name}_{ArquivosProcessados}"

                        End Try

                        InsertOccurence(ItemArvore, SubMontagem.ComponentDefinition)
                        If ClassConfig.IncludeProperties Then AdicionarIProperties(SubMontagem, ItemArvore)

                    End If
                Else

                    If frm.Cancelado Then Exit Sub

                    ' Criar e exportar peça
                    If PartAtual IsNot Nothing Then
                        Dim peca As PartDocument = CriarPeca(PartAtual)
                        If frm.Cancelado Then Exit Sub


                        If ClassConfig.IncludeProperties Then AdicionarIProperties(peca, ItemArvore)

                        'Place the part in the new assembly.
                        Dim t1 As Matrix = ConverterXbimMatrixParaInventorMatrix(PartAtual.Transformation)
                        assemblyDef.Occurrences.AddByComponentDefinition(peca.ComponentDefinition, t1)

                    End If
                End If

            Catch ex As Exception
                'Falha no registro do item! Então não trabalharemos com o mesmo
                ' vamos verificar se ele não possuía Malha
                If ItemArvore.Modelo3D IsNot Nothing Then

                    ' Only elements that have a mesh are reported. Failures on pure containers are
                    ' dropped without a record.
                    ListaArquivosExcluidos.Add(
                        New ClassIgnoredFile With {.Name = ItemArvore.Name,
                                                   .ID = ItemArvore.Id,
                                                   .Motivo = ex.Message
                                                   })

                End If
            End Try

            'Update the progress bar
            ArquivosProcessados += 1


        Next


    End Sub

    ' Reaproveita a peça já criada para geometrias idênticas
    Private Function CriarPeca(Modelo As ClasseModelo3D) As PartDocument
        ' The cache lives for this instance, so identical meshes anywhere in the run share one
        ' PartDocument. Properties written for a later element land on that same shared document.
        Dim hashGeometria As String = GerarHashGeometria(Modelo)
        Dim peca As PartDocument = Nothing

        If geometriasCriadas.ContainsKey(hashGeometria) Then
            peca = geometriasCriadas(hashGeometria)
        Else
            peca = CriarIpt(Modelo)
            geometriasCriadas(hashGeometria) = peca
        End If

        Return peca
    End Function

    ''' <summary>
    ''' One planar face per triangle, in one shell. Vertices and edges are cached by mesh index, so
    ''' adjacent triangles share edges instead of each getting its own copy.
    ''' </summary>
    Private Function CriarIpt(Modelo3D As ClasseModelo3D) As PartDocument
        'Cria o corpo transiente e a peça que o recebe
        Dim transientBRep As TransientBRep = inventorApp.TransientBRep
        Dim oSBDef As SurfaceBodyDefinition = transientBRep.CreateSurfaceBodyDefinition
        Dim LumpDef = oSBDef.LumpDefinitions.Add
        Dim FaceShellDef As FaceShellDefinition = LumpDef.FaceShellDefinitions.Add()
        Dim tg As TransientGeometry = inventorApp.TransientGeometry

        Dim vertexDict As New Dictionary(Of Integer, VertexCacheItem)
        Dim edgeDict As New Dictionary(Of String, EdgeDefinition)

        Dim TotalFacets As Integer = Modelo3D.Indices.Count \ 3

        ' Indices are read in triples. If the count is not a multiple of 3, the last partial
        ' triple throws inside the Try and is dropped.
        For i As Integer = 0 To Modelo3D.Indices.Count - 1 Step 3

            ' On cancel this returns Nothing, and the caller checks Cancelado before using the
            ' result.
            If frm.Cancelado Then Exit Function

            Try

                Dim idx1 = Modelo3D.Indices(i)
                Dim idx2 = Modelo3D.Indices(i + 1)
                Dim idx3 = Modelo3D.Indices(i + 2)

                ' Obter vértices sob demanda
                Dim v1 As VertexCacheItem = GetOrCreateVertex(idx1, Modelo3D, vertexDict, oSBDef, tg)
                Dim v2 As VertexCacheItem = GetOrCreateVertex(idx2, Modelo3D, vertexDict, oSBDef, tg)
                Dim v3 As VertexCacheItem = GetOrCreateVertex(idx3, Modelo3D, vertexDict, oSBDef, tg)

                ' Obter edges sob demanda
                Dim edgeA As EdgeDefinition = GetOrCreateEdge(idx1, idx2, v1, v2, edgeDict, oSBDef, tg)
                Dim edgeB As EdgeDefinition = GetOrCreateEdge(idx2, idx3, v2, v3, edgeDict, oSBDef, tg)
                Dim edgeC As EdgeDefinition = GetOrCreateEdge(idx3, idx1, v3, v1, edgeDict, oSBDef, tg)

                ' Any failure building one face is swallowed, and the body is built without that
                ' triangle.
                Dim normal = CalcularVetorNormal(v1.Point, v2.Point, v3.Point, tg)
                Dim centroid = CalcularCentroideTriangulo(v1.Point, v2.Point, v3.Point, tg)

                ' Cria o plano da face no centroide, orientado pela normal
                Dim faceDef As FaceDefinition = FaceShellDef.FaceDefinitions.Add(tg.CreatePlane(centroid, normal))

                Dim edgeLoopDef As EdgeLoopDefinition = faceDef.EdgeLoopDefinitions.Add

                ' An edge made by an earlier triangle may run the other way, so its use is opposed.
                edgeLoopDef.EdgeUseDefinitions.Add(edgeA, edgeA.StartVertex IsNot v1.Vertex)
                edgeLoopDef.EdgeUseDefinitions.Add(edgeB, edgeB.StartVertex IsNot v2.Vertex)
                edgeLoopDef.EdgeUseDefinitions.Add(edgeC, edgeC.StartVertex IsNot v3.Vertex)

                ' Example: 300 indices give 100 facets, and i = 150 gives 50. With no facets the
                ' loop never runs, so there is no division by zero.
                Dim percent = (i \ 3) / (TotalFacets) * 100

                AtualizarSubProgresso(percent)


            Catch ex As Exception
                'Falha de face Então não trabalharemos com a mesma
            End Try

        Next

        AtualizarSubProgresso("Create transient Body, please wait...", True)
        Dim transientBody As SurfaceBody
        transientBody = oSBDef.CreateTransientSurfaceBody()

        ' Cria a peça que receberá o corpo
        Dim partDoc As PartDocument = inventorApp.Documents.Add(DocumentTypeEnum.kPartDocumentObject, "", False)
        Dim partPath As String = GerarNomeUnico(DiretorioSaida, Modelo3D.Name, "ipt", ListaArquivosInseridos)
        partDoc.FullFileName = partPath
        ListaArquivosInseridos.Add(partPath)
        partDoc.DisplayNameOverridden = True
        partDoc.DisplayName = Modelo3D.Name

        ' Sem cor definida usa a primeira aparência do documento
        If Modelo3D.SurfaceColour.R = 0 AndAlso Modelo3D.SurfaceColour.G = 0 AndAlso Modelo3D.SurfaceColour.B = 0 Then
            ' Pure black 0,0,0 is treated as no colour, so a black element also gets the
            ' document's first asset.
            partDoc.ActiveAppearance = partDoc.Assets(1)
        Else
            partDoc.ActiveAppearance = ObterOuCriarAparenciaRGB(partDoc, Modelo3D.SurfaceColour.R, Modelo3D.SurfaceColour.G, Modelo3D.SurfaceColour.B)
        End If

        Dim partCompDef As PartComponentDefinition = partDoc.ComponentDefinition
        ' The body is added as a non-parametric base feature with surface output, not as a solid.
        Dim boxDef As NonParametricBaseFeatureDefinition = partCompDef.Features.NonParametricBaseFeatures.CreateDefinition
        Dim objs As ObjectCollection = inventorApp.TransientObjects.CreateObjectCollection
        objs.Add(transientBody)
        boxDef.BRepEntities = objs
        boxDef.OutputType = BaseFeatureOutputTypeEnum.kSurfaceOutputType
        partCompDef.Features.NonParametricBaseFeatures.AddByDefinition(boxDef)

        Return partDoc
    End Function

    Private Sub CriarMultiBodyPart(root As TreeNodeWPF, assemblyDoc As AssemblyDocument)
        Try

            ' 1. Nome e preparação
            Dim baseName As String = $"galriVo (MultiBody Import)_{Now.Ticks}"
            ' The name carries the tick count, so each run writes a new file name.
            Dim assemblyDef = assemblyDoc.ComponentDefinition

            ' 2. Criar novo Part
            Dim partDoc = DirectCast(inventorApp.Documents.Add(DocumentTypeEnum.kPartDocumentObject, "", False), PartDocument)
            partDoc.DisplayNameOverridden = True
            partDoc.DisplayName = baseName
            partDoc.FullFileName = $"{DiretorioSaida}\{partDoc.DisplayName}.ipt"
            Dim partCompDef As PartComponentDefinition = partDoc.ComponentDefinition

            ' 3. Coletar todos os bodies com nome + cor
            Dim listaBodies As New List(Of BodyComCor)
            ' Bodies come in depth-first order, each parent before its children.
            AdicionarBodiesRecursivo(root, listaBodies, partDoc)

            Dim total As Integer = listaBodies.Count
            Dim count As Integer = 0
            For Each item In listaBodies

                Dim body As SurfaceBody = item.Body
                Dim cor As ClasseModelo3D.CorRGB = item.Cor

                If frm.Cancelado Then Exit For

                count += 1

                ' Example: body 3 of 12 gives 25. With an empty list the loop never runs.
                Dim percentual = CInt((count / total) * 100)
                AtualizarProgresso(percentual, $"Creating body {count} of {total}")


                Try
                    If body Is Nothing Then Continue For
                    If body.Faces.Count = 0 Then Continue For

                    Dim boxDef = partCompDef.Features.NonParametricBaseFeatures.CreateDefinition
                    Dim objs As ObjectCollection = inventorApp.TransientObjects.CreateObjectCollection
                    objs.Add(body)
                    boxDef.BRepEntities = objs
                    boxDef.OutputType = BaseFeatureOutputTypeEnum.kSurfaceOutputType

                    Dim opaco As Asset = ObterOuCriarAparenciaRGB(partDoc, cor.R, cor.G, cor.B)
                    Dim patchFeature = partCompDef.Features.NonParametricBaseFeatures.AddByDefinition(boxDef)


                    ' ✅ Dá um nome único à feature no PartComponentDefinition
                    Dim nomeFeatureUnico As String = GerarNomeUnicoFeature(partCompDef, item.Name)
                    ' Feature names must be unique within the part, so a repeated element name
                    ' gets a numeric suffix.
                    patchFeature.Name = nomeFeatureUnico

                    ' 🔸 Nome do corpo para o browser
                    Dim bodyCriado As SurfaceBody = partCompDef.SurfaceBodies(partCompDef.SurfaceBodies.Count)

                    ' The feature just added holds one body, the newest one, last in SurfaceBodies.
                    bodyCriado.Name = item.Name
                    bodyCriado.Appearance = opaco

                Catch ex As Exception
                    ' Ignora corpo problemático
                    Debug.Print("Erro criando body: " & ex.Message)
                End Try

            Next


            ' 5. Inserir o part como ocorrência na montagem
            Dim transform As Matrix = inventorApp.TransientGeometry.CreateMatrix()
            assemblyDef.Occurrences.AddByComponentDefinition(partDoc.ComponentDefinition, transform)

        Catch ex As Exception
            MsgBox("Error creating MultiBody Part: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Unites all bodies into one surface body. Each body that fails to unite becomes a separate
    ''' base feature, so no geometry is lost.
    ''' </summary>
    Private Sub CriarCompositePart(root As TreeNodeWPF, assemblyDoc As AssemblyDocument)
        Try
            ' 1. Preparação
            Dim baseName As String = $"galriVo (Composite Import)_{Now.Ticks}"
            Dim assemblyDef = assemblyDoc.ComponentDefinition

            ' 2. Criar novo Part
            Dim partDoc = DirectCast(inventorApp.Documents.Add(DocumentTypeEnum.kPartDocumentObject, "", False), PartDocument)
            partDoc.DisplayNameOverridden = True
            partDoc.DisplayName = baseName
            partDoc.FullFileName = $"{DiretorioSaida}\{partDoc.DisplayName}.ipt"
            Dim partCompDef As PartComponentDefinition = partDoc.ComponentDefinition

            ' 3. Coletar todos os bodies com nome + cor
            Dim listaBodies As New List(Of BodyComCor)
            AdicionarBodiesRecursivo(root, listaBodies, partDoc)

            ' With no bodies nothing is inserted into the assembly.
            If listaBodies.Count = 0 Then Exit Sub

            ' 4. Unir com TransientBRep
            AtualizarSubProgresso("Creating composite body...", True)

            Dim transient As TransientBRep = inventorApp.TransientBRep
            ' The first body is copied before unioning because DoBoolean changes its first
            ' argument in place. The copy becomes the accumulating result.
            Dim result As SurfaceBody = Nothing

            ' Inicia com uma cópia do primeiro body
            result = transient.Copy(listaBodies(0).Body)
            Dim bodiesFalhados As New List(Of SurfaceBody)


            For i As Integer = 1 To listaBodies.Count - 1
                If frm.Cancelado Then Exit For
                Try
                    ' Unions run in collection order, and each one grows result.
                    transient.DoBoolean(result, listaBodies(i).Body, BooleanTypeEnum.kBooleanTypeUnion)
                Catch ex As Exception
                    'Guarda o body que não pôde ser unido
                    Debug.Print($"Boolean falhou: {ex.Message}")
                    bodiesFalhados.Add(listaBodies(i).Body)
                End Try
            Next

            ' 5. Criar o composite base (union dos que conseguiram unir)
            Dim boxDef = partCompDef.Features.NonParametricBaseFeatures.CreateDefinition()
            Dim objs As ObjectCollection = inventorApp.TransientObjects.CreateObjectCollection
            objs.Add(result)

            ' Cria cada body falhado como uma nova BaseFeature
            For Each bodyFalhado In bodiesFalhados
                Try
                    Dim novoObjs As ObjectCollection = inventorApp.TransientObjects.CreateObjectCollection
                    novoObjs.Add(transient.Copy(bodyFalhado))

                    Dim novoBoxDef = partCompDef.Features.NonParametricBaseFeatures.CreateDefinition()
                    novoBoxDef.BRepEntities = novoObjs
                    novoBoxDef.OutputType = BaseFeatureOutputTypeEnum.kSurfaceOutputType

                    partCompDef.Features.NonParametricBaseFeatures.AddByDefinition(novoBoxDef)

                Catch ex As Exception
                    Debug.Print("Erro ao adicionar body falhado: " & ex.Message)
                End Try
            Next

            ' The union feature is added after the features for the failed bodies, so it comes
            ' last in the feature list.
            boxDef.BRepEntities = objs
            boxDef.OutputType = BaseFeatureOutputTypeEnum.kSurfaceOutputType

            partCompDef.Features.NonParametricBaseFeatures.AddByDefinition(boxDef)

            ' 6. Inserir o part como ocorrência na montagem
            Dim transform As Matrix = inventorApp.TransientGeometry.CreateMatrix()
            assemblyDef.Occurrences.AddByComponentDefinition(partDoc.ComponentDefinition, transform)

        Catch ex As Exception
            MsgBox("Error creating CompositePart: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Example: if "Wall" and "Wall_1" exist, this returns "Wall_2". Each attempt rescans every
    ''' feature.
    ''' </summary>
    Private Function GerarNomeUnicoFeature(compDef As PartComponentDefinition, nomeBase As String) As String
        Dim nomeFinal As String = nomeBase
        Dim sufixo As Integer = 1
        Dim existeDuplicado As Boolean = True

        While existeDuplicado
            existeDuplicado = False
            ' Compared case-sensitively with =.
            For Each f As PartFeature In compDef.Features
                If f.Name = nomeFinal Then
                    existeDuplicado = True
                    Exit For
                End If
            Next
            If existeDuplicado Then
                nomeFinal = $"{nomeBase}_{sufixo}"
                sufixo += 1
            End If
        End While

        Return nomeFinal
    End Function

    ''' <summary>
    ''' Description and Part Number go into the standard design tracking set, and everything else
    ''' goes into user-defined properties. NameInventor falls back to NameIFC, and a property with
    ''' neither name is skipped.
    ''' </summary>
    Private Sub AdicionarIProperties(doc As Document, modelo As TreeNodeWPF)
        Try
            Dim props As PropertySet = doc.PropertySets("Inventor User Defined Properties")
            Dim designProps As PropertySet = doc.PropertySets("Design Tracking Properties")

            For Each prop In modelo.MappedProperties
                Dim invName As String = prop.NameInventor
                If String.IsNullOrWhiteSpace(invName) Then invName = prop.NameIFC

                If String.IsNullOrWhiteSpace(invName) Then Continue For
                ' Trimmed and lowercased, so "  Part Number " matches "part number".
                Dim key = invName.Trim.ToLower

                Try
                    If key = "description" OrElse key = "descrição" Then
                        ' 🔧 Preenchendo os campos padrão do Inventor
                        designProps.Item("Description").Value = prop.Valor
                    ElseIf key = "part number" OrElse key = "partnumber" OrElse key = "código" Then
                        designProps.Item("Part Number").Value = prop.Valor
                    Else
                        ' Campo customizado
                        Try
                            ' Add throws when the name already exists, so the value is written
                            ' over the existing property instead.
                            props.Add(prop.Valor, invName)
                        Catch
                            ' Já existe? Tenta sobrescrever
                            props.Item(invName).Value = prop.Valor
                        End Try


                    End If
                Catch
                    ' Ignora se propriedade não estiver disponível
                End Try
            Next
        Catch
            ' Pode falhar em modelos sem suporte a propriedades
        End Try
    End Sub

    ''' <summary>
    ''' An unchecked child skips its whole subtree, which differs from the count in
    ''' CriarOcorrenciaNaMontagem.
    ''' </summary>
    Private Sub AdicionarBodiesRecursivo(node As TreeNodeWPF, bodies As List(Of BodyComCor), partDoc As PartDocument)

        If frm.Cancelado Then Exit Sub

        For Each filho In node.Children

            ' A child whose geometry fails is skipped, but its descendants are still visited.
            If filho.IsChecked = False Then Continue For

            ' 🔁 Cria o body do próprio item primeiro
            Try
                If filho.Modelo3D IsNot Nothing Then
                    Dim body = CriarSurfaceBody(filho.Modelo3D, partDoc)
                    If body IsNot Nothing Then
                        bodies.Add(New BodyComCor With {
                            .Body = body,
                            .Cor = filho.Modelo3D.SurfaceColour,
                            .Name = filho.Name
                        })

                    End If
                End If
            Catch ex As Exception
                ' Ignora geometrias inválidas
            End Try

            ' 👇 Agora continua descendo a árvore
            If filho.Children.Count > 0 Then
                AdicionarBodiesRecursivo(filho, bodies, partDoc)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Same construction as CriarIpt, but it returns only the transient body, with no part or file.
    ''' On cancel it returns Nothing, and the caller drops that.
    ''' </summary>
    Private Function CriarSurfaceBody(Modelo3D As ClasseModelo3D, partDoc As PartDocument) As SurfaceBody
        Dim transientBRep As TransientBRep = inventorApp.TransientBRep
        Dim oSBDef As SurfaceBodyDefinition = transientBRep.CreateSurfaceBodyDefinition
        Dim LumpDef = oSBDef.LumpDefinitions.Add
        Dim FaceShellDef As FaceShellDefinition = LumpDef.FaceShellDefinitions.Add()
        Dim tg As TransientGeometry = inventorApp.TransientGeometry

        Dim vertexDict As New Dictionary(Of Integer, VertexCacheItem)
        Dim edgeDict As New Dictionary(Of String, EdgeDefinition)

        Dim TotalFacets As Integer = Modelo3D.Indices.Count \ 3

        For i As Integer = 0 To Modelo3D.Indices.Count - 1 Step 3

            If frm.Cancelado Then Exit Function

            Try

                Dim idx1 = Modelo3D.Indices(i)
                Dim idx2 = Modelo3D.Indices(i + 1)
                Dim idx3 = Modelo3D.Indices(i + 2)

                ' Obter vértices sob demanda
                Dim v1 As VertexCacheItem = GetOrCreateVertex(idx1, Modelo3D, vertexDict, oSBDef, tg)
                Dim v2 As VertexCacheItem = GetOrCreateVertex(idx2, Modelo3D, vertexDict, oSBDef, tg)
                Dim v3 As VertexCacheItem = GetOrCreateVertex(idx3, Modelo3D, vertexDict, oSBDef, tg)

                ' Obter edges sob demanda
                Dim edgeA As EdgeDefinition = GetOrCreateEdge(idx1, idx2, v1, v2, edgeDict, oSBDef, tg)
                Dim edgeB As EdgeDefinition = GetOrCreateEdge(idx2, idx3, v2, v3, edgeDict, oSBDef, tg)
                Dim edgeC As EdgeDefinition = GetOrCreateEdge(idx3, idx1, v3, v1, edgeDict, oSBDef, tg)

                ' Criar a face (novo loop independente por face, sem compartilhar loops de borda)
                Dim normal = CalcularVetorNormal(v1.Point, v2.Point, v3.Point, tg)
                Dim centroid = CalcularCentroideTriangulo(v1.Point, v2.Point, v3.Point, tg)

                ' Cria o plano da face no centroide, orientado pela normal
                Dim faceDef As FaceDefinition = FaceShellDef.FaceDefinitions.Add(tg.CreatePlane(centroid, normal))

                Dim edgeLoopDef As EdgeLoopDefinition = faceDef.EdgeLoopDefinitions.Add

                ' Add the edges to the edge loop definition. The order of the edges must
                ' be in the order you travel around the loop. An edge made by an earlier
                ' triangle may run the other way, so its use is marked as opposed to it.
                edgeLoopDef.EdgeUseDefinitions.Add(edgeA, edgeA.StartVertex IsNot v1.Vertex)

                ' Add the second edge.
                edgeLoopDef.EdgeUseDefinitions.Add(edgeB, edgeB.StartVertex IsNot v2.Vertex)

                ' Add the last edge in the loop.
                edgeLoopDef.EdgeUseDefinitions.Add(edgeC, edgeC.StartVertex IsNot v3.Vertex)

                Dim percent = (i \ 3) / (TotalFacets) * 100

                AtualizarSubProgresso(percent)


            Catch ex As Exception
                'Falha de face Então não trabalharemos com a mesma
            End Try

            ' Example: i = 150 of 600 indices gives 25.
            Dim percPercent = (i / Modelo3D.Indices.Count) * 100
            AtualizarProgresso(percPercent, $"Converting: {Modelo3D.Name}")

        Next

        ' Create the transient features
        AtualizarProgresso(100, "Finishing, please wait...")
        AtualizarSubProgresso("Create transient Body, please wait...", True)
        Dim transientBody As SurfaceBody
        transientBody = oSBDef.CreateTransientSurfaceBody()

        Return transientBody


    End Function

    ' Função auxiliar para obter ou criar vértices
    Private Function GetOrCreateVertex(idx As Integer, modelo As ClasseModelo3D, cache As Dictionary(Of Integer, VertexCacheItem), bodyDef As SurfaceBodyDefinition, tg As TransientGeometry) As VertexCacheItem
        ' Se o vértice já existe no cache, retorna
        If cache.ContainsKey(idx) Then
            ' One vertex per mesh index, so every triangle that uses the index shares the same
            ' vertex.
            Return cache(idx)
        End If

        ' Caso contrário, cria o ponto e o vértice
        Dim coord = modelo.Coordenadas(idx)
        ' Inventor's API works in centimetres. Dividing by 10 treats the mesh as millimetres, so
        ' 2500 becomes 250. The translation in ConverterXbimMatrixParaInventorMatrix uses the same
        ' factor, and the two must stay in step.
        Dim point = tg.CreatePoint(coord.X / 10, coord.Y / 10, coord.Z / 10)
        Dim vertex = bodyDef.VertexDefinitions.Add(point)

        ' Armazena no cache e retorna
        Dim cacheItem As New VertexCacheItem With {
        .Vertex = vertex,
        .Point = point
    }
        cache.Add(idx, cacheItem)
        Return cacheItem
    End Function

    ' Função auxiliar para obter ou criar arestas (edges)
    Private Function GetOrCreateEdge(idxA As Integer,
                                         idxB As Integer,
                                         vA As VertexCacheItem,
                                         vB As VertexCacheItem,
                                         cache As Dictionary(Of String, EdgeDefinition),
                                         bodyDef As SurfaceBodyDefinition,
                                         tg As TransientGeometry) As EdgeDefinition
        ' Cria uma chave única para a aresta (para identificar a aresta no cache)
        Dim edgeKey = $"{Math.Min(idxA, idxB)}_{Math.Max(idxA, idxB)}"

        ' Verifica se a aresta já existe no cache
        If cache.ContainsKey(edgeKey) Then
            ' The key ignores direction, so indices 7,3 and 3,7 both give "3_7" and neighbouring
            ' triangles reuse one edge. The edge keeps the direction of the first triangle that
            ' created it.
            Return cache(edgeKey)
        End If

        ' Cria a aresta
        Dim line = tg.CreateLineSegment(
        vA.Point,
        vB.Point
    )

        ' Cria a aresta e armazena no cache
        Dim edgeDef As EdgeDefinition = bodyDef.EdgeDefinitions.Add(
        vA.Vertex,
        vB.Vertex,
        line
    )

        cache.Add(edgeKey, edgeDef)
        Return edgeDef
    End Function

    ''' <summary>
    ''' Colour components are expected in 0 to 1 and scaled to 0 to 255. The appearance name doubles
    ''' as a cache key, so each colour exists only once per document.
    ''' </summary>
    Private Function ObterOuCriarAparenciaRGB(oDoc As Document, R As Double, G As Double, B As Double) As Asset
        Dim assets As Assets = oDoc.Assets ' Cria uma chave única com base nos valores RGB
        ' Example: 0.2, 0.4, 1 gives "galriVo_51_102_255". CInt rounds half to even.
        Dim chaveCor As String = $"galriVo_{CInt(R * 255)}_{CInt(G * 255)}_{CInt(B * 255)}"

        ' Verifica se já existe uma aparência com esse nome
        For Each asset As Asset In assets
            If asset.DisplayName = chaveCor Then
                Return asset
            End If
        Next

        ' Cria nova aparência baseada em um material existente (ex: "Generic") com o nome da chave
        Dim novoAsset As Asset = assets.Add(AssetTypeEnum.kAssetTypeAppearance, "Generic", , chaveCor)

        ' Define a cor
        Dim corAsset As ColorAssetValue = novoAsset.Item("generic_diffuse")
        corAsset.Value = inventorApp.TransientObjects.CreateColor(CInt(R * 255), CInt(G * 255), CInt(B * 255), 1)

        Return novoAsset
    End Function

    ' Funçao que calcula o centroide do triângulo
    Private Function CalcularCentroideTriangulo(p1 As Point, p2 As Point, p3 As Point, tg As TransientGeometry) As Point
        Dim centroidX = (p1.X + p2.X + p3.X) / 3
        Dim centroidY = (p1.Y + p2.Y + p3.Y) / 3
        Dim centroidZ = (p1.Z + p2.Z + p3.Z) / 3

        Return tg.CreatePoint(centroidX, centroidY, centroidZ)
    End Function

    ' Função que calcula o vetor normal para o triângulo formado por três pontos
    Private Function CalcularVetorNormal(p1 As Point, p2 As Point, p3 As Point, tg As TransientGeometry) As Vector
        ' Vetor de A para B
        Dim ab = tg.CreateVector(p2.X - p1.X, p2.Y - p1.Y, p2.Z - p1.Z)

        ' Vetor de A para C
        Dim ac = tg.CreateVector(p3.X - p1.X, p3.Y - p1.Y, p3.Z - p1.Z)

        ' Produto vetorial AB x AC para obter o vetor normal
        Dim normal = ab.CrossProduct(ac)

        ' Normalizar o vetor normal
        normal.Normalize()

        ' AB × AC follows the right-hand rule, so the normal depends on the index order of the
        ' triangle. Collinear points give a zero vector, and any failure from that is caught by
        ' the caller's per-face Try.
        Return normal
    End Function

    ' Função que converte uma Matrix do Xbim para uma Matrix do Inventor
    Private Function ConverterXbimMatrixParaInventorMatrix(xbimMatrix As XbimMatrix3D) As Inventor.Matrix
        ' Cria uma matriz do Inventor usando a geometria transiente
        Dim invMatrix As Inventor.Matrix = inventorApp.TransientGeometry.CreateMatrix()

        ' Define os valores da matriz
        invMatrix.Cell(1, 1) = xbimMatrix.M11
        ' xBIM stores the translation in the Offset row, while Inventor keeps it in column 4. The
        ' rotation is therefore transposed, with M21 going to Cell(1,2).
        invMatrix.Cell(1, 2) = xbimMatrix.M21
        invMatrix.Cell(1, 3) = xbimMatrix.M31
        ' Divided by 10 to match the vertex scaling.
        invMatrix.Cell(1, 4) = xbimMatrix.OffsetX / 10

        invMatrix.Cell(2, 1) = xbimMatrix.M12
        invMatrix.Cell(2, 2) = xbimMatrix.M22
        invMatrix.Cell(2, 3) = xbimMatrix.M32
        invMatrix.Cell(2, 4) = xbimMatrix.OffsetY / 10

        invMatrix.Cell(3, 1) = xbimMatrix.M13
        invMatrix.Cell(3, 2) = xbimMatrix.M23
        invMatrix.Cell(3, 3) = xbimMatrix.M33
        invMatrix.Cell(3, 4) = xbimMatrix.OffsetZ / 10

        ' A última linha da matriz é sempre [0, 0, 0, 1]
        invMatrix.Cell(4, 1) = 0
        invMatrix.Cell(4, 2) = 0
        invMatrix.Cell(4, 3) = 0
        invMatrix.Cell(4, 4) = 1

        Return invMatrix
    End Function

    Private Function GerarHashGeometria(modelo As ClasseModelo3D) As String
        Dim sb As New System.Text.StringBuilder

        ' Verifica se a lista de coordenadas não é nula
        If modelo.Coordenadas Is Nothing Then
            Exit Function
        End If

        ' Coordenadas de vértices com arredondamento de 3 casas decimais
        For Each coordenada In modelo.Coordenadas
            ' Rounding to 3 decimals keeps floating-point noise from splitting identical shapes.
            ' The format follows the current culture, which stays consistent within one run.
            sb.AppendFormat("{0:0.###},{1:0.###},{2:0.###};", coordenada.X, coordenada.Y, coordenada.Z)
        Next

        ' Indices de faces, concatenados de forma consistente
        For Each idx In modelo.Indices
            ' Indices are included so the same points with a different triangulation hash
            ' differently.
            sb.Append(idx).Append(",")
        Next

        ' Converte para bytes e gera o hash
        Dim bytes = System.Text.Encoding.UTF8.GetBytes(sb.ToString())
        ' The result is 64 lowercase hex characters.
        Using sha As Security.Cryptography.SHA256 = Security.Cryptography.SHA256.Create()
            Dim hashBytes = sha.ComputeHash(bytes)
            Return BitConverter.ToString(hashBytes).Replace("-", "").ToLowerInvariant()
        End Using

    End Function

    ''' <summary>
    ''' Uniqueness is checked only against the paths already used in this run, not against files on
    ''' disk.
    ''' </summary>
    Private Function GerarNomeUnico(diretorio As String, nomeBase As String, extensao As String, lista As List(Of String)) As String
        ' Garante um nome válido para usar no sistema de arquivos
        Dim nomeArquivo As String = LimparNomeArquivo(nomeBase)
        Dim caminhoCompleto As String = System.IO.Path.Combine(diretorio, $"{nomeArquivo}.{extensao}")

        ' Compared ignoring case, as Windows file names are, so "Wall" and "wall" are one name.
        If Not lista.Contains(caminhoCompleto, StringComparer.OrdinalIgnoreCase) Then
            Return caminhoCompleto
        End If

        ' Caso já exista, começa a adicionar sufixo incremental
        Dim contador As Integer = 1
        ' Example: if Wall.ipt is taken this tries Wall_1.ipt, then Wall_2.ipt, and so on.
        Do
            caminhoCompleto = System.IO.Path.Combine(diretorio, $"{nomeArquivo}_{contador}.{extensao}")
            contador += 1
        Loop While lista.Contains(caminhoCompleto, StringComparer.OrdinalIgnoreCase)

        Return caminhoCompleto
    End Function

    ''' <summary>
    ''' Each character that is invalid in a file name becomes "_", so "A/B" gives "A_B".
    ''' </summary>
    Public Function LimparNomeArquivo(nome As String) As String

        Dim caracteresInvalidos As Char() = System.IO.Path.GetInvalidFileNameChars()
        For Each c As Char In caracteresInvalidos
            nome = nome.Replace(c, "_"c) ' Substitui cada caractere inválido por '_'

        Next
        Return nome
    End Function

End Class
