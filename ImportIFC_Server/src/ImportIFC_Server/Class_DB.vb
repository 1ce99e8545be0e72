Namespace ImportIFC_Server
''' <summary>
''' Records of the licence database. The class itself is the "Info" record with the app version.
''' </summary>
Public Class Class_DB

    Public Property versao As String

    Public Enum TipoLicencaEnum
        Trial
        Registered
    End Enum

    Public Class inventorApp_DB
        Public Property versao As String
    End Class

    ' Properties, not fields, so the About screen can bind them.
    Public Class usuario_DB
        Public Property ID As String
        Public Property dataInstalacao As Date
        Public Property dataExpira As Date
        Public Property dataUltimoAcesso As Date
        Public Property emailContato As String
        Public Property usuarioMAquina As String
        Public Property dominio As String
        Public Property numeroMAC As String
        Public Property versaoApp As String
        Public Property NomeEmpresa As String
        Public Property licencaAtiva As Boolean
        Public Property licencaBloqueada As Boolean
        Public Property tipoLicenca As TipoLicencaEnum
        Public Property inventorApp As inventorApp_DB
    End Class

    Public Class empresa_DB
        Public Property nome As String
        Public Property dataInstalacao As Date
        Public Property dataExpira As Date
        Public Property licencaAtiva As Boolean
        ' The key that Class_AtualizarLicenca writes.
        Public Property licencasAtivas As Integer
        Public Property usuariosAtivos As Dictionary(Of String, Boolean)
    End Class

End Class
End Namespace
