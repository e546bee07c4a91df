' Tests of the program that "./start.sh test" starts.
Imports System.Net
Imports System.Text.RegularExpressions

Module Tests
    Dim passaram, falharam As Integer

    Function Chamar(ByVal caminho As String, Optional ByVal json As String = Nothing) As String
        Dim cliente As New WebClient With {.BaseAddress = "http://127.0.0.1:8080/"}
        cliente.Headers("Content-Type") = "application/json"
        Return If(json Is Nothing, cliente.DownloadString(caminho), cliente.UploadString(caminho, json.Replace("'", """")))
    End Function

    Function Modulos(ByVal email As String, ByVal senha As String) As Integer
        For tentativa = 1 To 90
            Try
                Return Regex.Matches(Chamar("ADM/Login", $"{{'Email':'{email}','Senha':'{senha}'}}"), "<ValorNivel>").Count
            Catch ex As WebException
                Threading.Thread.Sleep(1000)
            End Try
        Next
    End Function

    Sub Verificar(ByVal nome As String, ByVal ok As Boolean)
        If ok Then passaram += 1 Else falharam += 1 : Console.WriteLine("FALHOU: " & nome)
    End Sub

    Sub Main()
        Const admin = "admin@empresa.example", senha = "SENHA_ADMIN_PLACEHOLDER"
        Verificar("admin", Modulos(admin, senha) = 4)
        Verificar("senha errada", Modulos(admin, "x") = 0)
        Dim usuario = Chamar("ADM_Usuarios/Salvar", "{'Email':'ana','Senha':'abc','Status':true,'Nivel':2}")
        Verificar("usuário", usuario.Contains("<Id>2</Id>") AndAlso Modulos("ana", "abc") = 1)
        For Each parceiro In {"{'Nome':'Um'}", "{'Nome':'Dois'}", "{'Id':1,'Nome':'Novo'}"}
            Chamar("ADM_Parceiros/Salvar", parceiro)
        Next
        Verificar("parceiros", Regex.Replace(Chamar("svcParceiros/Listar"), "<[^>]*>", "") = "1Novo2Dois")
        Chamar("ADM_Blog/Salvar", "{'Titulo':'Oi'}")
        Verificar("blog", Regex.IsMatch(Chamar("svcBlog/Listar"), "<DHC>\d{4}-\d\d-\d\dT[^<]+</DHC><Id>1<"))
        Chamar("svcContato/Enviar", "{'Nome':'Visitante','Email':'v@empresa.example','Mensagem':'Bom dia'}")
        Dim smtp = IO.File.ReadAllText("smtp.log"), recusado = False
        Verificar("contato", smtp.Contains("Contato de Visitante") AndAlso smtp.Contains("Bom dia"))
        Try
            Chamar("svcContato/Enviar", "{'Nome':'Visitante','Email':'','Mensagem':'Oi'}")
        Catch ex As WebException
            recusado = ex.Status = WebExceptionStatus.ProtocolError
        End Try
        Verificar("contato sem e-mail", recusado AndAlso IO.File.ReadAllText("smtp.log") = smtp)
        Process.Start("pkill", "-f fastcgi-mono-server4.exe").WaitForExit()
        Threading.Thread.Sleep(2000)
        Verificar("admin reiniciado", Modulos(admin, senha) = 3)
        Console.WriteLine($"{passaram} passed, {falharam} failed")
        Environment.ExitCode = falharam
    End Sub
End Module
