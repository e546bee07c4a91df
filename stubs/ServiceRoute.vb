' Stand-in for ServiceRoute, which Mono lacks: hands the prefix's requests to Mono's own WCF handler.
Imports System.Web

Namespace System.ServiceModel.Activation
Public Class ServiceRoute
    Inherits Routing.Route
    Implements Routing.IRouteHandler

    ReadOnly handler As IHttpHandler

    Sub New(ByVal prefixo As String, ByVal fabrica As ServiceHostFactoryBase, ByVal tipo As Type)
        MyBase.New(prefixo & "/{*operacao}", Nothing)
        RouteHandler = Me
        Dim wcf = GetType(ServiceHost).Assembly, svc = "System.ServiceModel.Channels.SvcHttpHandler"
        Activator.CreateInstance(wcf.GetType(svc & "Factory"), True)
        ' Ignores the fabrica argument and always hosts through Fabrica; the real ServiceRoute
        ' uses the factory it is given.
        handler = Activator.CreateInstance(wcf.GetType(svc), tipo, GetType(Fabrica), "/" & prefixo)
    End Sub

    Function GetHttpHandler(ByVal contexto As Routing.RequestContext) As IHttpHandler Implements Routing.IRouteHandler.GetHttpHandler
        Return handler
    End Function

    Class Fabrica
        Inherits WebServiceHostFactory

        Overrides Function CreateServiceHost(ByVal tipo As String, ByVal enderecos As Uri()) As ServiceHostBase
            Return CreateServiceHost(Type.GetType(tipo, True), enderecos)
        End Function
    End Class
End Class
End Namespace
