''' <summary>
''' Shows progress to callers that push updates while they work. Both progress values are clamped to
''' 0–100. Application.DoEvents lets the form repaint and handle the cancel click during long work.
''' A numeric sub-progress string is converted, rounded and clamped, so "123.6" shows "100%". Cancel
''' only sets the public Cancelado flag and closes the form, so callers must poll that flag to stop.
''' </summary>
Public Class FormProgresso
    Public Cancelado As Boolean = False

    Public Sub AtualizarProgresso(valor As Integer, texto As String)
        ProgressBar1.Value = Math.Min(100, Math.Max(0, valor))
        LabelStatus.Text = texto
        Application.DoEvents()
    End Sub

    Public Sub AtualizarSubProgresso(valor As String, Optional isText As Boolean = False)
        If isText Then
            lblSubProgress.Visible = True
            txtSubProgress.Visible = True
            txtSubProgress.Text = valor
        Else
            lblSubProgress.Visible = True
            txtSubProgress.Visible = True
            txtSubProgress.Text = $"{Math.Min(100, Math.Max(0, Math.Round(Convert.ToDouble(valor), 0)))}%"
        End If
        Application.DoEvents()
    End Sub

    Private Sub btnCancelar_Click(sender As Object, e As EventArgs) Handles btnCancelar.Click
        Cancelado = True
        btnCancelar.Enabled = False
        LabelStatus.Text = "Canceling, please wait..."
        Me.Close()
    End Sub
End Class
