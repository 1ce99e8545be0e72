' Stand-in host: plays Inventor's part in starting the add-in, and no more. It makes the Inventor
' stand-in's application with a new assembly open, starts the licence-database stand-in on the
' base path of the add-in's LicencaDB.json, loads the add-in assembly named on the command line,
' activates its ApplicationAddInServer and shows the buttons it put on the assembly ribbon.
Imports System.IO
Imports System.Windows.Forms

Module Host

    Sub Main(args As String())
        Dim caminho = Path.GetFullPath(args(0))
        Dim config = Newtonsoft.Json.Linq.JObject.Parse(File.ReadAllText(Path.Combine(Path.GetDirectoryName(caminho), "LicencaDB.json")))
        LicenceDatabaseStandIn.LicenceDatabase.Iniciar(CStr(config("BasePath")))

        Dim app As New Inventor.Application
        app.Documents.Add(Inventor.DocumentTypeEnum.kAssemblyDocumentObject, "", True)

        Dim tipos As Type()
        Try
            tipos = Reflection.Assembly.LoadFrom(caminho).GetTypes()
        Catch ex As Reflection.ReflectionTypeLoadException
            ' Mono has no WPF, so the add-in's WPF classes don't load; the add-in server does.
            tipos = ex.Types
        End Try
        Dim tipo = tipos.First(
            Function(t)
                Try
                    Return t IsNot Nothing AndAlso GetType(Inventor.ApplicationAddInServer).IsAssignableFrom(t)
                Catch ex As TypeLoadException
                    Return False
                End Try
            End Function)
        Dim servidor = CType(Activator.CreateInstance(tipo), Inventor.ApplicationAddInServer)
        servidor.Activate(New Inventor.ApplicationAddInSite(app), True)

        Dim janela As New Form With {.Text = $"Inventor (stand-in) - {app.ActiveDocument.DisplayName}", .Width = 420, .Height = 140}
        Dim faixa As New FlowLayoutPanel With {.Dock = DockStyle.Fill, .Padding = New Padding(10)}
        For Each painel In app.UserInterfaceManager.Ribbons("Assembly").RibbonTabs.SelectMany(Function(t) t.RibbonPanels)
            For Each controle In painel.CommandControls
                Dim definicao = controle.ControlDefinition
                Dim botao As New Button With {.Text = definicao.DisplayName, .AutoSize = True, .Height = 60}
                AddHandler botao.Click, Sub() definicao.Execute()
                faixa.Controls.Add(botao)
            Next
        Next
        janela.Controls.Add(faixa)
        Application.Run(janela)
        servidor.Deactivate()
    End Sub

End Module
