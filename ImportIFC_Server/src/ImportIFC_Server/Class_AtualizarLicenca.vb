Namespace ImportIFC_Server
''' <summary>
''' Body of the update that writes only the active licence count of a company record.
''' </summary>
Public Class Class_AtualizarLicenca(Of T)

    Public Property licencasAtivas As T

    Public Sub New(valor As T)
        licencasAtivas = valor
    End Sub

End Class
End Namespace
