Imports ImportIFC_Server
Imports ImportIFC_Server.Class_DB

Module ModuloFuncoes

    ''' <summary>
    ''' The add-in's own version, as major.minor.build.
    ''' </summary>
    Public Function VersaoApp() As String
        Return Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString(3)
    End Function

    ''' <summary>
    ''' The licence check that every button runs first. A machine with no record gets a trial.
    ''' Refuses with a message, and returns Nothing, when there is still no record, when it is
    ''' inactive, blocked or expired, or when the licence database can't be read; otherwise the
    ''' access is recorded and the record returned.
    ''' </summary>
    Public Function VerificarLicenca() As usuario_DB
        Dim Servicos As New Class_Services
        Dim InfoUser As usuario_DB

        Try
            InfoUser = Servicos.ColetarUsuario()
            If InfoUser Is Nothing Then InfoUser = Servicos.RegistrarUsuario(VersaoApp, g_inventorApplication)
        Catch ex As Exception
            MsgBox("The license could not be checked: " & ex.Message, vbCritical, "Import IFC")
            Return Nothing
        End Try

        Dim Motivo As String = Nothing
        If InfoUser Is Nothing Then
            Motivo = "The license could not be registered."
        ElseIf Not InfoUser.licencaAtiva Then
            Motivo = "Your license is inactive."
        ElseIf InfoUser.licencaBloqueada Then
            Motivo = "Your license is blocked."
        ElseIf InfoUser.dataExpira <= Now Then
            Motivo = "Your license has expired!!"
        End If

        If Motivo IsNot Nothing Then
            MsgBox(Motivo, vbCritical, "Import IFC")
            Return Nothing
        End If

        InfoUser.dataUltimoAcesso = Now
        Servicos.AtualizarUsuario(InfoUser)
        Return InfoUser
    End Function

End Module
