Imports Xunit

''' <summary>
''' The add-in's start in the Inventor stand-in, and the licence check behind its buttons.
''' </summary>
Public Class TestesAddIn

    <Fact>
    Public Sub Activate_PoeOsDoisBotoes_QueVerificamALicencaAntesDeAbrir()
        Dim servidor As ImportIFC.StandardAddInServer = Nothing
        Dim app = AtivarAddIn(servidor)
        Assert.Same(app, ImportIFC.Globals.g_inventorApplication)

        Dim botoes = app.UserInterfaceManager.Ribbons("Assembly").RibbonTabs.SelectMany(Function(t) t.RibbonPanels) _
            .SelectMany(Function(p) p.CommandControls).Select(Function(c) c.ControlDefinition).ToList()
        Assert.Equal({"Import IFC", "About"}, botoes.Select(Function(b) b.DisplayName))

        ' The licence database refuses, so each button shows the refusal and opens no window.
        For Each botao In botoes
            Dim textos = Capturar(AddressOf botao.Execute)
            Assert.StartsWith("The license could not be checked: ", Assert.Single(textos))
        Next

        servidor.Deactivate()
        Assert.Null(ImportIFC.Globals.g_inventorApplication)
    End Sub

End Class
