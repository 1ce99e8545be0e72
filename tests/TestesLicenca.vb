Imports FireSharp.Exceptions
Imports ImportIFC_Server
Imports Xunit

''' <summary>
''' The licence library's calls against the licence-database stand-in, which refuses every request.
''' </summary>
Public Class TestesLicenca

    ''' <summary>
    ''' One Class_Services per test, since xUnit builds a new instance for each Fact.
    ''' </summary>
    Private ReadOnly Servicos As New Class_Services

    Public Sub New()
        ' Points the licence database at its configured base path before any call; each test
        ' instance does this again.
        IniciarBancoLicencas()
    End Sub

    <Fact>
    Public Sub Usuarios_RecusadosPeloBanco()
        ' Reads that gather data let the FirebaseException through, while the writes and lookups
        ' below report the refusal as Nothing, False or 0.
        Assert.Throws(Of FirebaseException)(Function() Servicos.ColetarUsuario())
        Assert.Null(Servicos.RegistrarUsuario("1.0.0", New Inventor.Application))
        Dim usuario As New Class_DB.usuario_DB With {.ID = "1"}
        Assert.False(Servicos.AtualizarUsuario(usuario))
        Assert.False(Servicos.AdicionarEmpresaUsuario(usuario, New Class_DB.empresa_DB With {.nome = "Acme"}, "ana@acme.com"))
    End Sub

    <Fact>
    Public Sub EmpresasELicencas_RecusadasPeloBanco()
        Assert.Throws(Of FirebaseException)(Function() Servicos.ListarEmpresas())
        Assert.Null(Servicos.ColetarEmpresa("Acme"))
        Assert.False(Servicos.RegistrarEmpresa(New Class_DB.empresa_DB With {.nome = "Acme"}))
        Assert.False(Servicos.AtualizarLicencasAtivas("Acme", 2))
        Assert.Equal(0, Servicos.ObterTotalAtivos("Acme"))
        Assert.False(Servicos.AdicionarLicenca("Acme", "ana@acme.com", 5))
        Assert.False(Servicos.RemoverLicenca("Acme", "ana@acme.com"))
    End Sub

    <Fact>
    Public Sub VersaoApp_RecusadaPeloBanco()
        ' Both version calls throw on refusal rather than returning a value.
        Assert.Throws(Of FirebaseException)(Sub() Servicos.RegistrarVersaoApp())
        Assert.Throws(Of FirebaseException)(Function() Servicos.ColetarVersaoApp())
    End Sub

    <Fact>
    Public Sub NormalizarEmail_TrocaOsPontos()
        ' Every dot is replaced by an underscore, on both sides of the @, and the @ itself is
        ' kept.
        Assert.Equal("ana_souza@acme_com", Servicos.NormalizarEmail("ana.souza@acme.com"))
    End Sub

End Class
