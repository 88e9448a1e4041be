Imports System.IO
Imports System.Threading
Imports Newtonsoft.Json.Linq
Imports Npgsql
Imports Xunit

' Runs SIMLicensedClient.exe with Mono as its users do, beside a config.json that the test writes, against the
' SIM API stand-in (started here on its own port) and the ERP stand-ins that stubs/start loads.
Public Class ClienteTests
    ''' <summary>
    ''' Port for the SimApi server that this class starts; Executar writes the same port into
    ''' url_api, so the two must agree.
    ''' </summary>
    Private Const Porta As String = "5078"
    Private Shared ReadOnly pasta As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' SimApi saves each posted batch here as endpoint_token_n.json, and Lotes and Recebido read
    ''' those files back.
    ''' </summary>
    Private Shared ReadOnly recebidos As String = Path.Combine(pasta, "recebidos")

    ''' <summary>
    ''' Runs once before any test: writes tokens-testes.json from tokens.json plus four derived
    ''' tokens, clears recebidos so batches from earlier runs don't count, then starts SimApi on a
    ''' background thread that ends with the test process.
    ''' </summary>
    Shared Sub New()
        Dim tokens = JObject.Parse(File.ReadAllText(Path.Combine(pasta, "tokens.json")))
        ' sem-filtro copies the postgres config without both date filters and with the table
        ' prefix teste., so it reads the schema that SemDataFiltroEnviaOsUltimos15DiasEmLotesDe50
        ' fills.
        Dim semFiltro = CType(tokens("postgres").DeepClone(), JObject)
        semFiltro.Remove("data_filtro_pedido")
        semFiltro.Remove("data_filtro_nota")
        semFiltro("prefixo_tabelas") = "teste."
        tokens("sem-filtro") = semFiltro
        ' senha-errada is mariadb with a wrong password, sem-tipo has no tipo_db, and
        ' tipo-desconhecido names a type the client reports it has no routines for.
        tokens("senha-errada") = tokens("mariadb").DeepClone()
        tokens("senha-errada")("senha") = "errada"
        tokens("sem-tipo") = New JObject From {{"host", "127.0.0.1"}}
        tokens("tipo-desconhecido") = New JObject From {{"tipo_db", "db2"}}
        File.WriteAllText(Path.Combine(pasta, "tokens-testes.json"), tokens.ToString())
        If Directory.Exists(recebidos) Then Directory.Delete(recebidos, True)
        Dim api As New Thread(Sub() SimApi.SimApi.Main({Porta, Path.Combine(pasta, "tokens-testes.json"), recebidos})) With {.IsBackground = True}
        api.Start()
        ' Waits two seconds so the listener is up before the first test runs the client.
        Thread.Sleep(2000)
    End Sub

    ' Puts config.json beside the exe, runs it until it ends; gives what it printed and its log.
    Private Shared Function Executar(token As String) As (Saida As String, Log As String)
        File.WriteAllText(Path.Combine(pasta, "config.json"), New JObject From {{"token", token}, {"url_api", "http://127.0.0.1:" & Porta}}.ToString())
        Dim logs = Path.Combine(pasta, "logs")
        ' Clearing logs first leaves only this run's log file, which Single() needs.
        If Directory.Exists(logs) Then Directory.Delete(logs, True)
        Dim inicio As New ProcessStartInfo("mono", Path.Combine(pasta, "SIMLicensedClient.exe")) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using processo = Process.Start(inicio)
            ' Reads all of stdout before waiting, so a full pipe cannot block the child; if it
            ' runs past 60 seconds, the assertion fails the test.
            Dim saida = processo.StandardOutput.ReadToEnd()
            Assert.True(processo.WaitForExit(60000))
            Return (saida, File.ReadAllText(Directory.GetFiles(logs).Single()))
        End Using
    End Function

    Private Shared Function Lotes(endpoint As String, token As String) As String()
        ' Matches every batch that one token posted to one endpoint, however many batches there
        ' were.
        Return Directory.GetFiles(recebidos, $"{endpoint}_{token}_*.json")
    End Function

    ' Each order or invoice the API stand-in received, as "id:item,item", sorted.
    Private Shared Function Recebido(endpoint As String, token As String, campo As String, campoItem As String) As String()
        ' Example: order P1 with items P1-2 and P1-1 becomes "P1:P1-1,P1-2". Items are sorted
        ' inside each entry and entries are sorted overall, so neither batch order nor row order
        ' matters.
        Return Lotes(endpoint, token).SelectMany(Function(f) JArray.Parse(File.ReadAllText(f))).
            Select(Function(o) o(campo).ToString() & ":" & String.Join(",", o("itens").Select(Function(i) i(campoItem).ToString()).OrderBy(Function(i) i))).
            OrderBy(Function(s) s).ToArray()
    End Function

    ''' <summary>
    ''' Each database token reads the same ERP data and must post exactly orders P1 and P2 and
    ''' invoices N1 and N2, each with its items.
    ''' </summary>
    <Theory>
    <InlineData("postgres")>
    <InlineData("oracle")>
    <InlineData("mysql")>
    <InlineData("mariadb")>
    <InlineData("firebird")>
    Public Sub EnviaPedidosENotasDesdeODataFiltroComSeusItens(token As String)
        Executar(token)
        Assert.Equal({"P1:P1-1,P1-2", "P2:P2-1,P2-2"}, Recebido("pedidos", token, "identificador_do_pedido", "identificador_item_pedido"))
        Assert.Equal({"N1:N1-1,N1-2", "N2:N2-1"}, Recebido("notas", token, "identificador_da_nota", "identificador_item_nota"))
    End Sub

    <Fact>
    Public Sub SemDataFiltroEnviaOsUltimos15DiasEmLotesDe50()
        ' Recreates schema teste with empty copies of the four public views, since LIKE copies
        ' only the columns. It then adds 51 orders dated today, one order and one invoice 16 days
        ' old, and one invoice dated today, none of them with items.
        Using conexao As New NpgsqlConnection("Host=127.0.0.1;Username=erp;Password=erp;Database=erp")
            conexao.Open()
            Dim cmd = conexao.CreateCommand()
            cmd.CommandText = "DROP SCHEMA IF EXISTS teste CASCADE; CREATE SCHEMA teste;" &
                String.Concat({"PEDIDO", "PEDIDO_ITEM", "NOTA_FISCAL", "NOTA_FISCAL_ITEM"}.Select(Function(t) $" CREATE TABLE teste.VW_SIM_{t} (LIKE public.VW_SIM_{t});")) &
                " INSERT INTO teste.VW_SIM_PEDIDO (identificador_do_pedido, data_emissao) SELECT 'H' || n, @hoje FROM generate_series(1, 51) n;" &
                " INSERT INTO teste.VW_SIM_PEDIDO (identificador_do_pedido, data_emissao) VALUES ('ANTIGO', @antigo);" &
                " INSERT INTO teste.VW_SIM_NOTA_FISCAL (identificador_da_nota, data_de_emissao) VALUES ('HOJE', @hoje), ('ANTIGA', @antigo);"
            ' Today and 16 days back sit on either side of a 15-day window: H1 to H51 and HOJE
            ' must arrive, while ANTIGO and ANTIGA must not.
            cmd.Parameters.AddWithValue("hoje", Date.Today)
            cmd.Parameters.AddWithValue("antigo", Date.Today.AddDays(-16))
            cmd.ExecuteNonQuery()
        End Using
        Executar("sem-filtro")
        Dim pedidos = Recebido("pedidos", "sem-filtro", "identificador_do_pedido", "identificador_item_pedido")
        ' Each entry ends in ":" because no order has items; 51 orders in two files fits batches
        ' of at most 50.
        Assert.Equal(Enumerable.Range(1, 51).Select(Function(n) $"H{n}:").OrderBy(Function(s) s), pedidos)
        Assert.Equal(2, Lotes("pedidos", "sem-filtro").Length)
        Assert.Equal({"HOJE:"}, Recebido("notas", "sem-filtro", "identificador_da_nota", "identificador_item_nota"))
        ' These orders and invoices have no items: the left join's empty row is no item.
        Assert.All(Lotes("pedidos", "sem-filtro").Concat(Lotes("notas", "sem-filtro")).SelectMany(Function(f) JArray.Parse(File.ReadAllText(f))),
                   Sub(o) Assert.Empty(o("itens")))
    End Sub

    <Theory>
    <InlineData("recusado", "Erro ao obter dados de conexão.")>
    <InlineData("sem-tipo", "Configuração não encontrada.")>
    <InlineData("tipo-desconhecido", "Banco não possui rotinas implementadas. Verifique a configuração")>
    Public Sub ConfiguracaoInvalidaRegistraOErroENaoEnvia(token As String, mensagem As String)
        ' A bad config must leave its message in the log and no batch file for that token in
        ' recebidos.
        Assert.Contains(mensagem, Executar(token).Log)
        Assert.Empty(Directory.GetFiles(recebidos, $"*_{token}_*"))
    End Sub

    <Fact>
    Public Sub MariadbComSenhaErradaMostraOErroENaoEnvia()
        ' Unlike the config errors, this message is checked in standard output rather than in the
        ' log.
        Assert.Contains("Erro ao conectar com MariaDB: ", Executar("senha-errada").Saida)
        Assert.Empty(Directory.GetFiles(recebidos, "*_senha-errada_*"))
    End Sub
End Class
