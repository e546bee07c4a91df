Imports System.ServiceModel.Activation
Imports System.Web.Routing
Imports MongoDB.Driver

Namespace ASP
''' <summary>
''' Registers the REST service routes at application start and then seeds MongoDB with the counters,
''' an administrator account and the default modules. inicioDB runs once from Application_Start,
''' after routing is set up. Each seeding step looks a document up first and inserts it only when it
''' is absent, so a restart does not duplicate data. On every request, Application_BeginRequest
''' takes a session id or forms ticket sent in the form or query string and passes it to
''' UpdateCookie, which places it in the request cookies so later stages can read it.
''' </summary>
Public Class global_asax
    Inherits System.Web.HttpApplication

    Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        ' Each ServiceRoute maps a URL prefix to a service class hosted by WebServiceHostFactory.
        ' Route names must be unique within RouteTable, or Add throws.
        RouteTable.Routes.Add("svcADM", New ServiceRoute("ADM", New WebServiceHostFactory(), GetType(svcADM)))
        RouteTable.Routes.Add("svcADMUsuarios", New ServiceRoute("ADM_Usuarios", New WebServiceHostFactory(), GetType(svcADMUsuarios)))
        RouteTable.Routes.Add("svcADMParceiros", New ServiceRoute("ADM_Parceiros", New WebServiceHostFactory(), GetType(svcADMParceiros)))
        RouteTable.Routes.Add("svcADMBlog", New ServiceRoute("ADM_Blog", New WebServiceHostFactory(), GetType(svcADMBlog)))

        RouteTable.Routes.Add("svcParceiros", New ServiceRoute("svcParceiros", New WebServiceHostFactory(), GetType(svcParceiros)))
        RouteTable.Routes.Add("svcBlog", New ServiceRoute("svcBlog", New WebServiceHostFactory(), GetType(svcBlog)))
        RouteTable.Routes.Add("svcContato", New ServiceRoute("svcContato", New WebServiceHostFactory(), GetType(svcContato)))

        ' Seeding runs after the routes are registered, and any exception raised in it propagates
        ' out of Application_Start.
        inicioDB()
    End Sub

    Public Sub inicioDB()

        'definições iniciais banco de dados
        Dim dbCFG As New List(Of String) From {"IDUsuario", "IDModulo", "IDParceiro", "IDBlog"}

        'iniciar a tabela counters, com os respectivos auto incrementos
        Dim countersMongoDB = MongoCTX.ConexaoMongoDB().GetCollection(Of DB.counters)("counters")
        ' A counter document with seq 0 is created only for a missing key, so existing sequences
        ' keep their current values.
        For Each inc In dbCFG
            Dim query = Builders.Query.EQ("_id", inc)
            Dim aincTest = countersMongoDB.FindOne(query)
            If aincTest Is Nothing Then
                countersMongoDB.Insert(New DB.counters With {.Id = inc, .seq = 0})
            End If
        Next
        countersMongoDB = Nothing

        'iniciar com um usuário administrador
        Dim users = MongoCTX.ConexaoMongoDB().GetCollection(Of DB.Usuario)("tbUsuarios")
        Dim queryUser = Builders.Query.EQ("Email", "admin@empresa.example")
        Dim userTest = users.FindOne(queryUser)
        ' MongoF.AutoIncremento("IDUsuario") depends on the counters seeded above, so this block
        ' must stay after that loop.
        If userTest Is Nothing Then
            userTest = New DB.Usuario With {.Id = MongoF.AutoIncremento("IDUsuario"), .Nome = "Administrador", .Email = "admin@empresa.example", .Senha = DefaultModule.CRIPTO.Cifrar("SENHA_ADMIN_PLACEHOLDER"), .Status = True, .DHC = DateTime.Now.ToString("o"), .Nivel = 511}
            users.Insert(userTest)
        Else
            Dim senhaAdm = "SENHA_ADMIN_PLACEHOLDER"
            If senhaAdm Is Nothing Then senhaAdm = "SENHA_ADMIN_PLACEHOLDER"
            ' An existing admin is rewritten only when it is disabled or when its stored cipher
            ' differs from the cipher of the configured password. Save then restores the password,
            ' level 511 and active status together.
            If Not userTest.Status OrElse (Not senhaAdm Is Nothing AndAlso DefaultModule.CRIPTO.Cifrar(senhaAdm) <> userTest.Senha) Then
                userTest.Senha = DefaultModule.CRIPTO.Cifrar(senhaAdm)
                ' Level 511 sets the nine low bits, so it includes every module ValorNivel flag
                ' below (1, 2, 4 and 8).
                userTest.Nivel = 511
                userTest.Status = True
                users.Save(userTest)
            End If
        End If
        users = Nothing

        'iniciar os módulos padrões do sistema.
        Dim modulos As New List(Of DB.Modulo)
        ' ValorNivel values are powers of two, so each module takes its own bit of a user's Nivel.
        ' AutoIncremento is called while each entry is built, before the existence check, so an Id
        ' is requested even for modules that are already stored.
        modulos.Add(New DB.Modulo With {.Id = MongoF.AutoIncremento("IDModulo"), .Modulo = "Usuários", .Status = True, .URL = "~/adm/usuarios/default.aspx", .ValorNivel = 1})
        modulos.Add(New DB.Modulo With {.Id = MongoF.AutoIncremento("IDModulo"), .Modulo = "Parceiros", .Status = True, .URL = "~/adm/parceiros/default.aspx", .ValorNivel = 2})
        modulos.Add(New DB.Modulo With {.Id = MongoF.AutoIncremento("IDModulo"), .Modulo = "Blog", .Status = True, .URL = "~/adm/blog/default.aspx", .ValorNivel = 4})
        modulos.Add(New DB.Modulo With {.Id = MongoF.AutoIncremento("IDModulo"), .Modulo = "SMTP", .Status = True, .URL = "~/adm/smtp/default.aspx", .ValorNivel = 8})

        Dim moduleMongo = MongoCTX.ConexaoMongoDB().GetCollection(Of DB.Modulo)("tbModulos")
        For Each item In modulos
            ' Modules are matched by name, not by Id, so renaming an entry here inserts a new
            ' document next to the old one.
            Dim queryM = Builders.Query.EQ("Modulo", item.Modulo)
            Dim moduloTest = moduleMongo.FindOne(queryM)
            If moduloTest Is Nothing Then moduleMongo.Insert(item)
        Next
        moduleMongo = Nothing

    End Sub

    Sub Application_End(ByVal sender As Object, ByVal e As EventArgs)

    End Sub

    Sub Application_Error(ByVal sender As Object, ByVal e As EventArgs)

    End Sub

    Sub Session_Start(ByVal sender As Object, ByVal e As EventArgs)

    End Sub

    Sub Session_End(ByVal sender As Object, ByVal e As EventArgs)

    End Sub

    'bug do FLash, Macromedia
    'http://forums.asp.net/t/1253872.aspx/1
    Protected Sub Application_BeginRequest(ByVal sender As Object, ByVal e As EventArgs)
        ' Any exception while reading the request is swallowed so that it never aborts the
        ' request. The auth block below runs whether or not this one fails.
        Try
            Dim SessionParamName = "ASPSESSID"
            Dim SessionCookieName = "ASP.NET_SessionId"

            ' When both the form and the query string carry the parameter, the form value is used.
            If System.Web.HttpContext.Current.Request.Form(SessionParamName) IsNot Nothing Then
                UpdateCookie(SessionCookieName, System.Web.HttpContext.Current.Request.Form(SessionParamName))
            ElseIf System.Web.HttpContext.Current.Request.QueryString(SessionParamName) IsNot Nothing Then
                UpdateCookie(SessionCookieName, System.Web.HttpContext.Current.Request.QueryString(SessionParamName))
            End If
        Catch
        End Try

        Try
            Dim SessionParamName = "AUTHID"
            Dim SessionCookieName = System.Web.Security.FormsAuthentication.FormsCookieName

            If System.Web.HttpContext.Current.Request.Form(SessionParamName) IsNot Nothing Then
                UpdateCookie(SessionCookieName, System.Web.HttpContext.Current.Request.Form(SessionParamName))
            ElseIf System.Web.HttpContext.Current.Request.QueryString(SessionParamName) IsNot Nothing Then
                UpdateCookie(SessionCookieName, System.Web.HttpContext.Current.Request.QueryString(SessionParamName))
            End If
        Catch
        End Try
    End Sub

    Private Sub UpdateCookie(ByVal cookie_name As String, ByVal cookie_value As String)
        Dim current_cookie As System.Web.HttpCookie = System.Web.HttpContext.Current.Request.Cookies.[Get](cookie_name)
        ' A cookie the browser already sent always wins, so the passed value applies only when no
        ' cookie of that name exists.
        If current_cookie IsNot Nothing Then Return
        current_cookie = New System.Web.HttpCookie(cookie_name)
        current_cookie.Value = cookie_value
        ' Writes into the incoming request's cookies, so session state and forms authentication
        ' later in this request read the value as if the browser had sent it.
        System.Web.HttpContext.Current.Request.Cookies.[Set](current_cookie)
    End Sub

End Class
End Namespace
