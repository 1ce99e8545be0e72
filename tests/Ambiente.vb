Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit

' The tests share the add-in's globals, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Test helpers: the licence-database stand-in, the add-in activated in the Inventor stand-in,
''' an import run as btnImportIFC_Click runs it, and the message boxes a call opens.
''' </summary>
Friend Module Ambiente

    Function Dados(nome As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", nome)
    End Function

    Sub IniciarBancoLicencas()
        Dim config = Newtonsoft.Json.Linq.JObject.Parse(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LicencaDB.json")))
        LicenceDatabaseStandIn.LicenceDatabase.Iniciar(CStr(config("BasePath")))
    End Sub

    ''' <summary>A new Inventor stand-in with an assembly open and the add-in activated in it.</summary>
    Function AtivarAddIn(Optional ByRef servidor As ImportIFC.StandardAddInServer = Nothing) As Inventor.Application
        IniciarBancoLicencas()
        Dim app As New Inventor.Application
        app.Documents.Add(Inventor.DocumentTypeEnum.kAssemblyDocumentObject, "", True)
        servidor = New ImportIFC.StandardAddInServer
        servidor.Activate(New Inventor.ApplicationAddInSite(app), True)
        Return app
    End Function

    ''' <summary>The checked nodes, parent first, as MainForm.ObterModelosMarcados gives them.</summary>
    Function Marcados(node As ImportIFC.TreeNodeWPF) As List(Of ImportIFC.TreeNodeWPF)
        Dim lista = node.Children.SelectMany(AddressOf Marcados).ToList()
        If node.IsChecked Then lista.Insert(0, node)
        Return lista
    End Function

    ''' <summary>Demo.ifc read, all checked, its geometry computed and imported.</summary>
    Function ImportarDemo(estrutura As ImportIFC.ClasseConfiguracao.TipoEstruturaImportacao) As ImportIFC.ClasseInventor
        Dim vm As New ImportIFC.MainViewModel
        vm.CarregarIFC(Dados("Demo.ifc"))
        vm.Nodes(0).IsChecked = True
        ImportIFC.ModuloGeral.ClassConfig = New ImportIFC.ClasseConfiguracao With {.Precision = 0.01, .DeflectionAngle = 0.005, .IncludeProperties = True}
        Dim xbim As New ImportIFC.ClasseXBim(vm.DirectoryIFC, Marcados(vm.Nodes(0)))
        For Each node In Marcados(vm.Nodes(0))
            node.Modelo3D = xbim.ListaModelos3D.Find(Function(c) c.ID.Equals(node.Id))
        Next
        Dim inv As ImportIFC.ClasseInventor = Nothing
        Assert.Empty(Importar(vm.Nodes(0), estrutura, inv))
        Return inv
    End Function

    ''' <summary>Imports the checked tree under raiz; gives the texts of the messages shown.</summary>
    Function Importar(raiz As ImportIFC.TreeNodeWPF, estrutura As ImportIFC.ClasseConfiguracao.TipoEstruturaImportacao, ByRef inv As ImportIFC.ClasseInventor) As List(Of String)
        ImportIFC.ModuloGeral.ClassConfig.EstruturaImportacao = estrutura
        ImportIFC.ModuloGeral.IFCFileName = Dados("Demo.ifc")
        ImportIFC.ModuloGeral.DiretorioSaida = "C:\Out"
        Dim importacao As New ImportIFC.ClasseInventor
        inv = importacao
        Return Capturar(Sub() importacao.CriarOcorrenciaNaMontagem(Marcados(raiz)(0), ImportIFC.ModuloGeral.ClassConfig))
    End Function

    ''' <summary>Runs acao on this thread and closes each message box it opens; gives their texts.</summary>
    Function Capturar(acao As Action) As List(Of String)
        Dim textos As New List(Of String)
        Using relogio As New Timer With {.Interval = 100}
            AddHandler relogio.Tick,
                Sub()
                    For Each caixa In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
                        textos.Add(CStr(caixa.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(caixa)))
                        caixa.Close()
                    Next
                End Sub
            relogio.Start()
            acao()
        End Using
        Return textos
    End Function

End Module
