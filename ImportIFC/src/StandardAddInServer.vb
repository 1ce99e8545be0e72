Imports System.Runtime.InteropServices
Imports ImportIFC_Server
Imports ImportIFC_Server.Class_DB
Imports Inventor

''' <summary>
''' The add-in server that Inventor activates. It puts "Import IFC" and "About" on the assembly
''' ribbon; each runs the licence check before its window opens.
''' </summary>
<GuidAttribute("5c1f8e2a-7d3b-4a96-b0e4-2f6a9c8d1e37")>
Public Class StandardAddInServer
    Implements Inventor.ApplicationAddInServer

    ''' <summary>
    ''' The class GUID in braces, given as the client id of both buttons and the panel so Inventor
    ''' links them to this add-in.
    ''' </summary>
    Private Const ClientId As String = "{5c1f8e2a-7d3b-4a96-b0e4-2f6a9c8d1e37}"

    ''' <summary>
    ''' WithEvents lets the Handles clauses below receive OnExecute; setting the fields to Nothing
    ''' in Deactivate detaches those handlers.
    ''' </summary>
    Private WithEvents m_ImportButton As ButtonDefinition
    Private WithEvents m_SobreButton As ButtonDefinition

    Public Sub Activate(addInSiteObject As ApplicationAddInSite, firstTime As Boolean) Implements ApplicationAddInServer.Activate
        ' Stored first: VerificarLicenca passes this application to RegistrarUsuario when it makes
        ' a trial record.
        g_inventorApplication = addInSiteObject.Application

        Dim Definicoes = g_inventorApplication.CommandManager.ControlDefinitions
        ' The definitions are made on every activation, whatever firstTime says.
        m_ImportButton = Definicoes.AddButtonDefinition("Import IFC", "ImportIFC_Import", CommandTypesEnum.kNonShapeEditCmdType, ClientId, "Imports an IFC model into the active assembly.", "Import IFC")
        m_SobreButton = Definicoes.AddButtonDefinition("About", "ImportIFC_About", CommandTypesEnum.kNonShapeEditCmdType, ClientId, "About Import IFC.", "About")

        ' A panel on the add-ins tab of the assembly ribbon, so the buttons show only in the
        ' assembly environment.
        Dim Painel = g_inventorApplication.UserInterfaceManager.Ribbons("Assembly").RibbonTabs("id_AddInsTab").RibbonPanels.Add("Import IFC", "ImportIFC_Panel", ClientId)
        Painel.CommandControls.AddButton(m_ImportButton, True)
        Painel.CommandControls.AddButton(m_SobreButton, True)
    End Sub

    Public Sub Deactivate() Implements ApplicationAddInServer.Deactivate
        m_ImportButton = Nothing
        m_SobreButton = Nothing
        g_inventorApplication = Nothing
    End Sub

    ''' <summary>
    ''' Left empty: the commands come in through the buttons' OnExecute events instead.
    ''' </summary>
    Public Sub ExecuteCommand(commandID As Integer) Implements ApplicationAddInServer.ExecuteCommand
    End Sub

    Public ReadOnly Property Automation As Object Implements ApplicationAddInServer.Automation
        Get
            Return Nothing
        End Get
    End Property

    ' The windows are made in methods of their own: the check must run where WPF can't load.
    Private Sub m_ImportButton_OnExecute(Context As NameValueMap) Handles m_ImportButton.OnExecute
        ' Nothing means VerificarLicenca already showed why, so the window simply doesn't open.
        Dim InfoUser = VerificarLicenca()
        If InfoUser IsNot Nothing Then AbrirImportIFC(InfoUser)
    End Sub

    Private Sub m_SobreButton_OnExecute(Context As NameValueMap) Handles m_SobreButton.OnExecute
        Dim InfoUser = VerificarLicenca()
        If InfoUser IsNot Nothing Then AbrirSobre(InfoUser)
    End Sub

    Private Sub AbrirImportIFC(InfoUser As usuario_DB)
        Dim Janela As New ClassWindow
        Dim Form As New MainForm(Janela.Win, InfoUser)
        Try
            ' A plain string inequality: any difference, a newer or an older recorded version,
            ' shows the update banner, e.g. 1.2.0 here against 1.2.1 recorded.
            If New Class_Services().ColetarVersaoApp() <> VersaoApp() Then Form.bordaUpdade.Visibility = Windows.Visibility.Visible
        Catch ex As Exception
            ' Without the version record no update is announced.
        End Try
        Janela.Win.Content = Form
        ' ShowDialog is modal, so the button handler returns only after the window is closed.
        Janela.Win.ShowDialog()
    End Sub

    Private Sub AbrirSobre(InfoUser As usuario_DB)
        Dim Janela As New ClassWindow
        Janela.Win.Content = New UserControl_SobreNos(Janela.Win, InfoUser)
        Janela.Win.ShowDialog()
    End Sub

End Class
