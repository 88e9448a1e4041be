Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports System.Globalization
Imports Newtonsoft.Json
Imports Npgsql
Imports Oracle.ManagedDataAccess.Client
Imports FirebirdSql.Data.FirebirdClient
Imports MySql.Data.MySqlClient
Imports Microsoft.Data.SqlClient

''' <summary>
''' Reads a token and an optional API base URL from a local JSON file, fetches connection settings
''' from that API, opens a connection to the database type named in the settings, and reads orders
''' and invoices with their items from views, posting them back to the API in batches of 50. Run
''' drives the sequence: create the log folder, read the token, fetch the settings, set tipoDB, then
''' call the matching ExecutarRotinas routine, which runs LerPedidos and then LerNotas on one open
''' connection. The module-level token, urlApi, dadosConexao and tipoDB are shared state, so each
''' must be set before the methods that read it are called. Every log line for one run goes to a
''' single timestamped file.
''' </summary>
Module Program

    ''' <summary>
    ''' ObterDadosConexaoDaAPI contains no Await, so the task it returns is already complete and Run
    ''' carries on synchronously to its end before Main returns.
    ''' </summary>
    Sub Main()
        Run()
    End Sub

    ''' <summary>
    ''' Resolved against the executable's startup folder, so the config file must sit next to the
    ''' program and not in the current working directory.
    ''' </summary>
    Dim configFilePath As String = Path.Combine(Application.StartupPath, "config.json")
    ''' <summary>
    ''' Default base URL, used only when the config file has no url_api key.
    ''' </summary>
    Dim urlApi As String = "http://api.example:777"
    ''' <summary>
    ''' Stays empty until Run sets it from tipo_db, and LerPedidos and LerNotas compare against it
    ''' to choose the date filter syntax, so those readers must run after Run has assigned it.
    ''' </summary>
    Dim tipoDB As String = ""

    Private token As String
    Dim dadosConexao As Dictionary(Of String, String)
    ''' <summary>
    ''' Computed once when the module initialises, so every AdicionarLog call in one run appends to
    ''' the same file, named with a 14-digit stamp such as log_ followed by yyyyMMddHHmmss.
    ''' </summary>
    Dim dataHoraArquivo As String = DateTime.Now.ToString("yyyyMMddHHmmss")
    Dim pastaLocal As String = AppDomain.CurrentDomain.BaseDirectory
    Dim pastaLogs As String = Path.Combine(pastaLocal, "logs")
    Dim nomeArquivo As String = $"log_{dataHoraArquivo}.txt"
    Dim caminhoArquivo As String = Path.Combine(pastaLogs, nomeArquivo)

    ''' <summary>
    ''' Opens the file in append mode for each call and closes it at once, so each line reaches disk
    ''' right away; it throws if the logs folder does not exist, which is why Run creates the folder
    ''' before the first call.
    ''' </summary>
    Sub AdicionarLog(texto As String)
        Using writer As New StreamWriter(caminhoArquivo, True)
            writer.WriteLine($"{DateTime.Now} {texto}")
        End Using
    End Sub

    ''' <summary>
    ''' As a side effect it replaces urlApi when url_api is present, so it must run before
    ''' ObterDadosConexaoDaAPI builds its request; a missing token key throws KeyNotFoundException,
    ''' which Run's outer Catch logs.
    ''' </summary>
    Function LerTokenDoArquivo() As String
        Dim json As String = File.ReadAllText(configFilePath)
        Dim retorno As Dictionary(Of String, String) = JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(json)
        If retorno.ContainsKey("url_api") Then urlApi = retorno("url_api")
        Return retorno("token")
    End Function

    ''' <summary>
    ''' Needs the keys host, porta, usuario, senha, database and prefixo_tabelas; a missing key
    ''' throws KeyNotFoundException. There is no local Try, so connection or query errors propagate
    ''' to Run's outer Catch and end up in the log file.
    ''' </summary>
    Public Sub ExecutarRotinasPostgres(dados As Dictionary(Of String, String))

        Dim stringConexaoPostgres As String = $"Host={dados("host")};Port={dados("porta")};Username={dados("usuario")};Password={dados("senha")};Database={dados("database")}"

        Using connection As New NpgsqlConnection(stringConexaoPostgres)
            connection.Open()
            Console.WriteLine("Conexão com PostgreSQL estabelecida.")

            ' Orders are read and posted before invoices on the same connection; an exception in
            ' LerPedidos means LerNotas is never reached.
            LerPedidos(connection, dados("prefixo_tabelas"))
            LerNotas(connection, dados("prefixo_tabelas"))

        End Using


    End Sub

    Public Sub ExecutarRotinasOracle(dados As Dictionary(Of String, String))

        ' The database value is used as the Oracle SERVICE_NAME inside an inline connect
        ' descriptor, so no tnsnames entry is needed.
        Dim stringConexaoOracle As String = $"User Id={dados("usuario")};Password={dados("senha")};Data Source=(DESCRIPTION=(ADDRESS=(PROTOCOL=TCP)(HOST={dados("host")})(PORT={dados("porta")}))(CONNECT_DATA=(SERVICE_NAME={dados("database")})))"
        ' Logs host, port and database only, so credentials stay out of the log file.
        AdicionarLog($"Conexão com Oracle: {dados("host")}:{dados("porta")}/{dados("database")}")
        Using connection As New OracleConnection(stringConexaoOracle)
            connection.Open()
            AdicionarLog("Conexão com Oracle estabelecida.")
            LerPedidos(connection, dados("prefixo_tabelas"))
            LerNotas(connection, dados("prefixo_tabelas"))

        End Using


    End Sub

    Public Sub ExecutarRotinasFirebird(dados As Dictionary(Of String, String))

        Dim stringConexaoFirebird As String = $"Host={dados("host")};Port={dados("porta")};Username={dados("usuario")};Password={dados("senha")};Database={dados("database")}"

        Using connection As New FbConnection(stringConexaoFirebird)
            connection.Open()
            AdicionarLog("conexao firebird estabelecida")

            LerPedidos(connection, dados("prefixo_tabelas"))
            LerNotas(connection, dados("prefixo_tabelas"))

        End Using

    End Sub

    ''' <summary>
    ''' Same flow as the Postgres routine, with MySQL connector key names (Server, Uid, Pwd) for the
    ''' same settings.
    ''' </summary>
    Public Sub ExecutarRotinasMySql(dados As Dictionary(Of String, String))

        Dim stringConexaoMySql As String = $"Server={dados("host")};Port={dados("porta")};Uid={dados("usuario")};Pwd={dados("senha")};Database={dados("database")}"

        Using connection As New MySqlConnection(stringConexaoMySql)
            connection.Open()
            Console.WriteLine("Conexão com MySQL estabelecida.")

            LerPedidos(connection, dados("prefixo_tabelas"))
            LerNotas(connection, dados("prefixo_tabelas"))
        End Using


    End Sub

    ''' <summary>
    ''' Uses the MySQL connector with the same string format; tipoDB is "mariadb", so LerNotas takes
    ''' its generic Else branch and not the mysql one.
    ''' </summary>
    Public Sub ExecutarRotinasMariadb(dados As Dictionary(Of String, String))

        Dim stringConexaoMaria As String = $"Server={dados("host")};Port={dados("porta")};Uid={dados("usuario")};Pwd={dados("senha")};Database={dados("database")}"
        Using connection As New MySqlConnection(stringConexaoMaria)
            ' Failures here are caught locally and written only to the console, not to the log
            ' file, and Run then continues to Application.Exit as on success.
            Try
                connection.Open()
                Console.WriteLine("Conexão com MariaDB estabelecida.")

                LerPedidos(connection, dados("prefixo_tabelas"))
                LerNotas(connection, dados("prefixo_tabelas"))
            Catch ex As Exception
                Console.WriteLine("Erro ao conectar com MariaDB: " & ex.Message)
            End Try
        End Using

    End Sub

    Public Sub ExecutarRotinasSQLServer(dados As Dictionary(Of String, String))

        ' The porta value is not included, so a non-default port has to be carried in host using
        ' the SQL Server "server,port" form.
        Dim stringConexaoSQLServer As String = $"Server={dados("host")};Database={dados("database")};User Id={dados("usuario")};Password={dados("senha")};Encrypt=false"
        Using connection As New SqlConnection(stringConexaoSQLServer)
            Try
                connection.Open()
                Console.WriteLine("Conexão com SQLServer estabelecida.")

                LerPedidos(connection, dados("prefixo_tabelas"))
                LerNotas(connection, dados("prefixo_tabelas"))
            Catch ex As Exception
                Console.WriteLine("Erro ao conectar com SQLServer: " & ex.Message)
            End Try
        End Using

    End Sub

    Sub LerClientes(conn As IDbConnection)

    End Sub

    ''' <summary>
    ''' Keeps only the first 10 characters and parses them with the invariant culture, so an ISO
    ''' value with a time suffix is cut to its date part and a slash form is read month first; input
    ''' shorter than 10 characters throws ArgumentOutOfRangeException.
    ''' </summary>
    Function FormatarDataFiltro(valor As String) As String
        Return DateTime.Parse(valor.Substring(0, 10), CultureInfo.InvariantCulture).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The LEFT JOIN returns one row per item, or one row with null item columns for an order
    ''' without items; rows are grouped by order id in the dictionary, so an order with 3 items
    ''' yields 3 rows and one Pedidos holding 3 itens.
    ''' </summary>
    Public Sub LerPedidos(conn As IDbConnection, Optional prefixo As String = "public.")

        Dim pedidos As New Dictionary(Of String, Pedidos)

        AdicionarLog("Iniciando leitura pedidos oracle")
        Dim cmd As IDbCommand = conn.CreateCommand()

        cmd.CommandText = $"SELECT * FROM {prefixo}VW_SIM_PEDIDO p LEFT JOIN {prefixo}VW_SIM_PEDIDO_ITEM i " &
                              "ON p.identificador_do_pedido=i.identificador_do_pedido"

        ' Oracle gets TO_DATE around the filter date and the others a plain quoted literal; with
        ' no data_filtro_pedido, or an empty one, the filter falls back to today minus 15 days.
        If tipoDB = "oracle" Then
            If dadosConexao.ContainsKey("data_filtro_pedido") AndAlso dadosConexao("data_filtro_pedido") <> "" Then
                cmd.CommandText &= " WHERE p.data_emissao >= TO_DATE('" & FormatarDataFiltro(dadosConexao("data_filtro_pedido")) & "', 'YYYY-MM-DD')"
            Else
                cmd.CommandText &= " WHERE p.data_emissao >= TO_DATE('" & DateTime.Now.AddDays(-15).ToString("yyyy-MM-dd") & "', 'YYYY-MM-DD')"
            End If
            ' Upper-casing also changes the prefix and column names, which suits Oracle's unquoted
            ' identifiers, while the digits and dashes of the date literal stay as they are.
            cmd.CommandText = cmd.CommandText.ToUpper()
        Else
            If dadosConexao.ContainsKey("data_filtro_pedido") AndAlso dadosConexao("data_filtro_pedido") <> "" Then
                cmd.CommandText &= " WHERE p.data_emissao >= '" & FormatarDataFiltro(dadosConexao("data_filtro_pedido")) & "'"
            Else
                cmd.CommandText &= " WHERE p.data_emissao >= '" & DateTime.Now.AddDays(-15).ToString("yyyy-MM-dd") & "'"
            End If
        End If

        AdicionarLog("Comando gerado: " & cmd.CommandText)

        Using reader As IDataReader = cmd.ExecuteReader()
            While reader.Read()

                Dim pedido As Pedidos
                ' The column value is converted implicitly to String for the lookup, which lines
                ' it up with the ToString key stored when the order is first added.
                If pedidos.ContainsKey(reader("identificador_do_pedido")) Then
                    pedido = pedidos(reader("identificador_do_pedido"))
                Else
                    ' Only the first row of an order supplies its header fields, and header
                    ' columns on later rows are ignored. A null date becomes DateTime.MinValue,
                    ' and because a null text column arrives as DBNull, whose ToString is an empty
                    ' string, those fields become "" and not Nothing.
                    pedido = New Pedidos() With {
                        .identificador_do_pedido = reader("identificador_do_pedido").ToString(),
                        .codigo_filial = reader("codigo_filial")?.ToString(),
                        .codigo_pedido = reader("codigo_pedido")?.ToString(),
                        .email_cliente = reader("email_cliente")?.ToString(),
                        .telefone_cliente = reader("telefone_cliente")?.ToString(),
                        .data_emissao = If(IsDBNull(reader("data_emissao")), DateTime.MinValue, CDate(reader("data_emissao"))),
                        .tipo_de_moeda = reader("tipo_de_moeda")?.ToString(),
                        .cpf_cnpj_cliente = reader("cpf_cnpj_cliente")?.ToString(),
                        .cpf_cnpj_representante = reader("cpf_cnpj_representante")?.ToString(),
                        .condicoes_pagamento = reader("condicoes_pagamento")?.ToString(),
                        .observacoes = reader("observacoes")?.ToString(),
                        .data_hora_atualizacao = If(IsDBNull(reader("data_hora_atualizacao")), DateTime.MinValue, CDate(reader("data_hora_atualizacao"))),
                        .itens = New List(Of PedidoItem)()
                    }
                End If

                ' An item is built on every row, including the all-null row of an order without
                ' items, and numeric nulls become 0.
                Dim item As New PedidoItem() With {
                    .identificador_item_pedido = reader("identificador_item_pedido").ToString(),
                    .identificador_do_pedido = reader("identificador_do_pedido")?.ToString(),
                    .quantidade = If(IsDBNull(reader("quantidade")), 0, CDbl(reader("quantidade"))),
                    .valor_desconto_unitario = If(IsDBNull(reader("valor_desconto_unitario")), 0, CDbl(reader("valor_desconto_unitario"))),
                    .quantidade_entregue = If(IsDBNull(reader("quantidade_entregue")), 0, CDbl(reader("quantidade_entregue"))),
                    .valor_unitario = If(IsDBNull(reader("valor_unitario")), 0, CDbl(reader("valor_unitario"))),
                    .valor_icms = If(IsDBNull(reader("valor_icms")), 0, CDbl(reader("valor_icms"))),
                    .valor_icms_sub_trib = If(IsDBNull(reader("valor_icms_sub_trib")), 0, CDbl(reader("valor_icms_sub_trib"))),
                    .valor_ipi = If(IsDBNull(reader("valor_ipi")), 0, CDbl(reader("valor_ipi"))),
                    .valor_iss = If(IsDBNull(reader("valor_iss")), 0, CDbl(reader("valor_iss"))),
                    .valor_cofins = If(IsDBNull(reader("valor_cofins")), 0, CDbl(reader("valor_cofins"))),
                    .motivo_cancelamento = reader("motivo_cancelamento")?.ToString(),
                    .codigo_barras_produto = reader("codigo_barras_produto")?.ToString()
                }
                ' A null delivery date leaves data_entrega at its default value.
                If Not IsDBNull(reader("data_entrega")) Then
                    item.data_entrega = CDate(reader("data_entrega"))
                End If

                ' The item is kept only when its id is not null, so an order without items keeps
                ' an empty itens list instead of one blank item.
                If Not IsDBNull(reader("identificador_item_pedido")) Then pedido.itens.Add(item)
                ' Pedidos is a reference, so reassigning an existing key leaves the entry
                ' unchanged, and Add runs only for the first row of each order.
                If pedidos.ContainsKey(pedido.identificador_do_pedido) Then
                    pedidos(pedido.identificador_do_pedido) = pedido
                Else
                    pedidos.Add(pedido.identificador_do_pedido, pedido)
                End If

            End While
        End Using
        AdicionarLog(pedidos.Count & " pedidos encontrados")

        ' With 120 orders the loop runs for i = 0, 50 and 100 and sends batches of 50, 50 and 20;
        ' the log still shows "100 a 150" for the last batch because the upper bound is not
        ' clamped.
        Dim batchSize As Integer = 50

        Dim totalPedidos As Integer = pedidos.Count
        ' Typing the list as Object makes the serializer write each runtime Pedidos object with
        ' all its properties and nested itens.
        Dim listaPedidos As New List(Of Object)(pedidos.Values)

        ' With zero orders the loop body never runs and nothing is posted.
        For i As Integer = 0 To totalPedidos - 1 Step batchSize
            Dim lote As List(Of Object) = listaPedidos.Skip(i).Take(batchSize).ToList()
            Dim jsonBatch As String = JsonConvert.SerializeObject(lote, Formatting.Indented)
            AdicionarLog("Enviando lote de " & i & " a " & (i + batchSize) & " pedidos para a API.")
            ' Each batch is posted separately; a non-success status is only logged, so the
            ' remaining batches are still sent, while a network exception stops the loop and
            ' propagates to the caller.
            EnviarParaAPI(jsonBatch, $"{urlApi}/api/pedidos", token)
        Next
        AdicionarLog($"Processamento de pedidos finalizado.")

    End Sub

    ''' <summary>
    ''' Same grouping as LerPedidos, keyed by invoice id, with the LEFT JOIN giving one row per
    ''' invoice item.
    ''' </summary>
    Public Sub LerNotas(conn As IDbConnection, Optional prefixo As String = "public.")

        Dim notas As New Dictionary(Of String, NotaFiscal)

        AdicionarLog("Inicio busca notas")

        Dim cmd As IDbCommand = conn.CreateCommand()
        cmd.CommandText = $"SELECT * FROM {prefixo}VW_SIM_NOTA_FISCAL n LEFT JOIN {prefixo}VW_SIM_NOTA_FISCAL_ITEM i " &
                              "ON n.identificador_da_nota=i.identificador_da_nota"

        ' Oracle uses TO_DATE and upper-cases the command; mysql and every other type compare
        ' against a quoted yyyy-MM-dd literal, with the same 15-day default when data_filtro_nota
        ' is missing or empty.
        If tipoDB = "oracle" Then
            If dadosConexao.ContainsKey("data_filtro_nota") AndAlso dadosConexao("data_filtro_nota") <> "" Then
                cmd.CommandText &= " WHERE n.data_de_emissao >= TO_DATE('" & FormatarDataFiltro(dadosConexao("data_filtro_nota")) & "', 'YYYY-MM-DD')"
            Else
                cmd.CommandText &= " WHERE n.data_de_emissao >= TO_DATE('" & DateTime.Now.AddDays(-15).ToString("yyyy-MM-dd") & "', 'YYYY-MM-DD')"
            End If
            cmd.CommandText = cmd.CommandText.ToUpper()
        ElseIf tipoDB = "mysql" Then
            If dadosConexao.ContainsKey("data_filtro_nota") AndAlso dadosConexao("data_filtro_nota") <> "" Then
                cmd.CommandText &= " WHERE n.data_de_emissao >= '" & FormatarDataFiltro(dadosConexao("data_filtro_nota")) & "'"
            Else
                cmd.CommandText &= " WHERE n.data_de_emissao >= '" & DateTime.Now.AddDays(-15).ToString("yyyy-MM-dd") & "'"
            End If
            cmd.CommandText = cmd.CommandText.Replace("TO_DATE", "STR_TO_DATE")
            cmd.CommandText = cmd.CommandText.Replace("YYYY-MM-DD", "%Y-%m-%d")
        Else
            If dadosConexao.ContainsKey("data_filtro_nota") AndAlso dadosConexao("data_filtro_nota") <> "" Then
                cmd.CommandText &= " WHERE n.data_de_emissao >= '" & FormatarDataFiltro(dadosConexao("data_filtro_nota")) & "'"
            Else
                cmd.CommandText &= " WHERE n.data_de_emissao >= '" & DateTime.Now.AddDays(-15).ToString("yyyy-MM-dd") & "'"
            End If
        End If
        AdicionarLog("SQL Criado:" & cmd.CommandText)
        Using reader As IDataReader = cmd.ExecuteReader()
            While reader.Read()

                Dim nota As NotaFiscal
                If notas.ContainsKey(reader("identificador_da_nota")) Then
                    nota = notas(reader("identificador_da_nota"))
                Else
                    ' Header fields come from the first row of each invoice only; null dates
                    ' become DateTime.MinValue, a null freight value becomes 0, and null text
                    ' becomes "".
                    nota = New NotaFiscal() With {
                        .identificador_da_nota = reader("identificador_da_nota").ToString(),
                        .codigo_filial = reader("codigo_filial")?.ToString(),
                        .numero_nota = reader("numero_nota")?.ToString(),
                        .serie_nota = reader("serie_nota")?.ToString(),
                        .modelo_nota = reader("modelo_nota")?.ToString(),
                        .email_cliente = reader("email_cliente")?.ToString(),
                        .telefone_cliente = reader("telefone_cliente")?.ToString(),
                        .chave_nfe = reader("chave_nfe")?.ToString(),
                        .data_de_emissao = If(IsDBNull(reader("data_de_emissao")), DateTime.MinValue, CDate(reader("data_de_emissao"))),
                        .data_de_saida = If(IsDBNull(reader("data_de_saida")), DateTime.MinValue, CDate(reader("data_de_saida"))),
                        .cpf_cnpj_cliente = reader("cpf_cnpj_cliente")?.ToString(),
                        .cpf_cnpj_transp = reader("cpf_cnpj_transp")?.ToString(),
                        .cif_fob = reader("cif_fob")?.ToString(),
                        .valor_frete = If(IsDBNull(reader("valor_frete")), 0, CDbl(reader("valor_frete"))),
                        .condicoes_pagamento = reader("condicoes_pagamento")?.ToString(),
                        .informacoes_adicionais = reader("informacoes_adicionais")?.ToString(),
                        .informacoes_complementares = reader("informacoes_complementares")?.ToString(),
                        .motivo_cancelamento = reader("motivo_cancelamento")?.ToString(),
                        .itens = New List(Of NotaFiscalItem)()
                    }

                End If
                ' codigo_cfop has its dots removed and is then trimmed, so "5.102 " becomes
                ' "5102"; a null column yields "".
                Dim item As New NotaFiscalItem() With {
                    .identificador_item_nota = reader("identificador_item_nota").ToString(),
                    .identificador_da_nota = reader("identificador_da_nota")?.ToString(),
                    .quantidade = If(IsDBNull(reader("quantidade")), 0, CDbl(reader("quantidade"))),
                    .valor_unitario = If(IsDBNull(reader("valor_unitario")), 0, CDbl(reader("valor_unitario"))),
                    .valor_desconto_unitario = If(IsDBNull(reader("valor_desconto_unitario")), 0, CDbl(reader("valor_desconto_unitario"))),
                    .valor_icms = If(IsDBNull(reader("valor_icms")), 0, CDbl(reader("valor_icms"))),
                    .valor_icms_sub_trib = If(IsDBNull(reader("valor_icms_sub_trib")), 0, CDbl(reader("valor_icms_sub_trib"))),
                    .valor_pis = If(IsDBNull(reader("valor_pis")), 0, CDbl(reader("valor_pis"))),
                    .valor_ipi = If(IsDBNull(reader("valor_ipi")), 0, CDbl(reader("valor_ipi"))),
                    .valor_iss = If(IsDBNull(reader("valor_iss")), 0, CDbl(reader("valor_iss"))),
                    .valor_cofins = If(IsDBNull(reader("valor_cofins")), 0, CDbl(reader("valor_cofins"))),
                    .valor_suframa = If(IsDBNull(reader("valor_suframa")), 0, CDbl(reader("valor_suframa"))),
                    .codigo_cfop = Trim(reader("codigo_cfop")?.ToString().Replace(".", "")),
                    .codigo_barras_produto = reader("codigo_barras_produto")?.ToString(),
                    .serie_da_nota_devolvida = reader("serie_da_nota_devolvida")?.ToString(),
                    .modelo_da_nota_devolvida = reader("modelo_da_nota_devolvida")?.ToString(),
                    .numero_da_nota_devolvida = reader("numero_da_nota_devolvida")?.ToString(),
                    .identificador_item_pedido = reader("identificador_item_pedido")?.ToString()
                }

                ' A null item id marks the row of an invoice without items, so no blank item is
                ' added.
                If Not IsDBNull(reader("identificador_item_nota")) Then nota.itens.Add(item)
                If notas.ContainsKey(nota.identificador_da_nota) Then
                    notas(nota.identificador_da_nota) = nota ' Atualiza a nota existente no dicionário com o item
                Else
                    notas.Add(nota.identificador_da_nota, nota) ' Adiciona a nova nota ao dicionário
                End If

            End While
        End Using
        ' With 120 invoices three posts are made, holding 50, 50 and 20 invoices.
        Dim batchSize As Integer = 50 ' Número de notas por lote
        Dim totalNotas As Integer = notas.Count
        Dim listaNotas As New List(Of Object)(notas.Values)

        AdicionarLog($"{notas.Count} notas encontradas")

        For i As Integer = 0 To totalNotas - 1 Step batchSize
            Dim lote As List(Of Object) = listaNotas.Skip(i).Take(batchSize).ToList()
            Dim jsonBatch As String = JsonConvert.SerializeObject(lote, Formatting.Indented)
            AdicionarLog("Enviando lote de " & i & " a " & (i + batchSize) & " notas para a api")
            EnviarParaAPI(jsonBatch, $"{urlApi}/api/notas", token)
            ' Logs i, the start offset of the batch just sent, so after the second batch the line
            ' reads "50enviadas".
            AdicionarLog(i & "enviadas")
        Next

    End Sub

    ''' <summary>
    ''' Creates one HttpClient per call and blocks on .Result until the POST completes; the token
    ''' goes in as a query parameter, and non-success responses are logged instead of thrown, so
    ''' callers keep going.
    ''' </summary>
    Sub EnviarParaAPI(json As String, url As String, token As String)
        Using client As New HttpClient()
            Dim content As New StringContent(json, Encoding.UTF8, "application/json")

            ' Enviar o request POST
            Dim response As HttpResponseMessage = client.PostAsync($"{url}?token={token}", content).Result
            If response.IsSuccessStatusCode Then
                AdicionarLog("Dados enviados com sucesso!")
            Else
                AdicionarLog($"Erro ao enviar dados: {response.StatusCode}-{response.ReasonPhrase}")
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Each early failure (settings call failing, returning Nothing or lacking tipo_db) logs a
    ''' message and leaves through Exit Sub, which skips the Application.Exit at the end.
    ''' </summary>
    Async Sub Run()
        Try
            'Conferir pasta logs e criar se necessario
            If Not Directory.Exists(pastaLogs) Then
                ' This must come before the first AdicionarLog, since writing to the log fails
                ' when the folder is missing.
                Directory.CreateDirectory(pastaLogs)
            End If

            AdicionarLog("Nova operação iniciada")
            ' The token must be read before fetching settings, because that call uses both the
            ' token and any urlApi override from the config file.
            token = LerTokenDoArquivo()

            AdicionarLog("Buscando dados conexão")
            Try
                dadosConexao = Await ObterDadosConexaoDaAPI(token)
                ' ObterDadosConexaoDaAPI returns Nothing both on a non-success status and when it
                ' catches an exception.
                If dadosConexao Is Nothing Then
                    AdicionarLog("Erro ao obter dados de conexão.")
                    Exit Sub
                End If

            Catch ex As Exception
                AdicionarLog("Erro ao obter dados de conexão.")
                Exit Sub
            End Try

            'Conferir se a config foi carreda corretamente
            If dadosConexao.ContainsKey("tipo_db") Then
                AdicionarLog("Banco configurado: " & dadosConexao("tipo_db").ToLower())
            Else
                AdicionarLog("Configuração não encontrada.")
                Exit Sub
            End If

            If dadosConexao IsNot Nothing Then
                AdicionarLog(dadosConexao("tipo_db").ToLower())
                Select Case dadosConexao("tipo_db").ToLower()
                    Case "postgres"
                        ' tipoDB is assigned before each routine runs, because LerPedidos and
                        ' LerNotas read it to choose the date syntax.
                        tipoDB = "postgres"
                        ExecutarRotinasPostgres(dadosConexao)
                    Case "oracle"
                        tipoDB = "oracle"
                        ExecutarRotinasOracle(dadosConexao)
                    Case "mysql"
                        tipoDB = "mysql"
                        ExecutarRotinasMySql(dadosConexao)
                    Case "mariadb"
                        tipoDB = "mariadb"
                        ExecutarRotinasMariadb(dadosConexao)
                    Case "firebird"
                        tipoDB = "firebird"
                        ExecutarRotinasFirebird(dadosConexao)
                    Case "sqlserver"
                        tipoDB = "sqlserver"
                        ExecutarRotinasSQLServer(dadosConexao)
                    Case Else
                        ' An unrecognised tipo_db is logged and no database is contacted.
                        AdicionarLog("Banco não possui rotinas implementadas. Verifique a configuração")
                End Select
            Else
                AdicionarLog("Nenhum retorno de configuração de conexão.")
            End If
        Catch ex As Exception
            ' Catches errors from reading the config file and from the Postgres, Oracle, Firebird
            ' and MySQL routines, which have no Catch of their own.
            AdicionarLog("Erro: " & ex.Message)
        End Try

        ' Reached after a normal run and after the outer Catch, but not after the Exit Sub returns
        ' above.
        Application.Exit()

    End Sub

    ''' <summary>
    ''' Sends the token both as a Bearer header and as the last path segment, and blocks on .Result.
    ''' The JSON must be a flat object: numbers are read as strings, but a nested object makes
    ''' deserialization throw, and the Catch turns that into a Nothing result.
    ''' </summary>
    Async Function ObterDadosConexaoDaAPI(token As String) As Task(Of Dictionary(Of String, String))
        Dim jsonResposta As String

        AdicionarLog("Criando client")
        Using client As New HttpClient()
            client.DefaultRequestHeaders.Add("Authorization", $"Bearer {token}")


            Try
                AdicionarLog("Enviando requisição")
                Dim retorno As HttpResponseMessage = client.GetAsync($"{urlApi}/api/Config/{token}").Result
                AdicionarLog("Resposta recebida")


                ' Verifica o status de sucesso
                If retorno.IsSuccessStatusCode Then
                    ' Lê o conteúdo como uma string
                    jsonResposta = retorno.Content.ReadAsStringAsync().Result

                    ' Atribui o retorno ao Dictionary
                    AdicionarLog("Dados retornados com sucesso.")

                    Return JsonConvert.DeserializeObject(Of Dictionary(Of String, String))(jsonResposta)

                Else
                    AdicionarLog("Erro ao chamar a API: " & retorno.StatusCode)
                    Return Nothing
                End If
            Catch ex As Exception
                AdicionarLog("Erro ao chamar a API: " & ex.Message)
            End Try
        End Using

        ' Reached only when the Catch above has handled an exception; the other paths return
        ' inside the Try.
        Return Nothing
    End Function


End Module
