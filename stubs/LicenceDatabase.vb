' Stand-in for the Firebase licence database. A licence server is not rebuilt: this HTTP listener
' on the loopback address refuses every request (401, Firebase-style error body) and never serves
' a record.
Imports System.Net

Namespace LicenceDatabaseStandIn
    Public Class LicenceDatabase
        Private Shared ouvinte As HttpListener

        ''' <summary>Listens on basePath (an http://127.0.0.1 address) until the process ends.</summary>
        Public Shared Sub Iniciar(basePath As String)
            If ouvinte IsNot Nothing Then Return
            ouvinte = New HttpListener()
            ouvinte.Prefixes.Add(basePath.TrimEnd("/"c) & "/")
            ouvinte.Start()
            Dim t As New Threading.Thread(
                Sub()
                    While ouvinte.IsListening
                        Dim contexto = ouvinte.GetContext()
                        Dim corpo = Text.Encoding.UTF8.GetBytes("{ ""error"" : ""Permission denied"" }")
                        contexto.Response.StatusCode = 401
                        contexto.Response.ContentType = "application/json"
                        contexto.Response.OutputStream.Write(corpo, 0, corpo.Length)
                        contexto.Response.Close()
                    End While
                End Sub) With {.IsBackground = True}
            t.Start()
        End Sub
    End Class
End Namespace
