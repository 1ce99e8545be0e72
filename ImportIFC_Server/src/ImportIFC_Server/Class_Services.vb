Imports FireSharp

Namespace ImportIFC_Server
Public Class Class_Services

    ''' <summary>
    ''' Reads the Usuarios node keyed by this machine's hash and deserializes it into a user record;
    ''' there is no Try, so a failed read reaches the caller.
    ''' </summary>
    Public Function ColetarUsuario() As Class_DB.usuario_DB
        ' Firebase
        Dim path As String = $"Usuarios/{GetUniqueMachineID()}"
        ' Each method creates its own Class_Client, so no connection state is shared between
        ' calls.
        Dim clientFirebase As New Class_Client
        Dim retornoFirebase = clientFirebase.Cliente.Get(path)

        Dim LicencaUsuario As New Class_DB.usuario_DB
        LicencaUsuario = retornoFirebase.ResultAs(Of Class_DB.usuario_DB)()

        ColetarUsuario = LicencaUsuario
    End Function

    ''' <summary>
    ''' Creates a fresh Trial record and writes it over this machine's node; returns Nothing if any
    ''' step inside the Try fails, including reading the Inventor version.
    ''' </summary>
    Public Function RegistrarUsuario(versaoApp As String, InvApp As Inventor.Application) As Class_DB.usuario_DB

        Dim usuarioInventor As String = String.Empty

        ' A failure reading the login name is swallowed, so registration continues with an empty
        ' contact email.
        Try
            usuarioInventor = InvApp.LoginUserName
        Catch ex As Exception

        End Try

        Dim clientFirebase As New Class_Client
        Dim path As String = $"Usuarios/{GetUniqueMachineID()}"

        Try
            Dim dadosUsuario As New Class_DB.usuario_DB
            ' Trial expiry is install time plus 16 days, e.g. installed at noon on day 1 expires
            ' at noon on day 17.
            dadosUsuario.dataExpira = Now.AddDays(16)
            dadosUsuario.dataInstalacao = Now
            dadosUsuario.dataUltimoAcesso = Now
            dadosUsuario.emailContato = usuarioInventor
            dadosUsuario.ID = System.Guid.NewGuid().ToString()
            dadosUsuario.licencaAtiva = True
            dadosUsuario.usuarioMAquina = Environment.UserName
            dadosUsuario.dominio = Environment.UserDomainName
            dadosUsuario.numeroMAC = GetPhysicalMACAddress()
            dadosUsuario.versaoApp = versaoApp

            ' SoftwareVersion and its DisplayName are read through the COM interface declared in
            ' Application.vb.
            dadosUsuario.inventorApp = New Class_DB.inventorApp_DB With {.versao = InvApp.SoftwareVersion.DisplayName}
            dadosUsuario.tipoLicenca = Class_DB.TipoLicencaEnum.Trial
            dadosUsuario.licencaBloqueada = False


            ' Set replaces the entire node, so any earlier fields stored for this machine are
            ' discarded.
            clientFirebase.Cliente.Set(path, dadosUsuario)
            RegistrarUsuario = dadosUsuario

        Catch ex As Exception
            RegistrarUsuario = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Writes the caller's object as-is over this machine's node; True only means Set did not
    ''' throw.
    ''' </summary>
    Public Function AtualizarUsuario(LicencaUsuario As Class_DB.usuario_DB) As Boolean

        Dim clientFirebase As New Class_Client
        Dim path As String = $"Usuarios/{GetUniqueMachineID()}"

        Try
            clientFirebase.Cliente.Set(path, LicencaUsuario)
            AtualizarUsuario = True
        Catch ex As Exception
            AtualizarUsuario = False
        End Try

    End Function
    ''' <summary>
    ''' Builds a Registered record that takes its dates and active flag from the company, and its
    ''' ID, MAC, block flag and versions from the existing user record, then replaces the node.
    ''' </summary>
    Public Function AdicionarEmpresaUsuario(LicencaUsuario As Class_DB.usuario_DB, LicencaEmpresa As Class_DB.empresa_DB, EmailUsuario As String) As Boolean

        Dim clientFirebase As New Class_Client
        Dim path As String = $"Usuarios/{GetUniqueMachineID()}"
        Try
            Dim usuario As New Class_DB.usuario_DB With {
                .dataExpira = LicencaEmpresa.dataExpira,
                .dataInstalacao = LicencaEmpresa.dataInstalacao,
                .dataUltimoAcesso = Now,
                .dominio = Environment.UserDomainName,
                .emailContato = EmailUsuario,
                .NomeEmpresa = LicencaEmpresa.nome,
                .ID = LicencaUsuario.ID,
                .licencaAtiva = LicencaEmpresa.licencaAtiva,
                .licencaBloqueada = LicencaUsuario.licencaBloqueada,
                .numeroMAC = LicencaUsuario.numeroMAC,
                .tipoLicenca = Class_DB.TipoLicencaEnum.Registered,
                .usuarioMAquina = LicencaUsuario.usuarioMAquina,
                .versaoApp = LicencaUsuario.versaoApp,
                .inventorApp = LicencaUsuario.inventorApp
            }
            clientFirebase.Cliente.Set(path, usuario)

            AdicionarEmpresaUsuario = True

        Catch ex As Exception
            AdicionarEmpresaUsuario = False
        End Try

    End Function

    ''' <summary>
    ''' Reads the whole Empresas node and deserializes it as a list; there is no Try, so failures
    ''' reach the caller.
    ''' </summary>
    Public Function ListarEmpresas() As List(Of Class_DB.empresa_DB)

        ' Firebase
        Dim path As String = "Empresas"
        Dim clientFirebase As New Class_Client
        Dim retornoFirebase = clientFirebase.Cliente.Get(path)

        Dim licencas As New List(Of Class_DB.empresa_DB)
        licencas = retornoFirebase.ResultAs(Of List(Of Class_DB.empresa_DB))()

        ListarEmpresas = licencas

    End Function

    ''' <summary>
    ''' Returns Nothing both when the company node is absent and when any error occurs, so callers
    ''' cannot tell these cases apart.
    ''' </summary>
    Public Function ColetarEmpresa(nomeEmpresa As String) As Class_DB.empresa_DB
        Dim path As String = $"Empresas/{nomeEmpresa}"
        Dim clientFirebase As New Class_Client

        Try
            Dim retornoFirebase = clientFirebase.Cliente.Get(path)

            ' The Firebase REST API returns the literal text null for a path that holds no data.
            If retornoFirebase.Body Is Nothing OrElse retornoFirebase.Body = "null" Then
                Return Nothing
            End If

            Dim empresa = retornoFirebase.ResultAs(Of Class_DB.empresa_DB)()

            'Garante que a propriedade nunca será null
            If empresa.usuariosAtivos Is Nothing Then
                empresa.usuariosAtivos = New Dictionary(Of String, Boolean)()
            End If

            Return empresa
        Catch ex As Exception

            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The company name becomes the key, so registering a name that already exists overwrites that
    ''' company's node.
    ''' </summary>
    Public Function RegistrarEmpresa(nomeEmpresa As Class_DB.empresa_DB) As Boolean
        Dim clientFirebase As New Class_Client
        Dim path As String = $"Empresas/{nomeEmpresa.nome}"

        Try
            clientFirebase.Cliente.Set(path, nomeEmpresa)
            RegistrarEmpresa = True
        Catch ex As Exception
            RegistrarEmpresa = False
        End Try
    End Function

    ''' <summary>
    ''' Update merges only the properties serialized from the wrapper into the company node, leaving
    ''' its other fields untouched.
    ''' </summary>
    Public Function AtualizarLicencasAtivas(Empresa As String, valor As Integer) As Boolean
        Dim clientFirebase As New Class_Client
        Dim path As String = $"Empresas/{Empresa}"

        Try
            Dim AtualizarLicenca As New Class_AtualizarLicenca(Of Integer)(valor)
            clientFirebase.Cliente.Update(path, AtualizarLicenca)

            AtualizarLicencasAtivas = True
        Catch ex As Exception
            AtualizarLicencasAtivas = False
        End Try
    End Function
    ''' <summary>
    ''' Counts the keys under usuariosAtivos whatever each key's Boolean value is; a missing node,
    ''' an empty body or any error gives 0.
    ''' </summary>
    Public Function ObterTotalAtivos(Empresa As String) As Integer
        Dim clientFirebase As New Class_Client
        Dim path As String = $"Empresas/{Empresa}/usuariosAtivos"

        Try
            Dim retornoFirebase = clientFirebase.Cliente.Get(path)
            Dim json = retornoFirebase.Body

            If String.IsNullOrEmpty(json) OrElse json = "null" Then
                Return 0
            End If

            'Deserializa o JSON retornado
            Dim ativos As Dictionary(Of String, Boolean) =
            Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Boolean))(json)

            Return ativos.Count
        Catch ex As Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Reads the current active keys, refuses when their count has reached the purchased total,
    ''' then adds the normalized email with Update so the other keys remain.
    ''' </summary>
    Public Function AdicionarLicenca(Empresa As String, email As String, totalLicencasCompradas As Integer) As Boolean
        Dim clientFirebase As New Class_Client
        Dim path As String = $"Empresas/{Empresa}/usuariosAtivos"

        Try
            Dim retornoFirebase = clientFirebase.Cliente.Get(path)
            Dim json = retornoFirebase.Body

            Dim ativos As Dictionary(Of String, Boolean)

            If String.IsNullOrEmpty(json) OrElse json = "null" Then
                ativos = New Dictionary(Of String, Boolean)()
            Else
                ativos = Newtonsoft.Json.JsonConvert.DeserializeObject(Of Dictionary(Of String, Boolean))(json)
            End If

            'Limite de licenças
            If ativos.Count >= totalLicencasCompradas Then
                Return False
            End If

            Dim userKey As String = NormalizarEmail(email)

            'Só envia se não existir
            If Not ativos.ContainsKey(userKey) Then

                Dim dadosUsuario As New Dictionary(Of String, Object) From {
                    {userKey, True}
                }

                ' Update on the parent path merges this single key instead of replacing the whole
                ' dictionary.
                clientFirebase.Cliente.Update(path, dadosUsuario)
            End If


            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes only this email's key; it must use the same normalization as AdicionarLicenca or the
    ''' path will not match the stored key.
    ''' </summary>
    Public Function RemoverLicenca(Empresa As String, email As String) As Boolean
        Dim clientFirebase As New Class_Client
        Dim userID As String = NormalizarEmail(email)
        Dim path As String = $"Empresas/{Empresa}/usuariosAtivos/{userID}"

        Try
            clientFirebase.Cliente.Delete(path)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function NormalizarEmail(email As String) As String
        Return email.Replace(".", "_")
    End Function

    ''' <summary>
    ''' Overwrites the Info node with a record whose only set value is the version 1.0.0.
    ''' </summary>
    Public Sub RegistrarVersaoApp()
        Dim clientFirebase As New Class_Client
        Dim path As String = "Info"

        Dim dadosApp As New Class_DB With {
        .versao = "1.0.0"  '🔹 versão inicial padrão
    }

        clientFirebase.Cliente.Set(path, dadosApp)
    End Sub

    ''' <summary>
    ''' Reads Info and returns its versao field; there is no Try, so errors reach the caller.
    ''' </summary>
    Public Function ColetarVersaoApp() As String
        ' Firebase
        Dim path As String = "Info"
        Dim clientFirebase As New Class_Client
        Dim retornoFirebase = clientFirebase.Cliente.Get(path)

        Dim versao As New Class_DB
        versao = retornoFirebase.ResultAs(Of Class_DB)()

        ColetarVersaoApp = versao.versao

    End Function

    ''' <summary>
    ''' Builds the key used in every Usuarios path, so replacing a disk or motherboard, or renaming
    ''' the computer, points this machine at a different node.
    ''' </summary>
    Private Function GetUniqueMachineID() As String
        ' Coleta informações de hardware de diferentes componentes
        Dim cpuId As String = GetHardwareInfo("Win32_Processor", "ProcessorId")
        Dim motherboardId As String = GetHardwareInfo("Win32_BaseBoard", "SerialNumber")
        Dim hddId As String = GetHardwareInfo("Win32_DiskDrive", "SerialNumber")
        Dim uuid As String = GetHardwareInfo("Win32_ComputerSystemProduct", "UUID")
        Dim osSerial As String = GetHardwareInfo("Win32_OperatingSystem", "SerialNumber")
        Dim computerName As String = Environment.MachineName

        ' Combina os dados coletados com o nome da máquina e cria um hash único
        Dim combinedString As String = cpuId & motherboardId & hddId & uuid & osSerial & computerName
        Return ComputeSHA256(combinedString)
    End Function

    ''' <summary>
    ''' Returns the 32-byte digest as 64 uppercase hexadecimal characters, after the dashes that
    ''' BitConverter inserts are removed.
    ''' </summary>
    Private Function ComputeSHA256(input As String) As String
        Using sha256 As Security.Cryptography.SHA256 = Security.Cryptography.SHA256.Create()
            Dim inputBytes() As Byte = Text.Encoding.UTF8.GetBytes(input)
            Dim hashBytes() As Byte = sha256.ComputeHash(inputBytes)
            Return BitConverter.ToString(hashBytes).Replace("-", "").ToUpper()
        End Using
    End Function

    ''' <summary>
    ''' Returns the property of the first instance only, such as the first disk; query failures give
    ''' UNKNOWN, while a first instance whose property is null gives Nothing.
    ''' </summary>
    Private Function GetHardwareInfo(wmiClass As String, wmiProperty As String) As String
        Try
            Dim searcher As New Management.ManagementObjectSearcher("SELECT " & wmiProperty & " FROM " & wmiClass)
            For Each obj As Management.ManagementObject In searcher.Get()
                Return obj(wmiProperty)?.ToString()
            Next
        Catch ex As Exception
        End Try
        Return "UNKNOWN"
    End Function

    ''' <summary>
    ''' Takes the MAC of the first IP-enabled adapter in WMI's enumeration order; unlike
    ''' GetHardwareInfo, query errors here are not caught.
    ''' </summary>
    Private Function GetPhysicalMACAddress() As String
        Dim query As String = "SELECT * FROM Win32_NetworkAdapterConfiguration WHERE IPEnabled = TRUE"
        Dim searcher As New Management.ManagementObjectSearcher(query)

        For Each obj As Management.ManagementObject In searcher.Get()
            Dim MACAddress As String = obj("MACAddress")?.ToString()
            If MACAddress IsNot Nothing Then
                Return MACAddress
            End If
        Next
        Return "UNKNOWN" ' Retorna "UNKNOWN" caso não encontre o MAC address
    End Function

End Class
End Namespace
