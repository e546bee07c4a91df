Module Tests
    Dim passaram, falharam As Integer

    Function Chamar(ByVal caminho As String, Optional ByVal json As String = Nothing) As String
        Dim cliente As New Net.WebClient With {.BaseAddress = "http://127.0.0.1:8080/"}
        cliente.Headers("Content-Type") = "application/json"
        Return If(json Is Nothing, cliente.DownloadString(caminho), cliente.UploadString(caminho, json.Replace("'", """")))
    End Function

    Function Modulos(ByVal email As String, ByVal senha As String) As Integer
        For tentativa = 1 To 90
            Try
                ' Counts modules by splitting on the tag: four <ValorNivel> give five pieces and
                ' UBound 4, while a refused login has none and gives 0. Any error waits a second
                ' and retries, up to 90 times, then returns -1.
                Return UBound(Split(Chamar("ADM/Login", $"{{'Email':'{email}','Senha':'{senha}'}}"), "<ValorNivel>"))
            Catch
                Threading.Thread.Sleep(1000)
            End Try
        Next
        Return -1
    End Function

    Sub Verificar(ByVal ok As Boolean)
        ' Everything after Else, including the message, runs only on failure.
        If ok Then passaram += 1 Else falharam += 1 : Console.WriteLine("FALHOU: teste " & passaram + falharam)
    End Sub

    Sub Main()
        Const admin = "admin@empresa.example", senha = "SENHA_ADMIN_PLACEHOLDER"
        Verificar(Modulos(admin, senha) = 4)
        Verificar(Modulos(admin, "x") = 0)
        Verificar(Chamar("ADM_Usuarios/Salvar", "{'Email':'ana','Senha':'abc','Status':true,'Nivel':2}").Contains("<Id>2</Id>") AndAlso Modulos("ana", "abc") = 1)
        For Each parceiro In {"{'Nome':'Um'}", "{'Nome':'Dois'}", "{'Id':1,'Nome':'Novo'}"}
            Chamar("ADM_Parceiros/Salvar", parceiro)
        Next
        ' Checks both order and the update: Id 1 now reads Novo instead of a third record being
        ' added.
        Verificar(Chamar("svcParceiros/Listar") Like "*>1<*>Novo<*>2<*>Dois<*")
        Chamar("ADM_Blog/Salvar", "{'Titulo':'Oi'}")
        Verificar(Chamar("svcBlog/Listar") Like "*<DHC>####-*</DHC><Id>1<*")
        Chamar("svcContato/Enviar", "{'Nome':'Ana','Email':'a@b.example','Mensagem':'Bom dia'}")
        Dim smtp = IO.File.ReadAllText("smtp.log")
        Verificar(smtp.Contains("Contato de Ana") AndAlso smtp.Contains("Bom dia"))
        Try
            Chamar("svcContato/Enviar", "{'Email':''}")
            Verificar(False)
        Catch ex As Net.WebException
            Verificar(IO.File.ReadAllText("smtp.log") = smtp)
        End Try
        Shell("pkill -f fastcgi-mono-server4.exe", , True)
        Threading.Thread.Sleep(2000)
        Verificar(Modulos(admin, senha) = 4)
        Console.WriteLine($"{passaram} passed, {falharam} failed")
        Environment.ExitCode = falharam
    End Sub
End Module
