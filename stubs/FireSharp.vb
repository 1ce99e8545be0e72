' Stand-in for the FireSharp package (Firebase REST client), which no registry serves here.
' It does the real work: REST over HTTP against <BasePath>/<path>.json, bodies in JSON.
Imports System.IO
Imports System.Net
Imports Newtonsoft.Json

Namespace FireSharp.Config
    ''' <summary>
    ''' Only BasePath and AuthSecret exist here; the library's FirebaseConfig also has a request
    ''' timeout and a serializer, so such keys in LicencaDB.json are dropped by this stub's
    ''' deserialization.
    ''' </summary>
    Public Class FirebaseConfig
        Public Property BasePath As String
        Public Property AuthSecret As String
    End Class
End Namespace

Namespace FireSharp.Exceptions
    Public Class FirebaseException
        Inherits Exception
        Public Sub New(statusCode As HttpStatusCode, body As String)
            MyBase.New($"Request responded with status code={statusCode}, response={body}")
        End Sub
    End Class
End Namespace

Namespace FireSharp.Response
    Public Class FirebaseResponse
        Public Property Body As String
        Public Property StatusCode As HttpStatusCode

        Public Function ResultAs(Of T)() As T
            Return JsonConvert.DeserializeObject(Of T)(Body)
        End Function
    End Class

    Public Class SetResponse
        Inherits FirebaseResponse
    End Class
End Namespace

Namespace FireSharp.Interfaces
    Public Interface IFirebaseClient
        Function [Get](path As String) As Response.FirebaseResponse
        Function [Set](Of T)(path As String, data As T) As Response.SetResponse
        Function Update(Of T)(path As String, data As T) As Response.FirebaseResponse
        Function Delete(path As String) As Response.FirebaseResponse
    End Interface
End Namespace

Namespace FireSharp
    Public Class FirebaseClient
        Implements Interfaces.IFirebaseClient

        Private ReadOnly config As Config.FirebaseConfig

        Public Sub New(config As Config.FirebaseConfig)
            Me.config = config
        End Sub

        Public Function [Get](path As String) As Response.FirebaseResponse Implements Interfaces.IFirebaseClient.Get
            Return Enviar(Of Response.FirebaseResponse)("GET", path, Nothing)
        End Function

        Public Function [Set](Of T)(path As String, data As T) As Response.SetResponse Implements Interfaces.IFirebaseClient.Set
            Return Enviar(Of Response.SetResponse)("PUT", path, JsonConvert.SerializeObject(data))
        End Function

        Public Function Update(Of T)(path As String, data As T) As Response.FirebaseResponse Implements Interfaces.IFirebaseClient.Update
            Return Enviar(Of Response.FirebaseResponse)("PATCH", path, JsonConvert.SerializeObject(data))
        End Function

        Public Function Delete(path As String) As Response.FirebaseResponse Implements Interfaces.IFirebaseClient.Delete
            Return Enviar(Of Response.FirebaseResponse)("DELETE", path, Nothing)
        End Function

        Private Function Enviar(Of TResposta As {Response.FirebaseResponse, New})(metodo As String, path As String, json As String) As TResposta
            Dim url = $"{config.BasePath.TrimEnd("/"c)}/{path.Trim("/"c)}.json"
            If Not String.IsNullOrEmpty(config.AuthSecret) Then url &= "?auth=" & Uri.EscapeDataString(config.AuthSecret)
            Dim pedido = CType(WebRequest.Create(url), HttpWebRequest)
            pedido.Method = metodo
            If json IsNot Nothing Then
                pedido.ContentType = "application/json"
                Using escritor As New StreamWriter(pedido.GetRequestStream())
                    escritor.Write(json)
                End Using
            End If
            Dim resposta As HttpWebResponse
            Try
                resposta = CType(pedido.GetResponse(), HttpWebResponse)
            Catch ex As WebException When ex.Response IsNot Nothing
                resposta = CType(ex.Response, HttpWebResponse)
            End Try
            Using resposta
                Dim corpo = New StreamReader(resposta.GetResponseStream()).ReadToEnd()
                If CInt(resposta.StatusCode) < 200 OrElse CInt(resposta.StatusCode) > 299 Then
                    Throw New Exceptions.FirebaseException(resposta.StatusCode, corpo)
                End If
                Return New TResposta With {.Body = corpo, .StatusCode = resposta.StatusCode}
            End Using
        End Function
    End Class
End Namespace
