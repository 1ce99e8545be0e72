' Stand-in for the Autodesk Inventor API (the host CAD system, not rebuilt). It keeps in memory what
' an add-in makes (documents, occurrences, features, bodies and their faces, iProperties,
' appearances) so a run can be read back. No files and no geometry checks; it refuses only where
' Inventor does and the add-in's code relies on it. Collections are 1-based, as in Inventor.

Namespace Inventor

    Public Enum DocumentTypeEnum
        kPartDocumentObject = 12290
        kAssemblyDocumentObject = 12291
    End Enum
    Public Enum ViewOrientationTypeEnum
        kIsoTopRightViewOrientation = 10759
    End Enum
    Public Enum BaseFeatureOutputTypeEnum
        kSurfaceOutputType = 117506
    End Enum
    Public Enum BooleanTypeEnum
        kBooleanTypeUnion = 20481
    End Enum
    Public Enum AssetTypeEnum
        kAssetTypeAppearance = 99073
    End Enum
    Public Enum CommandTypesEnum
        kNonShapeEditCmdType = 2
    End Enum

    '=== Add-in surface ===
    Public Interface ApplicationAddInServer
        Sub Activate(AddInSiteObject As ApplicationAddInSite, FirstTime As Boolean)
        Sub Deactivate()
        Sub ExecuteCommand(CommandID As Integer)
        ReadOnly Property Automation As Object
    End Interface

    Public Class ApplicationAddInSite
        Public Sub New(app As Application)
            Application = app
        End Sub
        Public ReadOnly Property Application As Application
    End Class

    Public Class Application
        Public Sub New()
            TransactionManager = New TransactionManager(Me)
        End Sub
        ''' <summary>
        ''' Documents, PropertySets, Ribbons, RibbonTabs, RibbonPanels and CommandControls inherit
        ''' List here, so an integer index on them is 0-based, unlike Inventor's 1-based
        ''' collections.
        ''' </summary>
        Public ReadOnly Property Documents As New Documents(Me)
        Public Property ActiveDocument As Document
        Public ReadOnly Property ActiveView As New View
        Public Property ScreenUpdating As Boolean = True
        Public ReadOnly Property TransactionManager As TransactionManager
        Public ReadOnly Property TransientGeometry As New TransientGeometry
        Public ReadOnly Property TransientBRep As New TransientBRep
        Public ReadOnly Property TransientObjects As New TransientObjects
        Public ReadOnly Property DesignProjectManager As New DesignProjectManager
        Public ReadOnly Property SoftwareVersion As New SoftwareVersion
        Public ReadOnly Property LoginUserName As String = Environment.UserName
        Public ReadOnly Property UserInterfaceManager As New UserInterfaceManager
        Public ReadOnly Property CommandManager As New CommandManager
    End Class

    Public Class SoftwareVersion
        Public ReadOnly Property DisplayName As String = "Inventor stand-in"
    End Class

    Public Class DesignProjectManager
        Public Property ActiveDesignProject As New DesignProject
    End Class
    Public Class DesignProject
        ''' <summary>
        ''' The process's current directory, not the workspace of a real project.
        ''' </summary>
        Public Property WorkspacePath As String = Environment.CurrentDirectory
    End Class

    Public Class View
        Public ReadOnly Property Camera As New Camera
    End Class
    Public Class Camera
        Public Property ViewOrientationType As ViewOrientationTypeEnum
        ''' <summary>
        ''' Fit and Apply do nothing here; in Inventor they change the view.
        ''' </summary>
        Public Sub Fit()
        End Sub
        Public Sub Apply()
        End Sub
    End Class

    ''' <summary>
    ''' Holds no values, so the Context that OnExecute receives is always empty here.
    ''' </summary>
    Public Class NameValueMap
    End Class

    '=== Ribbon and commands ===
    Public Class UserInterfaceManager
        Public ReadOnly Property Ribbons As New Ribbons
    End Class

    ''' <summary>Looked up by internal name; one that is not there yet is made.</summary>
    Public Class Ribbons
        Inherits List(Of Ribbon)
        Default Public Overloads ReadOnly Property Item(InternalName As String) As Ribbon
            Get
                ' A ribbon missing under that name is created on lookup, where Inventor fails on
                ' an unknown name; RibbonTabs does the same.
                If Not Exists(Function(r) r.InternalName = InternalName) Then Add(New Ribbon With {.InternalName = InternalName})
                Return Find(Function(r) r.InternalName = InternalName)
            End Get
        End Property
    End Class
    Public Class Ribbon
        Public Property InternalName As String
        Public ReadOnly Property RibbonTabs As New RibbonTabs
    End Class

    Public Class RibbonTabs
        Inherits List(Of RibbonTab)
        Default Public Overloads ReadOnly Property Item(InternalName As String) As RibbonTab
            Get
                If Not Exists(Function(r) r.InternalName = InternalName) Then Add(New RibbonTab With {.InternalName = InternalName})
                Return Find(Function(r) r.InternalName = InternalName)
            End Get
        End Property
    End Class
    Public Class RibbonTab
        Public Property InternalName As String
        Public ReadOnly Property RibbonPanels As New RibbonPanels
    End Class

    Public Class RibbonPanels
        Inherits List(Of RibbonPanel)
        ''' <summary>
        ''' The display name, internal name and client id are not stored, so a second panel with the
        ''' same internal name is not refused as in Inventor.
        ''' </summary>
        Public Overloads Function Add(DisplayName As String, InternalName As String, ClientId As String) As RibbonPanel
            Dim painel As New RibbonPanel
            Add(painel)
            Return painel
        End Function
    End Class
    Public Class RibbonPanel
        Public ReadOnly Property CommandControls As New CommandControls
    End Class

    Public Class CommandControls
        Inherits List(Of CommandControl)
        ''' <summary>
        ''' UseLargeIcon is ignored.
        ''' </summary>
        Public Function AddButton(ButtonDefinition As ButtonDefinition, Optional UseLargeIcon As Boolean = False) As CommandControl
            Dim controle As New CommandControl With {.ControlDefinition = ButtonDefinition}
            Add(controle)
            Return controle
        End Function
    End Class
    Public Class CommandControl
        Public Property ControlDefinition As ButtonDefinition
    End Class

    Public Class CommandManager
        Public ReadOnly Property ControlDefinitions As New ControlDefinitions
    End Class
    Public Class ControlDefinitions
        Public Function AddButtonDefinition(DisplayName As String, InternalName As String, Classification As CommandTypesEnum,
                                            Optional ClientId As Object = Nothing, Optional DescriptionText As String = "",
                                            Optional ToolTipText As String = "") As ButtonDefinition
            ' Only the display name is kept; the definition is not added to ControlDefinitions, so
            ' it can't be found again by internal name, and a repeated internal name doesn't throw
            ' as in Inventor.
            Return New ButtonDefinition With {.DisplayName = DisplayName}
        End Function
    End Class

    Public Class ButtonDefinition
        Public Property DisplayName As String
        Public Event OnExecute(Context As NameValueMap)
        ''' <summary>Runs the command, as pressing its button does.</summary>
        Public Sub Execute()
            RaiseEvent OnExecute(New NameValueMap)
        End Sub
    End Class

    '=== Transactions ===
    Public Class TransactionManager
        Private ReadOnly app As Application
        Friend Sub New(app As Application)
            Me.app = app
        End Sub
        Public Function StartTransaction(Document As Document, DisplayName As String) As Transaction
            ' The display name is dropped.
            Return New Transaction(app, Document)
        End Function
    End Class

    ''' <summary>Abort undoes the documents, occurrences and file name that came after the start; an
    ''' aborted transaction is over, so End on it throws, as in Inventor.</summary>
    Public Class Transaction
        Private ReadOnly app As Application
        Private ReadOnly doc As Document
        Private ReadOnly qtdDocumentos As Integer
        Private ReadOnly nomeArquivo As String
        Private ReadOnly qtdOcorrencias As Integer
        Private abortada As Boolean

        Friend Sub New(app As Application, doc As Document)
            Me.app = app
            Me.doc = doc
            qtdDocumentos = app.Documents.Count
            nomeArquivo = doc.FullFileName
            If TypeOf doc Is AssemblyDocument Then qtdOcorrencias = CType(doc, AssemblyDocument).ComponentDefinition.Occurrences.Count
        End Sub

        ''' <summary>
        ''' Only the document count, file name and occurrence count are restored; features, bodies,
        ''' iProperties and appearances added since the start stay, whereas an Inventor abort undoes
        ''' them all.
        ''' </summary>
        Public Sub Abort()
            app.Documents.RemoveRange(qtdDocumentos, app.Documents.Count - qtdDocumentos)
            doc.FullFileName = nomeArquivo
            If TypeOf doc Is AssemblyDocument Then
                Dim ocorrencias = CType(doc, AssemblyDocument).ComponentDefinition.Occurrences
                ocorrencias.RemoveRange(qtdOcorrencias, ocorrencias.Count - qtdOcorrencias)
            End If
            abortada = True
        End Sub

        Public Sub [End]()
            If abortada Then Throw New InvalidOperationException("The transaction was aborted.")
        End Sub
    End Class

    '=== Documents ===
    Public Class Documents
        Inherits List(Of Document)
        Private ReadOnly app As Application
        Friend Sub New(app As Application)
            Me.app = app
        End Sub

        ''' <summary>
        ''' TemplateFileName is ignored; the name is Assembly or Part plus the count of all
        ''' documents plus one, e.g. Part2 after one assembly.
        ''' </summary>
        Public Overloads Function Add(DocumentType As DocumentTypeEnum, Optional TemplateFileName As String = "", Optional CreateVisible As Boolean = True) As Document
            Dim doc As Document
            If DocumentType = DocumentTypeEnum.kAssemblyDocumentObject Then
                doc = New AssemblyDocument($"Assembly{Count + 1}")
            Else
                doc = New PartDocument($"Part{Count + 1}")
            End If
            Add(doc)
            If CreateVisible Then app.ActiveDocument = doc
            Return doc
        End Function
    End Class

    Public MustInherit Class Document
        Private nomeExibido As String

        Protected Sub New(nome As String)
            nomeExibido = nome
            ' A new document has one Default appearance and two property sets, Design Tracking
            ' holding just Description and Part Number; sets Inventor always has, such as Summary
            ' Information, are missing, and asking for one by name throws in First.
            Assets.Add(AssetTypeEnum.kAssetTypeAppearance, "Default", "Default", "Default")
            PropertySets.Add(New PropertySet("Design Tracking Properties"))
            PropertySets("Design Tracking Properties").Add("", "Description")
            PropertySets("Design Tracking Properties").Add("", "Part Number")
            PropertySets.Add(New PropertySet("Inventor User Defined Properties"))
        End Sub

        Public Property FullFileName As String = ""
        Public Property DisplayNameOverridden As Boolean
        Public Property DisplayName As String
            Get
                If DisplayNameOverridden OrElse FullFileName = "" Then Return nomeExibido
                Return FullFileName.Split("\"c, "/"c).Last()
            End Get
            Set(value As String)
                nomeExibido = value
            End Set
        End Property
        Public ReadOnly Property PropertySets As New PropertySets
        Public ReadOnly Property Assets As New Assets
        Public Property ActiveAppearance As Asset
    End Class

    Public Class PartDocument
        Inherits Document
        Friend Sub New(nome As String)
            MyBase.New(nome)
            ComponentDefinition = New PartComponentDefinition With {.Document = Me}
        End Sub
        Public ReadOnly Property ComponentDefinition As PartComponentDefinition
    End Class

    Public Class AssemblyDocument
        Inherits Document
        Friend Sub New(nome As String)
            MyBase.New(nome)
            ComponentDefinition = New AssemblyComponentDefinition With {.Document = Me}
        End Sub
        Public ReadOnly Property ComponentDefinition As AssemblyComponentDefinition
    End Class

    '=== iProperties ===
    Public Class PropertySets
        Inherits List(Of PropertySet)
        Default Public Overloads ReadOnly Property Item(Name As String) As PropertySet
            Get
                Return First(Function(s) s.Name = Name)
            End Get
        End Property
    End Class

    Public Class PropertySet
        Private ReadOnly propriedades As New List(Of [Property])
        Public Sub New(nome As String)
            Name = nome
        End Sub
        Public ReadOnly Property Name As String
        Public ReadOnly Property Count As Integer
            Get
                Return propriedades.Count
            End Get
        End Property
        ''' <summary>By 1-based index or by name; a name that is not there throws.</summary>
        Default Public ReadOnly Property Item(Index As Object) As [Property]
            Get
                If TypeOf Index Is String Then Return propriedades.First(Function(p) p.Name = CStr(Index))
                Return propriedades(CInt(Index) - 1)
            End Get
        End Property
        ''' <summary>Adding a name that is already there throws, as in Inventor.</summary>
        Public Function Add(PropValue As Object, Optional Name As String = "") As [Property]
            If propriedades.Exists(Function(p) p.Name = Name) Then Throw New ArgumentException($"The property '{Name}' already exists.")
            Dim prop As New [Property] With {.Name = Name, .Value = PropValue}
            propriedades.Add(prop)
            Return prop
        End Function
    End Class

    Public Class [Property]
        Public Property Name As String
        Public Property Value As Object
    End Class

    '=== Appearances ===
    Public Class Assets
        Implements IEnumerable
        Private ReadOnly itens As New List(Of Asset)
        Default Public ReadOnly Property Item(Index As Integer) As Asset
            Get
                Return itens(Index - 1)
            End Get
        End Property
        ''' <summary>
        ''' Type, category and name are ignored; only the display name is kept.
        ''' </summary>
        Public Function Add(AssetType As AssetTypeEnum, CategoryName As String, Optional Name As String = "", Optional DisplayName As String = "") As Asset
            Dim novo As New Asset With {.DisplayName = DisplayName}
            itens.Add(novo)
            Return novo
        End Function
        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return itens.GetEnumerator()
        End Function
    End Class

    Public Class Asset
        Private ReadOnly valores As New Dictionary(Of String, ColorAssetValue)
        Public Property DisplayName As String
        Default Public ReadOnly Property Item(Name As String) As ColorAssetValue
            Get
                ' Any name gives a color value, made on first use, where an Inventor asset holds
                ' only the values its schema defines.
                If Not valores.ContainsKey(Name) Then valores(Name) = New ColorAssetValue
                Return valores(Name)
            End Get
        End Property
    End Class
    Public Class ColorAssetValue
        Public Property Value As Color
    End Class

    Public Class Color
        Public Property Red As Byte
        Public Property Green As Byte
        Public Property Blue As Byte
    End Class

    Public Class TransientObjects
        Public Function CreateObjectCollection() As ObjectCollection
            Return New ObjectCollection
        End Function
        ''' <summary>
        ''' Opacity is dropped, as this Color has no opacity, and CByte throws for a component
        ''' outside 0 to 255.
        ''' </summary>
        Public Function CreateColor(Red As Integer, Green As Integer, Blue As Integer, Optional Opacity As Double = 1) As Color
            Return New Color With {.Red = CByte(Red), .Green = CByte(Green), .Blue = CByte(Blue)}
        End Function
    End Class
    Public Class ObjectCollection
        Inherits List(Of Object)
    End Class

    '=== Transient geometry ===
    Public Class TransientGeometry
        Public Function CreateMatrix() As Matrix
            Return New Matrix
        End Function
        Public Function CreatePoint(Optional XCoord As Double = 0, Optional YCoord As Double = 0, Optional ZCoord As Double = 0) As Point
            Return New Point With {.X = XCoord, .Y = YCoord, .Z = ZCoord}
        End Function
        Public Function CreateVector(Optional XCoord As Double = 0, Optional YCoord As Double = 0, Optional ZCoord As Double = 0) As Vector
            Return New Vector With {.X = XCoord, .Y = YCoord, .Z = ZCoord}
        End Function
        ''' <summary>
        ''' The arguments are ignored and the plane carries no geometry; CreateLineSegment below
        ''' does the same.
        ''' </summary>
        Public Function CreatePlane(RootPoint As Point, Normal As Vector) As Plane
            Return New Plane
        End Function
        Public Function CreateLineSegment(StartPoint As Point, EndPoint As Point) As LineSegment
            Return New LineSegment
        End Function
    End Class

    ''' <summary>4x4, starts as the identity; Cell is 1-based.</summary>
    Public Class Matrix
        Private ReadOnly celulas(3, 3) As Double
        Public Sub New()
            For i = 0 To 3
                celulas(i, i) = 1
            Next
        End Sub
        Public Property Cell(Row As Integer, Column As Integer) As Double
            Get
                Return celulas(Row - 1, Column - 1)
            End Get
            Set(value As Double)
                celulas(Row - 1, Column - 1) = value
            End Set
        End Property
    End Class

    Public Class Point
        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double
    End Class

    Public Class Vector
        Public Property X As Double
        Public Property Y As Double
        Public Property Z As Double
        Public Function CrossProduct(Vector As Vector) As Vector
            Return New Vector With {.X = Y * Vector.Z - Z * Vector.Y, .Y = Z * Vector.X - X * Vector.Z, .Z = X * Vector.Y - Y * Vector.X}
        End Function
        ''' <summary>A zero vector has no direction and throws, as in Inventor.</summary>
        Public Sub Normalize()
            Dim comprimento = Math.Sqrt(X * X + Y * Y + Z * Z)
            If comprimento < 0.000000001 Then Throw New InvalidOperationException("Cannot normalize a zero-length vector.")
            X /= comprimento : Y /= comprimento : Z /= comprimento
        End Sub
    End Class

    Public Class Plane
    End Class
    Public Class LineSegment
    End Class

    '=== B-rep definitions ===
    Public Class TransientBRep
        Public Function CreateSurfaceBodyDefinition() As SurfaceBodyDefinition
            Return New SurfaceBodyDefinition
        End Function
        ''' <summary>
        ''' The copy shares the source's Face objects in a new list, where Inventor makes an
        ''' independent body.
        ''' </summary>
        Public Function Copy(Body As SurfaceBody) As SurfaceBody
            Dim copia As New SurfaceBody
            copia.Faces.AddRange(Body.Faces)
            Return copia
        End Function
        ''' <summary>Inventor unites solids only: a body whose shell is open (an edge not shared by
        ''' exactly two faces) throws. The tool's faces are added to the blank.</summary>
        Public Sub DoBoolean(BlankBody As SurfaceBody, ToolBody As SurfaceBody, BooleanType As BooleanTypeEnum)
            ' BooleanType is ignored and no geometry is computed, however the bodies overlap.
            For Each corpo In {BlankBody, ToolBody}
                If corpo.Faces.Count = 0 OrElse corpo.Faces.SelectMany(Function(f) f.Arestas).GroupBy(Function(a) a).Any(Function(g) g.Count() <> 2) Then
                    Throw New InvalidOperationException("The boolean operation needs closed solid bodies.")
                End If
            Next
            BlankBody.Faces.AddRange(ToolBody.Faces)
        End Sub
    End Class

    Public Class SurfaceBodyDefinition
        Public ReadOnly Property LumpDefinitions As New LumpDefinitions
        Public ReadOnly Property VertexDefinitions As New VertexDefinitions
        Public ReadOnly Property EdgeDefinitions As New EdgeDefinitions
        ''' <summary>One face for each face definition of every shell. Each edge loop must run head to
        ''' tail, every edge use starting where the one before it stops, or the body can't be built.</summary>
        Public Function CreateTransientSurfaceBody(Optional ErrorsOrWarnings As NameValueMap = Nothing) As SurfaceBody
            ' ErrorsOrWarnings is ignored and no surface or curve is looked at; loop continuity is
            ' the only check.
            Dim corpo As New SurfaceBody
            For Each faceDef In LumpDefinitions.SelectMany(Function(l) l.FaceShellDefinitions).SelectMany(Function(s) s.FaceDefinitions)
                For Each usos In faceDef.EdgeLoopDefinitions.Select(Function(l) l.EdgeUseDefinitions)
                    For k = 0 To usos.Count - 1
                        If usos.Fim(k) IsNot usos.Inicio((k + 1) Mod usos.Count) Then Throw New ArgumentException("An edge loop is not continuous.")
                    Next
                Next
                Dim face As New Face
                face.Arestas.AddRange(faceDef.EdgeLoopDefinitions.SelectMany(Function(l) l.EdgeUseDefinitions))
                corpo.Faces.Add(face)
            Next
            Return corpo
        End Function
    End Class

    Public Class LumpDefinitions
        Inherits List(Of LumpDefinition)
        Public Overloads Function Add() As LumpDefinition
            Add(New LumpDefinition)
            Return Last()
        End Function
    End Class
    Public Class LumpDefinition
        Public ReadOnly Property FaceShellDefinitions As New FaceShellDefinitions
    End Class
    Public Class FaceShellDefinitions
        Inherits List(Of FaceShellDefinition)
        Public Overloads Function Add() As FaceShellDefinition
            Add(New FaceShellDefinition)
            Return Last()
        End Function
    End Class
    Public Class FaceShellDefinition
        Public ReadOnly Property FaceDefinitions As New FaceDefinitions
    End Class
    Public Class FaceDefinitions
        Inherits List(Of FaceDefinition)
        ''' <summary>
        ''' Surface is ignored.
        ''' </summary>
        Public Overloads Function Add(Surface As Object) As FaceDefinition
            Add(New FaceDefinition)
            Return Last()
        End Function
    End Class
    Public Class FaceDefinition
        Public ReadOnly Property EdgeLoopDefinitions As New EdgeLoopDefinitions
    End Class
    Public Class EdgeLoopDefinitions
        Inherits List(Of EdgeLoopDefinition)
        Public Overloads Function Add() As EdgeLoopDefinition
            Add(New EdgeLoopDefinition)
            Return Last()
        End Function
    End Class
    Public Class EdgeLoopDefinition
        Public ReadOnly Property EdgeUseDefinitions As New EdgeUseDefinitions
    End Class
    Public Class EdgeUseDefinitions
        Inherits List(Of EdgeDefinition)
        Private ReadOnly opostas As New List(Of Boolean)
        Public Overloads Sub Add(EdgeDefinition As EdgeDefinition, IsOpposedToEdge As Boolean)
            MyBase.Add(EdgeDefinition)
            opostas.Add(IsOpposedToEdge)
        End Sub
        ''' <summary>Where use k starts and stops: an opposed use runs from the edge's end to its start.</summary>
        Friend Function Inicio(k As Integer) As VertexDefinition
            Return If(opostas(k), Item(k).EndVertex, Item(k).StartVertex)
        End Function
        Friend Function Fim(k As Integer) As VertexDefinition
            Return If(opostas(k), Item(k).StartVertex, Item(k).EndVertex)
        End Function
    End Class
    Public Class VertexDefinitions
        ''' <summary>
        ''' The point is ignored and the vertex is not kept in the collection.
        ''' </summary>
        Public Function Add(Point As Point) As VertexDefinition
            Return New VertexDefinition
        End Function
    End Class
    Public Class VertexDefinition
    End Class
    Public Class EdgeDefinitions
        ''' <summary>
        ''' The curve is ignored.
        ''' </summary>
        Public Function Add(StartVertex As VertexDefinition, StopVertex As VertexDefinition, Curve As Object) As EdgeDefinition
            Return New EdgeDefinition With {.StartVertex = StartVertex, .EndVertex = StopVertex}
        End Function
    End Class
    Public Class EdgeDefinition
        Public Property StartVertex As VertexDefinition
        Friend Property EndVertex As VertexDefinition
    End Class

    Public Class SurfaceBody
        Public Property Name As String
        Public Property Appearance As Asset
        Public ReadOnly Property Faces As New Faces
    End Class
    Public Class Faces
        Inherits List(Of Face)
    End Class
    Public Class Face
        Friend ReadOnly Arestas As New List(Of EdgeDefinition)
    End Class

    '=== Component definitions ===
    Public MustInherit Class ComponentDefinition
        Public Property Document As Document
    End Class

    Public Class AssemblyComponentDefinition
        Inherits ComponentDefinition
        Public ReadOnly Property Occurrences As New ComponentOccurrences
    End Class

    Public Class ComponentOccurrences
        Inherits List(Of ComponentOccurrence)
        Public Function AddByComponentDefinition(CompDef As ComponentDefinition, Position As Matrix) As ComponentOccurrence
            Dim n = 1
            While Exists(Function(o) o.Name = $"{CompDef.Document.DisplayName}:{n}")
                n += 1
            End While
            Dim ocorrencia As New ComponentOccurrence(Me) With {.Definition = CompDef, .Transformation = Position}
            ocorrencia.Name = $"{CompDef.Document.DisplayName}:{n}"
            Add(ocorrencia)
            Return ocorrencia
        End Function
    End Class

    Public Class ComponentOccurrence
        Private ReadOnly irmas As ComponentOccurrences
        Private nome As String
        Friend Sub New(irmas As ComponentOccurrences)
            Me.irmas = irmas
        End Sub
        Public Property Definition As ComponentDefinition
        Public Property Transformation As Matrix
        ''' <summary>Names are unique within one assembly; a taken name throws.</summary>
        Public Property Name As String
            Get
                Return nome
            End Get
            Set(value As String)
                If irmas.Exists(Function(o) o IsNot Me AndAlso o.Name = value) Then Throw New ArgumentException($"The name '{value}' is already in use.")
                nome = value
            End Set
        End Property
    End Class

    Public Class PartComponentDefinition
        Inherits ComponentDefinition
        Public ReadOnly Property Features As New PartFeatures(Me)
        Public ReadOnly Property SurfaceBodies As New SurfaceBodies
    End Class

    Public Class SurfaceBodies
        Inherits List(Of SurfaceBody)
        Default Public Overloads ReadOnly Property Item(Index As Integer) As SurfaceBody
            Get
                Return MyBase.Item(Index - 1)
            End Get
        End Property
    End Class

    Public Class PartFeatures
        Inherits List(Of PartFeature)
        Friend Sub New(def As PartComponentDefinition)
            NonParametricBaseFeatures = New NonParametricBaseFeatures(def)
        End Sub
        Public ReadOnly Property NonParametricBaseFeatures As NonParametricBaseFeatures
    End Class

    Public Class PartFeature
        Public Property Name As String
    End Class
    Public Class NonParametricBaseFeature
        Inherits PartFeature
    End Class

    Public Class NonParametricBaseFeatureDefinition
        Public Property BRepEntities As ObjectCollection
        Public Property OutputType As BaseFeatureOutputTypeEnum
    End Class

    Public Class NonParametricBaseFeatures
        Private ReadOnly def As PartComponentDefinition
        Friend Sub New(def As PartComponentDefinition)
            Me.def = def
        End Sub
        Public Function CreateDefinition() As NonParametricBaseFeatureDefinition
            Return New NonParametricBaseFeatureDefinition
        End Function
        ''' <summary>Each body becomes a body of the part; a body with no face throws, as in Inventor.</summary>
        Public Function AddByDefinition(Definition As NonParametricBaseFeatureDefinition) As NonParametricBaseFeature
            ' OutputType is ignored, and each body is stored as a TransientBRep.Copy, so its faces
            ' stay shared with the input body.
            Dim corpos = Definition.BRepEntities.Cast(Of SurfaceBody)().ToList()
            If corpos.Any(Function(c) c.Faces.Count = 0) Then Throw New ArgumentException("The body has no faces.")
            For Each corpo In corpos
                def.SurfaceBodies.Add(New TransientBRep().Copy(corpo))
            Next
            Dim feature As New NonParametricBaseFeature With {.Name = $"Base{def.Features.Count + 1}"}
            def.Features.Add(feature)
            Return feature
        End Function
    End Class

End Namespace
