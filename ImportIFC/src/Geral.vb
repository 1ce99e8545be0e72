Imports System.Diagnostics.CodeAnalysis
Imports System.Windows
Imports System.Windows.Media.Media3D
Imports ImportIFC.HelixToolkitScene
Imports ImportIFC_Server.Class_Geral_Library

Module Geral
    ''' <summary>
    ''' Expects indices as consecutive triples; a count that is not a multiple of 3 makes indices(i
    ''' + 1) or indices(i + 2) throw. Empty input returns an empty list.
    ''' </summary>
    Function FiltrarTriangulos(indices As List(Of Integer)) As List(Of Integer)
        Dim indicesFiltrados As New List(Of Integer)
        Dim conjuntoTriangulos As New HashSet(Of String)

        For i As Integer = 0 To indices.Count - 1 Step 3
            Dim i1 As Integer = indices(i)
            Dim i2 As Integer = indices(i + 1)
            Dim i3 As Integer = indices(i + 2)

            ' Verifica se o triângulo é válido (sem índices repetidos)
            If i1 <> i2 AndAlso i2 <> i3 AndAlso i1 <> i3 Then
                ' Ordena os índices para identificar triângulos duplicados
                Dim indicesOrdenados = New Integer() {i1, i2, i3}
                ' Sorting makes the key ignore vertex order and winding, so {2,0,1} and {0,2,1}
                ' both become "0_1_2".
                Array.Sort(indicesOrdenados)

                Dim triangulo As String = $"{indicesOrdenados(0)}_{indicesOrdenados(1)}_{indicesOrdenados(2)}"

                ' Adiciona apenas se o triângulo não estiver no conjunto
                If Not conjuntoTriangulos.Contains(triangulo) Then
                    conjuntoTriangulos.Add(triangulo)
                    ' Keeps the first occurrence with its original vertex order.
                    indicesFiltrados.AddRange({i1, i2, i3})
                End If
            End If
        Next

        Return indicesFiltrados
    End Function
End Module
