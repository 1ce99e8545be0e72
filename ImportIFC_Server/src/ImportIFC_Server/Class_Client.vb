Imports FireSharp
Imports FireSharp.Config
Imports FireSharp.Interfaces

Namespace ImportIFC_Server
''' <summary>
''' Firebase client of the licence database. Base path and secret come from LicencaDB.json, the
''' library's setting, beside the library.
''' </summary>
Public Class Class_Client

    Public Cliente As IFirebaseClient

    Public Sub New()
        Dim arquivo = IO.Path.Combine(IO.Path.GetDirectoryName(New Uri(GetType(Class_Client).Assembly.CodeBase).LocalPath), "LicencaDB.json")
        Dim config = Newtonsoft.Json.JsonConvert.DeserializeObject(Of FirebaseConfig)(IO.File.ReadAllText(arquivo))
        Cliente = New FirebaseClient(config)
    End Sub

End Class
End Namespace
