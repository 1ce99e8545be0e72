' Drives an IFC import into Inventor from a WPF form. Picking a file loads its tree into
' MainViewModel and makes node names unique; the import button then collects the checked nodes,
' builds their geometry through ClasseXBim, attaches each node's 3D model by ID and hands the
' first checked node to ClasseInventor. Global state is shared through ModuloGeral (configuration,
' output directory) and the IFC path variables that AtualizarDiretorioSaida reads. Near licence
' expiry, a one-second timer started in the constructor shows a countdown and closes the host
' window once time runs out.
Imports System.Windows.Controls
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Globalization
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Windows
Imports System.Windows.Threading
Imports System.Windows.Documents
Imports System.Windows.Media
Imports ImportIFC_Server.Class_DB
Imports Xbim.Common
Imports Xbim.Common.Geometry
Imports Xbim.Ifc
Imports Xbim.ModelGeometry.Scene
Imports Xbim.IO


Public Class MainForm

    ''' <summary>
    ''' Bound as DataContext in the constructor; it holds the loaded tree, the directory of the IFC
    ''' file and the import flag.
    ''' </summary>
    Private ReadOnly ViewModel As New MainViewModel

    ''' <summary>
    ''' The import handler publishes its configuration through ModuloGeral.ClassConfig, not through
    ''' this property.
    ''' </summary>
    Public Property ClassConfig As New ClasseConfiguracao

    ''' <summary>
    ''' Names already given to tree nodes, rebuilt for each loaded file so that
    ''' RenomearNodeRecursivo can keep them unique.
    ''' </summary>
    Dim nomes As HashSet(Of String)

    ''' <summary>
    ''' Host window passed in by the caller; it is closed on licence expiry and after a finished
    ''' import.
    ''' </summary>
    Dim Win As System.Windows.Window

    ''' <summary>
    ''' Geometry returned by ClasseXBim for the last import, searched by ID to fill each selected
    ''' node's Modelo3D.
    ''' </summary>
    Dim ListaElementos3D As List(Of ClasseModelo3D)

    Private _timer As DispatcherTimer

    Public Property Nodes() As ObservableCollection(Of TreeNodeWPF)

    Public Sub New(Window As System.Windows.Window, InfoUser As usuario_DB)

        ' Esta chamada é necessária pelo designer.
        InitializeComponent()

        Win = Window

        DataContext = ViewModel

        Dim Expire = InfoUser.dataExpira

        ' Days counts whole days, so 7 days 23 hours gives 7 and starts the countdown, while 8
        ' days 1 hour gives 8 and does not.
        Dim Daysleft = (Expire - Now).Days

        If Daysleft < 8 Then

            _timer = New DispatcherTimer()
            _timer.Interval = TimeSpan.FromSeconds(1)
            AddHandler _timer.Tick,
                Sub()
                    Dim timeLeft As TimeSpan = Expire - DateTime.Now
                    Dim secondsLeft As Double = timeLeft.TotalSeconds

                    ' Verifica se o tempo acabou
                    If secondsLeft <= 0 Then
                        MsgBox("Your license has expired!!",
                               vbCritical, "Import IFC")
                        Win.Close()
                    End If

                    ' Assigning the Double to an Integer rounds to the nearest value, so 0.6 days
                    ' shows as "1 days". The clock format only appears below half a day.
                    Dim remainingDays As Integer = (Expire - Date.Now).TotalDays

                    If remainingDays >= 1 Then
                        bordaLicenca.Visibility = Visibility.Visible
                        txtDataLicenca.Text = $"Attention: Your license expires in {remainingDays} days."
                    Else
                        ' Caso ainda não tenha chegado em 24h
                        bordaLicenca.Visibility = Visibility.Visible
                        ' Hours, Minutes and Seconds are components, not totals, which works here
                        ' because this branch only runs below a day. For example, 5000 seconds
                        ' shows as 01:23:20.
                        Dim licenseExpiry As TimeSpan = TimeSpan.FromSeconds(secondsLeft)
                        txtDataLicenca.Text = $"Attention: Your license expires in {licenseExpiry.Hours:D2}:{licenseExpiry.Minutes:D2}:{licenseExpiry.Seconds:D2}"
                    End If

                End Sub
            _timer.Start()

        End If

    End Sub

    ''' <summary>
    ''' Attaching the handlers here means selection or check changes made before the form has loaded
    ''' do not call AtualizarDiretorioSaida. Checked and Unchecked share one handler because both
    ''' simply recompute the path.
    ''' </summary>
    Private Sub MainForm_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Adiciona os eventos ao ComboBox e CheckBox após o carregamento
        AddHandler cmbLocalExportacao.SelectionChanged, AddressOf cmbLocalExportacao_SelectionChanged
        AddHandler CheckIncludeSubfolder.Checked, AddressOf CheckIncludeSubfolder_Checked
        AddHandler CheckIncludeSubfolder.Unchecked, AddressOf CheckIncludeSubfolder_Checked
    End Sub

    ''' <summary>
    ''' Runs the whole import: it reads options from the form, builds geometry, creates the Inventor
    ''' occurrence, lists rejected files and closes the window unless Inventor reports a cancel.
    ''' </summary>
    Private Sub btnImportIFC_Click(sender As Object, e As RoutedEventArgs)

        ' Determina o tipo de estrutura de importação
        Dim AssemblyType As ClasseConfiguracao.TipoEstruturaImportacao = ClasseConfiguracao.TipoEstruturaImportacao.Assembly
        ' The combo order must match the enum choice: 0 Assembly, 1 MultiBodyPart, 2
        ' CompositePart. Any other index keeps the Assembly default.
        Select Case cmbTipoExportacao.SelectedIndex
            Case 0 : AssemblyType = ClasseConfiguracao.TipoEstruturaImportacao.Assembly
            Case 1 : AssemblyType = ClasseConfiguracao.TipoEstruturaImportacao.MultiBodyPart
            Case 2 : AssemblyType = ClasseConfiguracao.TipoEstruturaImportacao.CompositePart
        End Select

        ' Configurações gerais
        Dim Config As New ClasseConfiguracao With {
            .Precision = Convert.ToDouble(txtPrecision.Text, CultureInfo.InvariantCulture),
            .DeflectionAngle = txtDeflectionAngle.Text,
            .IncludeProperties = rbPropYes.IsChecked,
            .EstruturaImportacao = AssemblyType
        }
        ModuloGeral.ClassConfig = Config

        ' Obtém os modelos selecionados
        Dim ListaModelos = ObterModelosMarcados()

        ' ObterModelosMarcados walks the whole tree, so an empty list means no node anywhere is
        ' checked.
        If ListaModelos.Count = 0 Then
            System.Windows.MessageBox.Show("Please select an item from the list.",
                            "Import IFC",
                        MessageBoxButton.OK, MessageBoxImage.Warning)
            Exit Sub
        End If

        Dim Xbim = New ClasseXBim(ViewModel.DirectoryIFC, ListaModelos)

        ListaElementos3D = Xbim.ListaModelos3D

        For Each item In ListaModelos

            ' Find returns Nothing when no geometry has the node's ID, so such a node keeps an
            ' empty Modelo3D.
            item.Modelo3D = ListaElementos3D.Find(
                Function(c)
                    Return c.ID.Equals(item.Id)
                End Function)

        Next

        ' Checked only after the models are linked, so an aborted run leaves the nodes linked to
        ' whatever geometry was built but starts no Inventor work.
        If Xbim.ProcessAborted = True Then Exit Sub

        ModuloGeral.DiretorioSaida = txtDirSaida.Text

        Dim Inv As New ClasseInventor

        If ListaModelos.Count > 0 Then

            ' Only the first checked node goes to Inventor. Nodes are collected parents before
            ' children, so this is the topmost checked node in tree order.
            Inv.CriarOcorrenciaNaMontagem(ListaModelos(0), ModuloGeral.ClassConfig)
            If Inv.ListaArquivosExcluidos.Count > 0 Then
                Dim formIgnoreFiles As New FormIgnoreFiles

                ' Columns are defined by hand and bound by property name, so the rows of
                ' ListaArquivosExcluidos must expose Name, ID and Motivo.
                formIgnoreFiles.DataGridView1.AutoGenerateColumns = False
                formIgnoreFiles.DataGridView1.Columns.Clear()

                formIgnoreFiles.DataGridView1.Columns.Add(New System.Windows.Forms.DataGridViewTextBoxColumn With {
                    .DataPropertyName = "Name",
                    .HeaderText = "Name",
                    .AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.DisplayedCells
                })

                formIgnoreFiles.DataGridView1.Columns.Add(New System.Windows.Forms.DataGridViewTextBoxColumn With {
                    .DataPropertyName = "ID",
                    .HeaderText = "IFC ID",
                    .AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.DisplayedCells
                })

                formIgnoreFiles.DataGridView1.Columns.Add(New System.Windows.Forms.DataGridViewTextBoxColumn With {
                    .DataPropertyName = "Motivo",
                    .HeaderText = "Error",
                    .AutoSizeMode = System.Windows.Forms.DataGridViewAutoSizeColumnMode.Fill
                })

                formIgnoreFiles.DataGridView1.DataSource = Inv.ListaArquivosExcluidos


                formIgnoreFiles.ShowDialog()

            End If

        End If

        ' When Inventor reports a cancel, the window stays open so the user can change options and
        ' try again.
        If Not Inv.ProcessIsCanceled Then
            Win.Close()
        End If

    End Sub

    ''' <summary>
    ''' Gathers the names of properties on the active Inventor document that have a value and accept
    ''' writes, skipping "Custom" and repeated names. The transaction is aborted at the end so that
    ''' the write-back done by PropriedadeEhSomenteLeitura is rolled back.
    ''' </summary>
    Private Sub ReadPropertiesInventor()

        Dim oTransMgr As Inventor.TransactionManager = g_inventorApplication.TransactionManager
        Dim oTrans As Inventor.Transaction = oTransMgr.StartTransaction(g_inventorApplication.ActiveDocument, "Read Prop")

        Dim listaProp As New List(Of String)
        listaProp.Add("Custom")

        For Each Set1 As Inventor.PropertySet In CType(g_inventorApplication.ActiveDocument, Inventor.Document).PropertySets
            Dim qtd = Set1.Count
            ' Inventor property collections are indexed from 1, hence 1 To Count.
            For i As Integer = 1 To qtd
                Dim PropName As String = Set1.Item(i).Name
                If listaProp.Contains(PropName) = False Then
                    If Set1.Item(i).Value IsNot Nothing Then
                        If PropriedadeEhSomenteLeitura(Set1.Item(i)) = False Then
                            listaProp.Add(PropName)
                        End If
                    End If
                End If
            Next
        Next

        oTrans.Abort()

    End Sub

    ''' <summary>
    ''' Probes writability by assigning a property its own current value. Any exception, whatever
    ''' its cause, is taken to mean read-only. The write really happens, which is why the caller
    ''' wraps it in a transaction.
    ''' </summary>
    Function PropriedadeEhSomenteLeitura(prop As Inventor.Property) As Boolean

        Try
            ' Tentar ler o valor da propriedade
            Dim value = prop.Value

            ' Tentar definir o valor da propriedade com o valor lido
            prop.Value = value

            ' Se chegar até aqui, a propriedade não é somente leitura
            Return False
        Catch ex As Exception
            ' Se uma exceção for capturada, significa que a propriedade é somente leitura
            Return True
        End Try

    End Function

    ''' <summary>
    ''' Walks the tree depth-first, parents before children, and gives each node the first free
    ''' name. Three nodes named "Wall" become "Wall", "Wall_1" and "Wall_2". If "Wall_1" is already
    ''' taken, the next try is "Wall_2".
    ''' </summary>
    Private Sub RenomearNodeRecursivo(node As TreeNodeWPF, nomesUnicos As HashSet(Of String))

        Dim nomeBase As String = node.Name
        Dim nomeUnico As String = nomeBase
        Dim contador As Integer = 1

        ' Garante nome único dentro do conjunto informado
        While nomesUnicos.Contains(nomeUnico)
            nomeUnico = $"{nomeBase}_{contador}"
            contador += 1
        End While

        node.Name = nomeUnico
        nomesUnicos.Add(nomeUnico)

        ' Repetir para os filhos
        For Each filho In node.Children
            RenomearNodeRecursivo(filho, nomesUnicos)
        Next

    End Sub

    ''' <summary>
    ''' Returns the checked nodes in depth-first order. A checked parent and its checked children
    ''' each appear in the list, and an unchecked parent does not hide its checked children.
    ''' </summary>
    Public Function ObterModelosMarcados() As List(Of TreeNodeWPF)

        ' Lista para armazenar os objetos TreeNodeWPF que estão marcados
        Dim modelosMarcados As New List(Of TreeNodeWPF)()

        ' Percorre todos os nós no ViewModel
        For Each nodo In ViewModel.Nodes
            ' Coleta os nós marcados recursivamente
            ColetarModelosMarcadosRecursivamente(nodo, modelosMarcados)
        Next

        Return modelosMarcados

    End Function

    Private Sub ColetarModelosMarcadosRecursivamente(node As TreeNodeWPF, lista As List(Of TreeNodeWPF))

        ' Se o nó está marcado, adiciona à lista
        If node.IsChecked Then
            lista.Add(node)
        End If

        ' Percorre os filhos recursivamente
        For Each filho In node.Children
            ColetarModelosMarcadosRecursivamente(filho, lista)
        Next

    End Sub

    ''' <summary>
    ''' Stops the countdown so that it no longer updates or closes the window once the control is
    ''' unloaded.
    ''' </summary>
    Private Sub UserControl_Unloaded(sender As Object, e As RoutedEventArgs)

        If _timer IsNot Nothing Then
            _timer.Stop()
            RemoveHandler _timer.Tick, Nothing
            _timer = Nothing
        End If

    End Sub

    Private Sub bordaUpdade_MouseDown(sender As Object, e As Windows.Input.MouseButtonEventArgs)
        System.Diagnostics.Process.Start("https://www.vendor.example/services/import-ifc")
    End Sub

    ''' <summary>
    ''' The grid only shows a node's properties when ViewModel.ListaElementos3D holds a model with
    ''' the same ID. Otherwise it is cleared, as it is for nodes without an ID.
    ''' </summary>
    Private Sub TreeNodeControl_NodeClicked_1(node As TreeNodeWPF)

        If node Is Nothing OrElse String.IsNullOrWhiteSpace(node.Id) Then Exit Sub

        ' Localiza o modelo 3D correspondente ao nó
        Dim modelo As ClasseModelo3D = ViewModel.ListaElementos3D.FirstOrDefault(Function(x) x.ID = node.Id)

        If modelo IsNot Nothing Then
            ' Atualiza o DataGrid com as propriedades do nó
            PropriedadesGrid.ItemsSource = node.MappedProperties
        Else
            ' Limpa o DataGrid caso nenhum modelo seja encontrado
            PropriedadesGrid.ItemsSource = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Each Ajuda routine reuses the same StackInfo panel, clearing InfoText first so that the
    ''' texts of different topics never pile up.
    ''' </summary>
    Private Sub AjudaLocalExporcao()
        ' Exibe o painel de informações
        StackInfo.Visibility = Visibility.Visible

        ' Define o título da informação
        InfoTitle.Text = "Output Location"

        ' Define o texto da explicação
        InfoText.Inlines.Clear()
        InfoText.Inlines.Add(New Run("Source Path: ") With {.FontWeight = FontWeights.Bold})
        InfoText.Inlines.Add(New Run($"Exports the file to the same directory as the source model. This option is convenient for keeping related files together and maintaining the original file structure.{vbCrLf}{vbCrLf}"))

        InfoText.Inlines.Add(New Run("User Path: ") With {.FontWeight = FontWeights.Bold})
        InfoText.Inlines.Add(New Run($"Allows you to choose a custom directory for the exported file. Ideal when you need to organize outputs in a specific location.{vbCrLf}{vbCrLf}"))

        InfoText.Inlines.Add(New Run("Workspace: ") With {.FontWeight = FontWeights.Bold})
        InfoText.Inlines.Add(New Run("Exports the file to the application's workspace directory. Useful for centralizing generated files and managing temporary or project-related data."))

    End Sub

    Private Sub AjudaTipoExportacao()
        ' Exibe o painel de informações
        StackInfo.Visibility = Visibility.Visible

        ' Define o título da informação
        InfoTitle.Text = "Estructure"

        ' Define o texto da explicação
        InfoText.Inlines.Clear()
        InfoText.Inlines.Add(New Run("Assembly: ") With {.FontWeight = FontWeights.Bold})
        InfoText.Inlines.Add(New Run($"IFC elements are grouped into assemblies based on their hierarchy, improving organization and making large models easier to navigate.{vbCrLf}{vbCrLf}"))

        InfoText.Inlines.Add(New Run("Multi-body Part: ") With {.FontWeight = FontWeights.Bold})
        InfoText.Inlines.Add(New Run($"Each IFC object is exported as an individual part, preserving the original structure and allowing detailed editing and control of each component.{vbCrLf}{vbCrLf}"))

        InfoText.Inlines.Add(New Run("Composite Part: ") With {.FontWeight = FontWeights.Bold})
        InfoText.Inlines.Add(New Run("All geometry is merged into a single part. The system first attempts to create a solid; if it fails, it generates stitched surfaces instead."))
    End Sub

    Private Sub AjudaAngulo()
        ' Exibe o painel de informações
        StackInfo.Visibility = Visibility.Visible

        ' Define o título da informação
        InfoTitle.Text = "Deflection Angle"

        ' Define o texto da explicação
        InfoText.Inlines.Clear()
        InfoText.Inlines.Add(New Run($"The deflection angle (DeflectionAngle) determines how finely curves are approximated by linear segments.{vbCrLf}"))
        InfoText.Inlines.Add(New Run($"A smaller value results in smoother curves."))
    End Sub

    Private Sub AjudaPrecisao()
        ' Exibe o painel de informações
        StackInfo.Visibility = Visibility.Visible

        ' Define o título da informação
        InfoTitle.Text = "Precision"

        ' Define o texto da explicação
        InfoText.Inlines.Clear()
        InfoText.Inlines.Add(New Run($"Precision defines the smallest detail the model will consider when generating geometry.{vbCrLf}"))
        InfoText.Inlines.Add(New Run($"The value is in meters. For example: 0.001 means 1 millimeter.{vbCrLf}"))
        InfoText.Inlines.Add(New Run($"The smaller the precision, the more detailed the model will be — but it may slow down the process.") With {.FontWeight = FontWeights.Bold})
    End Sub

    Private Sub AjudaProp()
        ' Exibe o painel de informações
        StackInfo.Visibility = Visibility.Visible

        ' Define o título da informação
        InfoTitle.Text = "Properties"

        ' Define o texto da explicação
        InfoText.Inlines.Clear()
        InfoText.Inlines.Add(New Run("Yes: ") With {.FontWeight = FontWeights.Bold})
        InfoText.Inlines.Add(New Run($"Exports the IFC properties together with the geometry, preserving metadata, parameters, and custom information for use in BIM workflows.{vbCrLf}{vbCrLf}"))

        InfoText.Inlines.Add(New Run("No: ") With {.FontWeight = FontWeights.Bold})
        InfoText.Inlines.Add(New Run($"Exports only the geometry without any properties, resulting in a lighter file and faster processing, suitable for visualization purposes."))
    End Sub

    Private Sub cmbLocalExportacao_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        AtualizarDiretorioSaida(True) ' Chama a atualização com diálogo
    End Sub

    ''' <summary>
    ''' Recomputes the output folder from the selected location. Passing True lets the user path be
    ''' picked with a dialog when it is still empty. Cancelling that dialog, or having no active
    ''' Inventor project, leaves the current text unchanged.
    ''' </summary>
    Private Sub AtualizarDiretorioSaida(abrirDialogo As Boolean)

        Dim dirSaida As String = ""

        Select Case cmbLocalExportacao.SelectedIndex
            Case 0
                dirSaida = IFCSourcePath
            Case 1
                ' Once a user path is stored, later selections reuse it without asking again.
                If abrirDialogo AndAlso String.IsNullOrEmpty(IFCUserPath) Then
                    Dim folderDialog As New System.Windows.Forms.FolderBrowserDialog
                    If folderDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
                        IFCUserPath = folderDialog.SelectedPath
                    Else
                        Return
                    End If
                End If
                dirSaida = IFCUserPath
            Case 2
                Dim projMgr As Inventor.DesignProjectManager = g_inventorApplication.DesignProjectManager
                Dim activeProj As Inventor.DesignProject = projMgr.ActiveDesignProject

                If activeProj IsNot Nothing Then
                    dirSaida = activeProj.WorkspacePath
                Else
                    MsgBox("No active design project found. Please set an active design project in Inventor.", vbOKOnly, "Import IFC")
                    Exit Sub
                End If
        End Select

        ' The subfolder is always appended to the freshly chosen base, so toggling the box does
        ' not stack names. "D:\out" with "C:\m\Building.ifc" becomes "D:\out\Building".
        If CheckIncludeSubfolder.IsChecked.GetValueOrDefault() Then
            dirSaida = System.IO.Path.Combine(dirSaida, System.IO.Path.GetFileNameWithoutExtension(IFCFileName))
        End If

        txtDirSaida.Text = dirSaida
    End Sub

    ''' <summary>
    ''' Passes False so that ticking the box never opens the folder dialog; an empty user path stays
    ''' empty.
    ''' </summary>
    Private Sub CheckIncludeSubfolder_Checked(sender As Object, e As RoutedEventArgs)
        AtualizarDiretorioSaida(False)
    End Sub

    ''' <summary>
    ''' Asks for the IFC file and reads its tree into the view model, names made unique. On cancel,
    ''' or when the file can't be read, ImportarIFC stays False.
    ''' </summary>
    Private Sub SelectIFCFileName()
        Dim dialogo As New Microsoft.Win32.OpenFileDialog With {.Filter = "IFC files (*.ifc)|*.ifc", .Title = "Select IFC"}
        If dialogo.ShowDialog() <> True Then Exit Sub

        IFCFileName = dialogo.FileName
        DirIFCFile = dialogo.FileName
        IFCSourcePath = System.IO.Path.GetDirectoryName(dialogo.FileName)

        Try
            ViewModel.CarregarIFC(dialogo.FileName)
            nomes = New HashSet(Of String)
            ' Renaming starts at the first root node only, with a fresh name set for this file.
            RenomearNodeRecursivo(ViewModel.Nodes(0), nomes)
        Catch ex As Exception
            MsgBox("The IFC file could not be read: " & ex.Message, vbCritical, "Import IFC")
        End Try
    End Sub

    ''' <summary>
    ''' After a successful load, the options tab opens and file selection is locked, so each form
    ''' handles one IFC file. A failed or cancelled load keeps the import button disabled.
    ''' </summary>
    Private Sub btnSelectIFC_Click(sender As Object, e As RoutedEventArgs)

        SelectIFCFileName()

        If ViewModel.ImportarIFC Then
            If rbPropYes.IsChecked Then
                ' Reading Inventor properties depends on the Yes option being checked at load
                ' time; changing it later does not rerun this.
                ReadPropertiesInventor()
            End If
            btnImportIFC.IsEnabled = True
            tabOptions.Visibility = Visibility.Visible
            btnSelectIFC.IsEnabled = False
        Else
            btnImportIFC.IsEnabled = False
        End If

        ' Resets the output box to the IFC file's folder after every attempt, replacing whatever
        ' path was shown before.
        txtDirSaida.Text = System.IO.Path.GetDirectoryName(DirIFCFile)
    End Sub

End Class
