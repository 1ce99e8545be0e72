' Stand-in for xBIM (Xbim.Essentials and Xbim.Geometry), which no registry serves here. It is not an
' IFC engine: it reads IFC (STEP) text itself and meshes only what is already a mesh,
' IfcTriangulatedFaceSet, placed by its IfcLocalPlacement chain, with the colour of its
' IfcSurfaceStyle. Only the members that the add-in calls.
Imports System.IO
Imports Xbim.Common
Imports Xbim.Common.Geometry
Imports Xbim.Ifc
Imports Xbim.Ifc4.Interfaces

Namespace Xbim.Common
    Public Interface IPersistEntity
        ReadOnly Property EntityLabel As Integer
    End Interface

    ''' <summary>
    ''' Open never sets these, so Precision and DeflectionAngle stay 0 in this stub, whereas the
    ''' real IfcStore fills its ModelFactors from the file's units and precision.
    ''' </summary>
    Public Class ModelFactors
        Public Property Precision As Double
        Public Property DeflectionAngle As Double
    End Class
End Namespace

Namespace Xbim.Common.Geometry
    Public Structure XbimPoint3D
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double
    End Structure

    ''' <summary>Rows M1*, M2*, M3* are the X, Y and Z axes; the offset row is the translation.</summary>
    Public Structure XbimMatrix3D
        Public Property M11 As Double
        Public Property M12 As Double
        Public Property M13 As Double
        Public Property M21 As Double
        Public Property M22 As Double
        Public Property M23 As Double
        Public Property M31 As Double
        Public Property M32 As Double
        Public Property M33 As Double
        Public Property OffsetX As Double
        Public Property OffsetY As Double
        Public Property OffsetZ As Double

        Friend Function Linha(i As Integer) As Double()
            Select Case i
                Case 0 : Return {M11, M12, M13}
                Case 1 : Return {M21, M22, M23}
                Case 2 : Return {M31, M32, M33}
                Case Else : Return {OffsetX, OffsetY, OffsetZ}
            End Select
        End Function

        Friend Shared Function DeLinhas(l As Double()()) As XbimMatrix3D
            Return New XbimMatrix3D With {.M11 = l(0)(0), .M12 = l(0)(1), .M13 = l(0)(2), .M21 = l(1)(0), .M22 = l(1)(1), .M23 = l(1)(2),
                                          .M31 = l(2)(0), .M32 = l(2)(1), .M33 = l(2)(2), .OffsetX = l(3)(0), .OffsetY = l(3)(1), .OffsetZ = l(3)(2)}
        End Function

        ''' <summary>First a, then b (row vectors): the placement of a inside b.</summary>
        Friend Shared Function Multiply(a As XbimMatrix3D, b As XbimMatrix3D) As XbimMatrix3D
            Dim linhas = Enumerable.Range(0, 4).Select(
                Function(i)
                    Dim r = a.Linha(i)
                    Dim resultado = Enumerable.Range(0, 3).Select(Function(j) r(0) * b.Linha(0)(j) + r(1) * b.Linha(1)(j) + r(2) * b.Linha(2)(j)).ToArray()
                    If i = 3 Then resultado = Enumerable.Range(0, 3).Select(Function(j) resultado(j) + b.Linha(3)(j)).ToArray()
                    Return resultado
                End Function).ToArray()
            Return DeLinhas(linhas)
        End Function
    End Structure

    Public Interface IXbimShapeGeometryData
        ReadOnly Property ShapeData As Byte()
    End Interface

    Public Class XbimShapeGeometry
        Implements IXbimShapeGeometryData
        Public Property ShapeData As Byte() Implements IXbimShapeGeometryData.ShapeData
    End Class

    Public Class XbimShapeInstance
        Public Property IfcProductLabel As Integer
        Public Property ShapeGeometryLabel As Integer
        Public Property StyleLabel As Integer
        Public Property Transformation As XbimMatrix3D
    End Class

    Public Class XbimFaceTriangulation
        Public Property Indices As New List(Of Integer)
    End Class

    Public Class XbimShapeTriangulation
        Public Property Vertices As New List(Of XbimPoint3D)
        Public Property Faces As New List(Of XbimFaceTriangulation)
    End Class
