' Wraps a WPF window that opens centred, sizes to its content and cannot be resized.
Imports System.Windows

Public Class ClassWindow

    Public Win As Window
    Public Sub New()
        ' The title is built once, from the active Inventor document's display name, and is not
        ' refreshed afterwards.
        Win = New Window With {
            .Title = $"Import IFC - Version: {ModuloFuncoes.VersaoApp} - [{CType(g_inventorApplication.ActiveDocument, Inventor.Document).DisplayName}]",
             .WindowStartupLocation = WindowStartupLocation.CenterScreen,
            .SizeToContent = SizeToContent.WidthAndHeight,
            .ResizeMode = ResizeMode.NoResize
            }
    End Sub
End Class
