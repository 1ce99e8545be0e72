Imports Xunit

Public Class TestesGeral
    <Fact>
    Public Sub FiltrarTriangulos_TiraDegeneradosERepetidos()
        Dim r = ImportIFC.Geral.FiltrarTriangulos(New List(Of Integer) From {0, 1, 2, 2, 0, 1, 3, 3, 4, 1, 3, 2})
        Assert.Equal({0, 1, 2, 1, 3, 2}, r)
    End Sub
End Class
