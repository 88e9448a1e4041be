' Stand-in for the SIM API, to run SIM Licensed Client here. Usage: SimApi <port> <tokens.json> <folder>
' GET /api/Config/{token} answers the object that tokens.json holds for that token;
' POST /api/pedidos?token=… and /api/notas?token=… save the JSON batch as a file in <folder> and print a line.
' A token that tokens.json doesn't hold gets 401.
Imports System.IO
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Public Module SimApi
    Public Sub Main(args As String())
        Dim tokens = JsonConvert.DeserializeObject(Of Dictionary(Of String, JObject))(File.ReadAllText(args(1)))
        Directory.CreateDirectory(args(2))
        Dim listener As New HttpListener()
        listener.Prefixes.Add($"http://127.0.0.1:{args(0)}/")
        listener.Start()
        Console.WriteLine($"SIM API stand-in on 127.0.0.1:{args(0)}")
        Dim lotes = 0
        Do
            Dim contexto = listener.GetContext()
            Dim requisicao = contexto.Request
            Dim partes = requisicao.Url.AbsolutePath.Trim("/"c).Split("/"c)
            Dim token = If(requisicao.HttpMethod = "GET" AndAlso partes.Length = 3, partes(2), requisicao.QueryString("token"))
            Dim resposta = ""
            If token Is Nothing OrElse Not tokens.ContainsKey(token) Then
                contexto.Response.StatusCode = 401
            ElseIf requisicao.HttpMethod = "GET" AndAlso partes(1) = "Config" Then
                resposta = tokens(token).ToString()
            ElseIf requisicao.HttpMethod = "POST" AndAlso partes.Length = 2 AndAlso (partes(1) = "pedidos" OrElse partes(1) = "notas") Then
                Dim corpo = New StreamReader(requisicao.InputStream).ReadToEnd()
                Dim lote = JArray.Parse(corpo)
                Dim campo = If(partes(1) = "pedidos", "identificador_do_pedido", "identificador_da_nota")
                lotes += 1
                File.WriteAllText(Path.Combine(args(2), $"{partes(1)}_{token}_{lotes}.json"), corpo)
                Console.WriteLine($"{partes(1)} {token} {lote.Count}: {String.Join(",", lote.Select(Function(o) o(campo)))}")
            Else
                contexto.Response.StatusCode = 404
            End If
            Dim bytes = Encoding.UTF8.GetBytes(resposta)
            contexto.Response.OutputStream.Write(bytes, 0, bytes.Length)
            contexto.Response.Close()
        Loop
    End Sub
End Module
