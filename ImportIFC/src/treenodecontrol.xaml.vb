Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media

Partial Public Class TreeNodeControl
    Inherits UserControl

    ' Evento para notificar quando o nó é clicado
    Public Event NodeClicked(node As TreeNodeWPF)

    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub TreeNodeControl_Loaded(sender As Object, e As RoutedEventArgs) Handles MyBase.Loaded
        ' Adicionar evento de clique ao txtName. Loaded runs again after each unload, so the
        ' handler is removed first and a click raises NodeClicked once.
        RemoveHandler txtName.MouseLeftButtonDown, AddressOf TextBlock_MouseLeftButtonDown
        AddHandler txtName.MouseLeftButtonDown, AddressOf TextBlock_MouseLeftButtonDown
    End Sub

    Private Sub TextBlock_MouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)
        ' Verificar se o DataContext é do tipo TreeNodeWPF e passar o nó clicado
        Dim node = TryCast(Me.DataContext, TreeNodeWPF)
        If node IsNot Nothing Then
            RaiseNodeClicked(node)
        End If
    End Sub

    ' Método para disparar o evento NodeClicked de forma hierárquica
    Private Sub RaiseNodeClicked(node As TreeNodeWPF)
        ' Handlers run before the selection changes, so they still see the previous IsSelected
        ' state.
        RaiseEvent NodeClicked(node)
        Dim raiz = GetRaiz(node)
        ' Clearing starts at the root so only one node in the whole tree stays selected.
        LimparSelecao(raiz)
        node.IsSelected = True
        ' The search starts at this control's visual parent, so it never returns Me. Each
        ' enclosing TreeNodeControl raises NodeClicked again with the same clicked node.
        Dim parentTreeNode = FindParentTreeNode(Me)
        If parentTreeNode IsNot Nothing Then
            parentTreeNode.RaiseNodeClicked(node)
        End If
    End Sub

    Private Function GetRaiz(node As TreeNodeWPF) As TreeNodeWPF
        ' Assumes the Parent chain ends; a cycle would loop forever.
        While node.Parent IsNot Nothing
            node = node.Parent
        End While
        Return node
    End Function

    Private Sub LimparSelecao(node As TreeNodeWPF)
        node.IsSelected = False
        For Each child In node.Children
            LimparSelecao(child)
        Next
    End Sub

    Private Function FindParentTreeNode(child As DependencyObject) As TreeNodeControl
        Dim parentObject As DependencyObject = VisualTreeHelper.GetParent(child)
        While parentObject IsNot Nothing
            If TypeOf parentObject Is TreeNodeControl Then
                Return CType(parentObject, TreeNodeControl)
            End If
            parentObject = VisualTreeHelper.GetParent(parentObject)
        End While
        Return Nothing
    End Function

    Private Sub ExpandCollapse_Click(sender As Object, e As MouseButtonEventArgs)
        Dim node As TreeNodeWPF = TryCast(DataContext, TreeNodeWPF)
        If node IsNot Nothing Then
            ' Alternar o estado expandido
            node.IsExpanded = Not node.IsExpanded
            ' Stops the mouse event from bubbling to enclosing elements.
            e.Handled = True
        End If
    End Sub

End Class
