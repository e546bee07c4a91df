Namespace DB
Public Class counters
    ''' <summary>
    ''' Id is matched against the document's _id and names the sequence; seq holds the last number
    ''' handed out for it.
    ''' </summary>
    Public Id As String, seq As Integer
End Class
Public Class Usuario
    Public Id, Nivel As Integer, Nome, Email, Senha, DHC As String, Status As Boolean
End Class
Public Class Modulo
    Public Id, ValorNivel As Integer, Modulo, URL As String, Status As Boolean
End Class
Public Class Parceiro
    Public Id As Integer, Nome, URL As String
End Class
Public Class Blog
    Public Id As Integer, Titulo, Texto, DHC As String
End Class
End Namespace

Module MongoCTX
    Function ConexaoMongoDB() As MongoDatabase
        Dim url As New MongoUrl(ConfigurationManager.AppSettings("MongoDB"))
        ' Opens a new client on every call, using the database named in the URL from the MongoDB
        ' app setting.
        Return New MongoClient(url).GetServer().GetDatabase(url.DatabaseName)
    End Function
End Module

Module MongoF
    Function AutoIncremento(ByVal nome As String) As Integer
        ' Increments seq by 1 on the counter whose _id is nome and returns the updated value, as
        ' the last argument asks for the document after the change: seq 1 becomes 2, and 2 is
        ' returned.
        Return MongoCTX.ConexaoMongoDB().GetCollection(Of DB.counters)("counters").FindAndModify(Builders.Query.EQ("_id", nome), Nothing, Builders.Update.Inc("seq", 1), True).ModifiedDocument("seq")
    End Function
End Module

Module DefaultModule
    Class CRIPTO
        Shared Function Cifrar(ByVal texto As String) As String
            ' Unsalted SHA-256 of the UTF-8 bytes, Base64-encoded, so equal inputs always give
            ' equal output; Login depends on that to compare passwords.
            Return Convert.ToBase64String(Security.Cryptography.SHA256.Create().ComputeHash(Text.Encoding.UTF8.GetBytes(texto)))
        End Function
    End Class
End Module

<ServiceContract>
Public Class svcADM
    <OperationContract>
    Function Login(ByVal usuario As DB.Usuario) As List(Of DB.Modulo)
        Dim userTest = MongoCTX.ConexaoMongoDB().GetCollection(Of DB.Usuario)("tbUsuarios").FindOne(Builders.Query.EQ("Email", usuario.Email))
        If userTest Is Nothing OrElse Not userTest.Status OrElse userTest.Senha <> DefaultModule.CRIPTO.Cifrar(usuario.Senha) Then Return Nothing
        ' Nivel and ValorNivel act as bit masks, so an active module is listed when they share a
        ' bit: Nivel 2 with ValorNivel 3 passes (2 And 3 = 2), but ValorNivel 4 does not.
        Return MongoCTX.ConexaoMongoDB().GetCollection(Of DB.Modulo)("tbModulos").FindAll().Where(Function(m) m.Status AndAlso (m.ValorNivel And userTest.Nivel) <> 0).ToList()
    End Function
End Class

<ServiceContract>
Public Class svcADMUsuarios
    <OperationContract>
    Function Salvar(ByVal usuario As DB.Usuario) As DB.Usuario
        ' Id 0 marks a new user, and only then do both statements after Then run, taking the next
        ' IDUsuario number and an ISO 8601 creation stamp; existing users keep the DHC they send.
        If usuario.Id = 0 Then usuario.Id = MongoF.AutoIncremento("IDUsuario") : usuario.DHC = DateTime.Now.ToString("o")
        ' The password is hashed on every save, so callers must send it in plain text even when
        ' updating; a stored hash sent back would be hashed again.
        usuario.Senha = DefaultModule.CRIPTO.Cifrar(usuario.Senha)
        MongoCTX.ConexaoMongoDB().GetCollection(Of DB.Usuario)("tbUsuarios").Save(usuario)
        Return usuario
    End Function
End Class

<ServiceContract>
Public Class svcADMParceiros
    <OperationContract>
    Function Salvar(ByVal parceiro As DB.Parceiro) As DB.Parceiro
        If parceiro.Id = 0 Then parceiro.Id = MongoF.AutoIncremento("IDParceiro")
        MongoCTX.ConexaoMongoDB().GetCollection(Of DB.Parceiro)("tbParceiros").Save(parceiro)
        Return parceiro
    End Function
End Class

<ServiceContract>
Public Class svcADMBlog
    <OperationContract>
    Function Salvar(ByVal blog As DB.Blog) As DB.Blog
        If blog.Id = 0 Then blog.Id = MongoF.AutoIncremento("IDBlog") : blog.DHC = DateTime.Now.ToString("o")
        MongoCTX.ConexaoMongoDB().GetCollection(Of DB.Blog)("tbBlog").Save(blog)
        Return blog
    End Function
End Class

<ServiceContract>
Public Class svcParceiros
    <OperationContract, WebGet>
    Function Listar() As List(Of DB.Parceiro)
        Return MongoCTX.ConexaoMongoDB().GetCollection(Of DB.Parceiro)("tbParceiros").FindAll().ToList()
    End Function
End Class

<ServiceContract>
Public Class svcBlog
    <OperationContract, WebGet>
    Function Listar() As List(Of DB.Blog)
        Return MongoCTX.ConexaoMongoDB().GetCollection(Of DB.Blog)("tbBlog").FindAll().ToList()
    End Function
End Class

Public Class Contato
    Public Nome, Email, Mensagem As String
End Class

<ServiceContract>
Public Class svcContato
    <OperationContract>
    Function Enviar(ByVal contato As Contato) As Boolean
        ' Mails from the sender's own address to the one in the Contato setting; any send failure
        ' throws, so the method never returns False.
        Call New Net.Mail.SmtpClient().Send(contato.Email, ConfigurationManager.AppSettings("Contato"), "Contato de " & contato.Nome, contato.Mensagem)
        Return True
    End Function
End Class