End Namespace

Namespace Xbim.Common.XbimExtensions
    Public Module BinaryReaderExtensions
        ''' <summary>Reads the mesh that Xbim3DModelContext wrote into ShapeData.</summary>
        <Runtime.CompilerServices.Extension>
        Public Function ReadShapeTriangulation(br As BinaryReader) As XbimShapeTriangulation
            ' Reads only the layout that Malha writes: an Int32 count, three Doubles per vertex,
            ' an Int32 count and then Int32 indices, all into a single face without normals. Mesh
            ' bytes from real xBIM use a different format and do not read correctly here.
            Dim malha As New XbimShapeTriangulation
            For i = 1 To br.ReadInt32()
                malha.Vertices.Add(New XbimPoint3D(br.ReadDouble(), br.ReadDouble(), br.ReadDouble()))
            Next
            Dim face As New XbimFaceTriangulation
            For i = 1 To br.ReadInt32()
                face.Indices.Add(br.ReadInt32())
            Next
            malha.Faces.Add(face)
            Return malha
        End Function
    End Module
End Namespace

Namespace Xbim.Ifc4.Interfaces
    Public Interface IIfcRoot
        Inherits IPersistEntity
        ReadOnly Property GlobalId As String
        ReadOnly Property Name As String
    End Interface
    Public Interface IIfcObjectDefinition
        Inherits IIfcRoot
        ReadOnly Property IsDecomposedBy As IEnumerable(Of IIfcRelAggregates)
    End Interface
    Public Interface IIfcObject
        Inherits IIfcObjectDefinition
        ReadOnly Property IsDefinedBy As IEnumerable(Of IIfcRelDefinesByProperties)
    End Interface
    Public Interface IIfcProject
        Inherits IIfcObjectDefinition
    End Interface
    Public Interface IIfcProduct
        Inherits IIfcObject
    End Interface
    Public Interface IIfcSpatialStructureElement
        Inherits IIfcProduct
        ReadOnly Property ContainsElements As IEnumerable(Of IIfcRelContainedInSpatialStructure)
    End Interface
    Public Interface IIfcRelAggregates
        ReadOnly Property RelatedObjects As IEnumerable(Of IIfcObjectDefinition)
    End Interface
    Public Interface IIfcRelContainedInSpatialStructure
        ReadOnly Property RelatedElements As IEnumerable(Of IIfcProduct)
    End Interface
    Public Interface IIfcRelDefinesByProperties
        ReadOnly Property RelatingPropertyDefinition As IIfcPropertySetDefinitionSelect
    End Interface
    Public Interface IIfcPropertySetDefinitionSelect
    End Interface
    Public Interface IIfcPropertySet
        Inherits IIfcPropertySetDefinitionSelect
        ReadOnly Property HasProperties As IEnumerable(Of IIfcProperty)
    End Interface
    Public Interface IIfcProperty
        ReadOnly Property Name As String
    End Interface
    Public Interface IIfcPropertySingleValue
        Inherits IIfcProperty
        ReadOnly Property NominalValue As IIfcValue
    End Interface
    Public Interface IIfcValue
        ReadOnly Property Value As Object
    End Interface
    Public Interface IIfcSurfaceStyle
        Inherits IPersistEntity
        ReadOnly Property Styles As IEnumerable(Of Object)
    End Interface
    Public Interface IIfcSurfaceStyleShading
        ReadOnly Property SurfaceColour As IIfcColourRgb
    End Interface
    Public Interface IIfcColourRgb
        ReadOnly Property Red As Double
        ReadOnly Property Green As Double
        ReadOnly Property Blue As Double
    End Interface
End Namespace

Namespace Xbim.Ifc
    Public Class IfcStore
        Implements IDisposable

        Public ReadOnly Property Instances As New EntityCollection
        Public ReadOnly Property ModelFactors As New ModelFactors

        ''' <summary>Reads the DATA section of an IFC (STEP) file; other text throws.</summary>
        Public Shared Function Open(path As String) As IfcStore
            ' Only STEP text is read here, and anything else throws InvalidDataException. The real
            ' IfcStore.Open also opens ifcXML, ifcZIP and xBIM files.
            Dim texto = File.ReadAllText(path)
            If Not texto.TrimStart().StartsWith("ISO-10303-21;") Then Throw New InvalidDataException($"'{path}' is not an IFC (STEP) file.")
            Dim modelo As New IfcStore
            Dim leitor As New LeitorStep(texto, texto.IndexOf("DATA;") + 5)
            Do
                leitor.Pular()
                If leitor.Proximo <> "#"c Then Exit Do
                Dim label = CType(leitor.Ler(), Referencia).Label
                leitor.Pular()
                leitor.Esperar("="c)
                Dim tipo = leitor.LerNome()
                Dim args = leitor.LerLista()
                leitor.Esperar(";"c)
                modelo.Instances.Adicionar(Entidade.Criar(modelo, label, tipo, args))
            Loop
            Return modelo
        End Function

        ''' <summary>
        ''' Empty in this stub, whereas disposing the real IfcStore releases its model.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class EntityCollection
        Implements IEnumerable(Of IPersistEntity)
        Private ReadOnly porLabel As New Dictionary(Of Integer, IPersistEntity)

        Friend Sub Adicionar(e As IPersistEntity)
            porLabel(e.EntityLabel) = e
        End Sub

        Default Public ReadOnly Property Item(label As Integer) As IPersistEntity
            Get
                Dim e As IPersistEntity = Nothing
                porLabel.TryGetValue(label, e)
                Return e
            End Get
        End Property

        Public Function FirstOrDefault(Of T)() As T
            Return Me.OfType(Of T)().FirstOrDefault()
        End Function

        Public Function GetEnumerator() As IEnumerator(Of IPersistEntity) Implements IEnumerable(Of IPersistEntity).GetEnumerator
            Return porLabel.Values.GetEnumerator()
        End Function
        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>A STEP value written as TYPE(value), such as IFCLABEL('x').</summary>
    Friend Class ValorTipado
        Implements IIfcValue
        Public Property Valor As Object Implements IIfcValue.Value
        Public Overrides Function ToString() As String
            Return Convert.ToString(Valor, Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

    Friend Class Referencia
        Public Label As Integer
    End Class

    Friend Class LeitorStep
        Private ReadOnly texto As String
        Private pos As Integer

        Public Sub New(texto As String, inicio As Integer)
            Me.texto = texto
            pos = inicio
        End Sub

        Public ReadOnly Property Proximo As Char
            Get
                Return If(pos < texto.Length, texto(pos), ChrW(0))
            End Get
        End Property

        Public Sub Pular()
            While pos < texto.Length AndAlso Char.IsWhiteSpace(texto(pos))
                pos += 1
            End While
            If texto.IndexOf("/*", pos, Math.Min(2, texto.Length - pos), StringComparison.Ordinal) = pos Then
                pos = texto.IndexOf("*/", pos, StringComparison.Ordinal) + 2
                Pular()
            End If
        End Sub

        Public Sub Esperar(c As Char)
            Pular()
            If Proximo <> c Then Throw New InvalidDataException($"Expected '{c}' at {pos}.")
            pos += 1
        End Sub

        Private Function LerEnquanto(condicao As Func(Of Char, Boolean)) As String
            Dim inicio = pos
            While pos < texto.Length AndAlso condicao(texto(pos))
                pos += 1
            End While
            Return texto.Substring(inicio, pos - inicio)
        End Function

        ''' <summary>A reference (#12 gives its label when it names an entity), string, number,
        ''' enumeration (text), list, TYPE(value), or Nothing for $ and *.</summary>
        Public Function Ler() As Object
            Pular()
            Dim c = Proximo
            Select Case True
                Case c = "#"c
                    pos += 1
                    Return New Referencia With {.Label = CInt(LerEnquanto(AddressOf Char.IsDigit))}
                Case c = "'"c
                    Dim sb As New Text.StringBuilder
                    pos += 1
                    Do
                        If texto(pos) = "'"c Then
                            If Proximo2() <> "'"c Then Exit Do
                            pos += 1
                        End If
                        sb.Append(texto(pos))
                        pos += 1
                    Loop
                    pos += 1
                    Return sb.ToString()
                Case c = "("c
                    Return LerLista()
                Case c = "$"c OrElse c = "*"c
                    pos += 1
                    Return Nothing
                Case c = "."c
                    pos += 1
                    Dim valor = LerEnquanto(Function(x) x <> "."c)
                    pos += 1
                    Return valor
                Case Char.IsLetter(c)
                    LerNome()
                    Return New ValorTipado With {.Valor = LerLista()(0)}
                Case Else
                    Return Double.Parse(LerEnquanto(Function(x) Char.IsDigit(x) OrElse "+-.E".Contains(Char.ToUpperInvariant(x))), Globalization.CultureInfo.InvariantCulture)
            End Select
        End Function

        Public Function LerNome() As String
            Pular()
            Return LerEnquanto(Function(x) Char.IsLetterOrDigit(x) OrElse x = "_"c).ToUpperInvariant()
        End Function

        Public Function LerLista() As List(Of Object)
            Esperar("("c)
            Dim lista As New List(Of Object)
            Pular()
            While Proximo <> ")"c
                lista.Add(Ler())
                Pular()
                If Proximo = ","c Then pos += 1
                Pular()
            End While
            pos += 1
            Return lista
        End Function

        Private Function Proximo2() As Char
            Return If(pos + 1 < texto.Length, texto(pos + 1), ChrW(0))
        End Function
    End Class

    ''' <summary>An entity of the file: its type and attribute values in file order.</summary>
    Friend Class Entidade
        Implements IPersistEntity

        Protected Modelo As IfcStore
        Friend Tipo As String
        Friend Args As List(Of Object)
        Public Property EntityLabel As Integer Implements IPersistEntity.EntityLabel

        Private Shared ReadOnly Espaciais As String() = {"IFCSITE", "IFCBUILDING", "IFCBUILDINGSTOREY", "IFCSPACE"}

        ''' <summary>
        ''' Entities are typed here by their name and not from the IFC schema as xBIM does. Any
        ''' other entity counts as a product only when it has more than six attributes, holds a
        ''' reference at index 5 and has a type name that does not end in TYPE.
        ''' </summary>
        Friend Shared Function Criar(modelo As IfcStore, label As Integer, tipo As String, args As List(Of Object)) As Entidade
            Dim e As Entidade
            Select Case tipo
                Case "IFCPROJECT" : e = New ProjetoIfc
                Case "IFCRELAGGREGATES" : e = New RelAgregacao
                Case "IFCRELCONTAINEDINSPATIALSTRUCTURE" : e = New RelContencao
                Case "IFCRELDEFINESBYPROPERTIES" : e = New RelPropriedades
                Case "IFCPROPERTYSET" : e = New ConjuntoPropriedades
                Case "IFCPROPERTYSINGLEVALUE" : e = New PropriedadeSimples
                Case "IFCSURFACESTYLE" : e = New EstiloSuperficie
                Case "IFCSURFACESTYLESHADING", "IFCSURFACESTYLERENDERING" : e = New Sombreamento
                Case "IFCCOLOURRGB" : e = New CorRgb
                Case Else
                    If Espaciais.Contains(tipo) Then
                        e = New EspacialIfc
                    ElseIf args.Count > 6 AndAlso TypeOf args(5) Is Referencia AndAlso Not tipo.EndsWith("TYPE") Then
                        ' An object with an ObjectPlacement: a product.
                        e = New ProdutoIfc
                    Else
                        e = New Entidade
                    End If
            End Select
            e.Modelo = modelo
            e.EntityLabel = label
            e.Tipo = tipo
            e.Args = args
            Return e
        End Function

        ''' <summary>Attribute i, a reference given as its entity.</summary>
        Friend Function Arg(i As Integer) As Object
            If i >= Args.Count Then Return Nothing
            Return Resolver(Args(i))
        End Function

        Private Function Resolver(valor As Object) As Object
            If TypeOf valor Is Referencia Then Return Modelo.Instances(CType(valor, Referencia).Label)
            Return valor
        End Function

        Friend Function Lista(Of T)(i As Integer) As IEnumerable(Of T)
            Dim valor = TryCast(Arg(i), List(Of Object))
            If valor Is Nothing Then Return Enumerable.Empty(Of T)()
            Return valor.Select(AddressOf Resolver).OfType(Of T)().ToList()
        End Function

        ''' <summary>The relations of type TRel whose attribute i holds this entity.</summary>
        Protected Function Inversas(Of TRel As Entidade)(i As Integer) As IEnumerable(Of TRel)
            Return Modelo.Instances.OfType(Of TRel)().Where(
                Function(r) r.Arg(i) Is Me OrElse r.Lista(Of Entidade)(i).Contains(Me)).ToList()
        End Function
    End Class

    Friend Class DefinicaoIfc
        Inherits Entidade
        Implements IIfcObject
        Public ReadOnly Property GlobalId As String Implements IIfcRoot.GlobalId
            Get
                Return CStr(Arg(0))
            End Get
        End Property
        Public ReadOnly Property Name As String Implements IIfcRoot.Name
            Get
                Return CStr(Arg(2))
            End Get
        End Property
        Public ReadOnly Property IsDecomposedBy As IEnumerable(Of IIfcRelAggregates) Implements IIfcObjectDefinition.IsDecomposedBy
            Get
                Return Inversas(Of RelAgregacao)(4)
            End Get
        End Property
        Public ReadOnly Property IsDefinedBy As IEnumerable(Of IIfcRelDefinesByProperties) Implements IIfcObject.IsDefinedBy
            Get
                Return Inversas(Of RelPropriedades)(4)
            End Get
        End Property
    End Class

    Friend Class ProjetoIfc
        Inherits DefinicaoIfc
        Implements IIfcProject
    End Class

    Friend Class ProdutoIfc
        Inherits DefinicaoIfc
        Implements IIfcProduct
    End Class

    Friend Class EspacialIfc
        Inherits ProdutoIfc
        Implements IIfcSpatialStructureElement
        Public ReadOnly Property ContainsElements As IEnumerable(Of IIfcRelContainedInSpatialStructure) Implements IIfcSpatialStructureElement.ContainsElements
            Get
                Return Inversas(Of RelContencao)(5)
            End Get
        End Property
    End Class

    Friend Class RelAgregacao
        Inherits Entidade
        Implements IIfcRelAggregates
        Public ReadOnly Property RelatedObjects As IEnumerable(Of IIfcObjectDefinition) Implements IIfcRelAggregates.RelatedObjects
            Get
                Return Lista(Of IIfcObjectDefinition)(5)
            End Get
        End Property
    End Class

    Friend Class RelContencao
        Inherits Entidade
        Implements IIfcRelContainedInSpatialStructure
        Public ReadOnly Property RelatedElements As IEnumerable(Of IIfcProduct) Implements IIfcRelContainedInSpatialStructure.RelatedElements
            Get
                Return Lista(Of IIfcProduct)(4)
            End Get
        End Property
    End Class

    Friend Class RelPropriedades
        Inherits Entidade
        Implements IIfcRelDefinesByProperties
        Public ReadOnly Property RelatingPropertyDefinition As IIfcPropertySetDefinitionSelect Implements IIfcRelDefinesByProperties.RelatingPropertyDefinition
            Get
                Return TryCast(Arg(5), IIfcPropertySetDefinitionSelect)
            End Get
        End Property
    End Class

    Friend Class ConjuntoPropriedades
        Inherits Entidade
        Implements IIfcPropertySet
        Public ReadOnly Property HasProperties As IEnumerable(Of IIfcProperty) Implements IIfcPropertySet.HasProperties
            Get
                Return Lista(Of IIfcProperty)(4)
            End Get
        End Property
    End Class

    Friend Class PropriedadeSimples
        Inherits Entidade
        Implements IIfcPropertySingleValue
        Public ReadOnly Property Name As String Implements IIfcProperty.Name
            Get
                Return CStr(Arg(0))
            End Get
        End Property
        Public ReadOnly Property NominalValue As IIfcValue Implements IIfcPropertySingleValue.NominalValue
            Get
                Return TryCast(Arg(2), IIfcValue)
            End Get
        End Property
    End Class

    Friend Class EstiloSuperficie
        Inherits Entidade
        Implements IIfcSurfaceStyle
        Public ReadOnly Property Styles As IEnumerable(Of Object) Implements IIfcSurfaceStyle.Styles
            Get
                Return Lista(Of Object)(2)
            End Get
        End Property
    End Class

    Friend Class Sombreamento
        Inherits Entidade
        Implements IIfcSurfaceStyleShading
        Public ReadOnly Property SurfaceColour As IIfcColourRgb Implements IIfcSurfaceStyleShading.SurfaceColour
            Get
                Return TryCast(Arg(0), IIfcColourRgb)
            End Get
        End Property
    End Class

    Friend Class CorRgb
        Inherits Entidade
        Implements IIfcColourRgb
        Public ReadOnly Property Red As Double Implements IIfcColourRgb.Red
            Get
                Return CDbl(Arg(1))
            End Get
        End Property
        Public ReadOnly Property Green As Double Implements IIfcColourRgb.Green
            Get
                Return CDbl(Arg(2))
            End Get
        End Property
        Public ReadOnly Property Blue As Double Implements IIfcColourRgb.Blue
            Get
                Return CDbl(Arg(3))
            End Get
        End Property
    End Class
End Namespace

Namespace Xbim.ModelGeometry.Scene
    ''' <summary>Meshes each product's IfcTriangulatedFaceSet items; other geometry is left out.</summary>
    Public Class Xbim3DModelContext
        Private ReadOnly modelo As IfcStore
        Private ReadOnly instancias As New List(Of XbimShapeInstance)
        Private ReadOnly geometrias As New Dictionary(Of Integer, XbimShapeGeometry)

        Public Sub New(model As IfcStore)
            modelo = model
        End Sub

        ''' <summary>
        ''' The real Xbim3DModelContext tessellates every kind of representation through the xBIM
        ''' geometry engine. This stub meshes only IfcTriangulatedFaceSet items and returns True
        ''' every time, so a product whose geometry is of any other kind gets no shape instances.
        ''' </summary>
        Public Function CreateContext() As Boolean
            For Each produto In modelo.Instances.OfType(Of ProdutoIfc)()
                Dim posicao = Colocacao(TryCast(produto.Arg(5), Entidade))
                Dim forma = TryCast(produto.Arg(6), Entidade)
                If forma Is Nothing Then Continue For
                For Each representacao In forma.Lista(Of Entidade)(2)
                    For Each item In representacao.Lista(Of Entidade)(3).Where(Function(i) i.Tipo = "IFCTRIANGULATEDFACESET")
                        Dim geometria As New XbimShapeGeometry With {.ShapeData = Malha(item)}
                        geometrias(item.EntityLabel) = geometria
                        instancias.Add(New XbimShapeInstance With {.IfcProductLabel = produto.EntityLabel, .ShapeGeometryLabel = item.EntityLabel,
                                                                   .StyleLabel = Estilo(item), .Transformation = posicao})
                    Next
                Next
            Next
            Return True
        End Function

        Public Function ShapeInstancesOf(product As IIfcProduct) As IEnumerable(Of XbimShapeInstance)
            Return instancias.Where(Function(i) i.IfcProductLabel = product.EntityLabel)
        End Function

        Public Function ShapeGeometry(shapeGeometryLabel As Integer) As XbimShapeGeometry
            Return geometrias(shapeGeometryLabel)
        End Function

        ''' <summary>Vertices, then the 0-based indices of CoordIndex.</summary>
        Private Shared Function Malha(faceSet As Entidade) As Byte()
            Dim pontos = CType(faceSet.Arg(0), Entidade).Lista(Of List(Of Object))(0).ToList()
            Dim indices = faceSet.Lista(Of List(Of Object))(3).SelectMany(Function(t) t).Select(Function(i) CInt(i) - 1).ToList()
            Using ms As New MemoryStream, bw As New BinaryWriter(ms)
                bw.Write(pontos.Count)
                For Each p In pontos
                    For k = 0 To 2
                        bw.Write(If(k < p.Count, CDbl(p(k)), 0.0))
                    Next
                Next
                bw.Write(indices.Count)
                indices.ForEach(Sub(i) bw.Write(i))
                Return ms.ToArray()
            End Using
        End Function

        ''' <summary>The IfcSurfaceStyle of the IfcStyledItem that styles the item, or 0.</summary>
        Private Function Estilo(item As Entidade) As Integer
            For Each estilizado In modelo.Instances.OfType(Of Entidade)().Where(Function(e) e.Tipo = "IFCSTYLEDITEM" AndAlso e.Arg(0) Is item)
                For Each s In estilizado.Lista(Of Entidade)(1)
                    Dim superficie = If(s.Tipo = "IFCSURFACESTYLE", s, s.Lista(Of Entidade)(0).FirstOrDefault(Function(x) x.Tipo = "IFCSURFACESTYLE"))
                    If superficie IsNot Nothing Then Return superficie.EntityLabel
                Next
            Next
            Return 0
        End Function

        ''' <summary>An IfcLocalPlacement inside the placement it is relative to.</summary>
        Private Function Colocacao(local As Entidade) As XbimMatrix3D
            If local Is Nothing Then Return XbimMatrix3D.DeLinhas({New Double() {1, 0, 0}, New Double() {0, 1, 0}, New Double() {0, 0, 1}, New Double() {0, 0, 0}})
            Dim eixos = CType(local.Arg(1), Entidade)
            Dim origem = Vetor(eixos.Arg(0), {0, 0, 0})
            Dim z = Normalizar(Vetor(eixos.Arg(1), {0, 0, 1}))
            Dim xRef = Vetor(eixos.Arg(2), {1, 0, 0})
            Dim projecao = xRef(0) * z(0) + xRef(1) * z(1) + xRef(2) * z(2)
            Dim x = Normalizar({xRef(0) - projecao * z(0), xRef(1) - projecao * z(1), xRef(2) - projecao * z(2)})
            Dim y = {z(1) * x(2) - z(2) * x(1), z(2) * x(0) - z(0) * x(2), z(0) * x(1) - z(1) * x(0)}
            Dim matriz = XbimMatrix3D.DeLinhas({x, y, z, origem})
            Dim relativa = TryCast(local.Arg(0), Entidade)
            If relativa Is Nothing Then Return matriz
            Return XbimMatrix3D.Multiply(matriz, Colocacao(relativa))
        End Function

        ''' <summary>The coordinates or direction ratios of a point or direction entity.</summary>
        Private Shared Function Vetor(entidade As Object, padrao As Double()) As Double()
            Dim e = TryCast(entidade, Entidade)
            If e Is Nothing Then Return padrao
            Dim valores = e.Lista(Of Double)(0).ToList()
            Return Enumerable.Range(0, 3).Select(Function(i) If(i < valores.Count, valores(i), 0.0)).ToArray()
        End Function

        Private Shared Function Normalizar(v As Double()) As Double()
            Dim n = Math.Sqrt(v(0) * v(0) + v(1) * v(1) + v(2) * v(2))
            Return {v(0) / n, v(1) / n, v(2) / n}
        End Function
    End Class
End Namespace
