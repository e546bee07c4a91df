' Stand-in for a MongoDB server (argument: port), in memory, answering what mongocsharpdriver 1.9.2 sends.
Imports System.IO
Imports MongoDB.Bson

Module Mongo
    ReadOnly colecoes As New Concurrent.ConcurrentDictionary(Of String, List(Of BsonDocument))

    Sub Main(ByVal args As String())
        Dim escuta As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, args(0))
        escuta.Start()
        Do
            Dim rede = escuta.AcceptTcpClient().GetStream()
            Threading.Tasks.Task.Run(Sub() Atender(rede))
        Loop
    End Sub

    Function Buscar(ByVal nome As String, ByVal query As BsonDocument) As List(Of BsonDocument)
        Return colecoes.GetOrAdd(nome, New List(Of BsonDocument)).FindAll(Function(d) query.All(Function(e) d.GetValue(e.Name, BsonNull.Value).Equals(e.Value)))
    End Function

    Function Comando(ByVal nome As String, ByVal query As BsonDocument) As BsonDocument
        ' Every command except findAndModify gets the same fixed ismaster-style reply, whereas a
        ' real MongoDB server answers each command according to its kind.
        If Not query.Contains("findAndModify") Then Return New BsonDocument From {{"ismaster", True}, {"version", "2.4.0"}, {"versionArray", New BsonArray From {2, 4, 0, 0}}, {"bits", 64}, {"gitVersion", ""}, {"sysInfo", ""}, {"ok", 1}}
        Dim achado = Buscar(nome.Replace("$cmd", query(0).AsString), query("query").AsBsonDocument).First()
        For Each inc In query("update")("$inc").AsBsonDocument
            achado(inc.Name) = achado(inc.Name).AsInt32 + inc.Value.AsInt32
        Next
        Return New BsonDocument From {{"value", achado}, {"ok", 1}}
    End Function

    Sub Atender(ByVal rede As Stream)
        Dim leitor As New BinaryReader(rede)
        Do
            Dim b = leitor.ReadBytes(leitor.ReadInt32() - 4), op = BitConverter.ToInt32(b, 8), fim = Array.IndexOf(b, CByte(0), 16)
            Dim nome = Text.Encoding.UTF8.GetString(b, 16, fim - 16), m As New MemoryStream(b) With {.Position = fim + If(op = 2002, 1, If(op = 2001, 5, 9))}
            Dim docs As New List(Of BsonDocument)
            Do While m.Position < m.Length
                docs.Add(BsonDocument.ReadFrom(m))
            Loop
            SyncLock colecoes
                Dim achados = Buscar(nome, docs(0)), colecao = colecoes(nome)
                If op = 2002 Then colecao.AddRange(docs)
                If op = 2001 AndAlso achados.Any() Then colecao(colecao.IndexOf(achados(0))) = docs(1)
                ' An update that matches nothing always inserts here, whereas a real server
                ' inserts only when the upsert flag is set.
                If op = 2001 AndAlso Not achados.Any() Then colecao.Add(docs(1))
                If op <> 2004 Then Continue Do
                If nome.EndsWith(".$cmd") Then achados = New List(Of BsonDocument) From {Comando(nome, docs(0))}
                Dim corpo = {0, 0, BitConverter.ToInt32(b, 0), 1, 0, 0, 0, 0, achados.Count}.SelectMany(Function(v) BitConverter.GetBytes(v)).Concat(achados.SelectMany(Function(d) d.ToBson())).ToArray()
                BitConverter.GetBytes(corpo.Length).CopyTo(corpo, 0)
                rede.Write(corpo, 0, corpo.Length)
            End SyncLock
        Loop
    End Sub
End Module
