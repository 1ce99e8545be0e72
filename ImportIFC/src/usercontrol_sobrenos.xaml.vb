' Shows an about panel: the constructor fills the version, the install and expiry dates and the
' contact email from the user record, then binds that record as DataContext, while mouse handlers
' copy the user text and open a web page.
Imports System.Windows
Imports ImportIFC_Server.Class_DB

Public Class UserControl_SobreNos
    Dim Formulario As System.Windows.Window

    Public Sub New(Form As Window, InfoUser As usuario_DB)
        ' Chamada necessária para inicializar os componentes.
        InitializeComponent()
        ' Adicione qualquer inicialização após a chamada InitializeComponent().
        Formulario = Form
        Try

            ' TITULO BARRA DE TITULO 
            txtValorVersao.Text = VersaoApp()

            ' PAINEL ESQUERDO
            txtDataInstalacao.Text = InfoUser.dataInstalacao.ToString("d", Globalization.CultureInfo.CurrentCulture)
            txtDataExpira.Text = InfoUser.dataExpira.ToString("d", Globalization.CultureInfo.CurrentCulture)
            txtEmailContato.Text = InfoUser.emailContato

            ' Set last, so any exception in the fills above skips it and only the message box
            ' reports the failure.
            Me.DataContext = InfoUser
        Catch ex As Exception
            MsgBox(ex.Message, vbCritical, "Erro")
        End Try


    End Sub

    Private Sub ImgCopyUser_MouseDown(sender As Object, e As Input.MouseButtonEventArgs) Handles imgCopyUser.MouseDown
        My.Computer.Clipboard.SetText(txtUsuario.Text)
    End Sub

    Private Sub ImgGALRIVO_MouseDown(sender As Object, e As Input.MouseButtonEventArgs)
        Process.Start("http://www.rcadtecnologia.com/home")
    End Sub
End Class
