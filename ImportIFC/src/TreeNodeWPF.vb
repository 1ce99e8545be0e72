' Models a node of a WPF tree that can be checked, selected and expanded, and reports each change
' through PropertyChanged. Checking a node cascades down through its descendants via the IsChecked
' setter, then recomputes each ancestor by writing its backing field, so ancestors never cascade
' back down. Selecting a node clears selection on every other node reachable from the root. The
' constructor does not set Parent, so the code that builds the tree must assign it for either
' upward walk to work.
Imports System.Collections.ObjectModel
Imports System.ComponentModel

Public Class TreeNodeWPF
    Implements INotifyPropertyChanged

    Public Property Name As String
    Public Property Id As String
    Public Property IsSpatialStructureElement As Boolean
    Public Property Children As ObservableCollection(Of TreeNodeWPF)
    Public Property Parent As TreeNodeWPF

    Public Property Modelo3D As ClasseModelo3D
    Public Property MappedProperties As New List(Of ClasseModelo3D.iProperty)

    Public Event CheckedChanged(sender As TreeNodeWPF)

    Private _isChecked As Boolean
    Public Property IsChecked As Boolean
        Get
            Return _isChecked
        End Get
        Set(value As Boolean)
            ' The equality guard ends the downward cascade at nodes that already hold the value.
            If _isChecked <> value Then
                _isChecked = value
                OnPropertyChanged(NameOf(IsChecked))

                ' Each child runs this same setter, so it raises its own CheckedChanged and
                ' re-evaluates the ancestors again.
                If Children IsNot Nothing Then
                    For Each child In Children
                        child.IsChecked = value
                    Next
                End If

                AtualizaPais(Me)

                RaiseEvent CheckedChanged(Me)
            End If
        End Set
    End Property

    Private _isSelected As Boolean
    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(value As Boolean)
            If _isSelected <> value Then
                _isSelected = value
                OnPropertyChanged(NameOf(IsSelected))

                ' Se selecionou, desmarca todos os irmãos
                If value Then
                    UnselectAllSiblings(Me)
                End If
            End If
        End Set
    End Property

    Private _isExpanded As Boolean = True
    Public Property IsExpanded As Boolean
        Get
            Return _isExpanded
        End Get
        Set(value As Boolean)
            If _isExpanded <> value Then
                _isExpanded = value
                OnPropertyChanged(NameOf(IsExpanded))
            End If
        End Set
    End Property

    ''' <summary>
    ''' Despite the name, this clears selection on every node in the whole tree except current, not
    ''' only on its siblings.
    ''' </summary>
    Private Sub UnselectAllSiblings(current As TreeNodeWPF)
        ' Encontrar o nó raiz (árvore inteira)
        Dim root = GetRoot(current)

        ' Desmarcar recursivamente
        UnselectRecursive(root, current)
    End Sub

    Private Function GetRoot(node As TreeNodeWPF) As TreeNodeWPF
        While node.Parent IsNot Nothing
            node = node.Parent
        End While
        Return node
    End Function

    ''' <summary>
    ''' Setting a node to False never calls UnselectAllSiblings again, so the setter does not
    ''' recurse. Children is assumed non-null, because the constructor creates it.
    ''' </summary>
    Private Sub UnselectRecursive(node As TreeNodeWPF, exceptNode As TreeNodeWPF)
        If node IsNot exceptNode Then
            node.IsSelected = False
        End If
        For Each child In node.Children
            UnselectRecursive(child, exceptNode)
        Next
    End Sub

    Sub New(name As String, Optional id As String = "-")
        Me.Name = name
        Me.Id = id
        Children = New ObservableCollection(Of TreeNodeWPF)()
    End Sub


    ''' <summary>
    ''' A parent ends up checked when any child is checked, and unchecked only when none are. For
    ''' example, with three children and one checked, the parent becomes True. Writing the backing
    ''' field directly leaves the parent's other children untouched and raises no CheckedChanged for
    ''' it.
    ''' </summary>
    Private Sub AtualizaPais(node As TreeNodeWPF)
        Dim pai = node.Parent
        If pai IsNot Nothing Then
            Dim todosIrmaosMarcados = pai.Children.All(Function(c) c.IsChecked)
            Dim todosIrmaosDesmarcados = pai.Children.All(Function(c) Not c.IsChecked)

            If todosIrmaosMarcados Then
                pai._isChecked = True
            ElseIf todosIrmaosDesmarcados Then
                pai._isChecked = False
                'Flag de algum checkd
            Else
                pai._isChecked = True
            End If

            ' This is raised even when the parent's value did not change, so bindings always
            ' refresh.
            pai.OnPropertyChanged(NameOf(IsChecked))

            AtualizaPais(pai)
        End If
    End Sub

    ''' <summary>
    ''' True when at least one child exists, whatever the children's check state.
    ''' </summary>
    ReadOnly Property TemFilhosVisiveis As Boolean
        Get
            Return Children IsNot Nothing AndAlso Children.Count > 0
        End Get
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

End Class
