Imports System.IO
Imports Xunit

' Each test calls trunca042007 as the portal does, against the database of db/setup.sh filled
' with the rows of db/dados.sql.
Public Class Testes

    ''' <summary>
    ''' Lazy runs CarregarDados at most once per process, whichever test is built first. With the
    ''' default thread-safe mode, a load that throws is cached, so every later test fails on the
    ''' same exception instead of reloading.
    ''' </summary>
    Private Shared ReadOnly Carregado As New Lazy(Of Boolean)(AddressOf CarregarDados)
    ''' <summary>
    ''' These are the sql.ini lines for tests that expect the professional-course data (class TP2,
    ''' student 501). Servidor counts here because usawingasql is True, as
    ''' SqlIni_ServidorSoEUsadoComUsawingasql requires.
    ''' </summary>
    Private Shared ReadOnly Profissional As String() = {"Servidor=localhost", "usawingasql=True", "Servidorprofissional=localhost"}
    ''' <summary>
    ''' xUnit builds a new Testes for each test case, so each case also gets its own trunca042007.
    ''' </summary>
    Private ReadOnly t As New trunca042007()

    Public Sub New()
        Assert.True(Carregado.Value)
    End Sub

    Private Shared Function CarregarDados() As Boolean
        Using ligacao As New Npgsql.NpgsqlConnection("Host=localhost;Username=Trunca;Database=valretec")
            ligacao.Open()
            ' The whole script goes as one command text; Npgsql runs its statements in order.
            Using comando As New Npgsql.NpgsqlCommand(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "dados.sql")), ligacao)
                comando.ExecuteNonQuery()
            End Using
        End Using
        Return True
    End Function

    ' A new folder for caminho, with a sql.ini of these lines when any are given.
    Private Shared Function Caminho(ParamArray ini As String()) As String
        ' A random name gives each call a fresh, empty folder. Without ini lines no sql.ini exists
        ' there, which is how the tests ask for the default configuration.
        Dim pasta As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(pasta)
        If ini.Length > 0 Then File.WriteAllLines(Path.Combine(pasta, "sql.ini"), {"[Configuracao]"}.Concat(ini))
        Return pasta
    End Function

    ''' <summary>
    ''' Flattens a list into one string: fields are joined by | and items by ;, so a single
    ''' Assert.Equal checks every value and the order. For example, items {1,"A"} and {2,"B"} give
    ''' "1|A;2|B", and a Nothing field becomes an empty piece.
    ''' </summary>
    Private Shared Function Texto(Of T)(ByVal lista As IEnumerable(Of T), ByVal campos As Func(Of T, Object())) As String
        Return String.Join(";", lista.Select(Function(item) String.Join("|", campos(item))))
    End Function

    <Fact>
    Public Sub ListaEstabelecimentos_JuntaAsDuasTabelasUmaVezCadaSemNomesVazios()
        Dim r As clEstabelecimentos = t.ListaEstabelecimentos(Caminho())
        Assert.Equal("", r.MSG)
        ' Three establishments are expected, each once, in this order.
        Assert.Equal("401234|Escola Secundária do Vale;401235|Escola Básica do Monte;401236|Jardim de Infância da Ponte",
                     Texto(r.ListaEstabelecimentos, Function(e) {e.ID_Estabelecimento, e.Estabelecimento}))
        ' Escola is filled from the first establishment listed.
        Assert.Equal("401234|do Vale|geral@vale.example", String.Join("|", r.Escola.Codigo_Escola, r.Escola.Nome_escola, r.Escola.Mail_Escola))
    End Sub

    <Theory>
    <InlineData("R", "10|A|S|2|True|False|True|401234;11|B|S|0|False|False|False|401234;5|A|2|0|True|True|True|401235;0|Grupo A - Sala 1|Pré|1|True|True|True|401236")>
    <InlineData("V", "8|V|3|1|True|True|False|401235;5|A|2|0|True|True|True|401235")>
    <InlineData("n", "9|N1|3|2|False|True|False|401234")>
    <InlineData("P", "11|P1|S|1|True|False|True|401234")>
    Public Sub ListaTurmas_CadaRegimeComCicloAlunosEConsultaWeb(ByVal regime As String, ByVal esperado As String)
        Dim r As clTurmas = t.ListaTurmas_2_3_S_P_N("", "", Caminho(), regime)
        Assert.Equal("", r.MSG)
        Assert.Equal(esperado, Texto(r.ListaTurmas, Function(c) {c.Ano_Ciclo, c.Turma, c.Ciclo, c.NAlunos, c.ConsultaWeb1, c.ConsultaWeb2, c.ConsultaWeb3, c.ID_Estabelecimento}))
        ' Escola stays the first establishment even when the classes listed come from several.
        Assert.Equal("401234|Escola Secundária do Vale|geral@vale.example", String.Join("|", r.Escola.Codigo_Escola, r.Escola.Nome_escola, r.Escola.Mail_Escola))
    End Sub

    <Theory>
    <InlineData("9", "N1", "N", False, "9|N1")>
    <InlineData("", "N1", "N", False, "9|N1")>
    <InlineData("11", "P1", "P", False, "11|P1")>
    <InlineData("11", "", "P", False, "11|P1")>
    <InlineData("", "P1", "P", False, "11|P1")>
    <InlineData("", "", "P", True, "11|TP2")>
    <InlineData("11", "TP2", "P", True, "11|TP2")>
    Public Sub ListaTurmas_FiltrosEServidorProfissional(ByVal ano As String, ByVal turma As String, ByVal regime As String, ByVal comIni As Boolean, ByVal esperado As String)
        Dim r As clTurmas = t.ListaTurmas_2_3_S_P_N(ano, turma, If(comIni, Caminho(Profissional), Caminho()), regime)
        Assert.Equal("", r.MSG)
        Assert.Equal(esperado, Texto(r.ListaTurmas, Function(c) {c.Ano_Ciclo, c.Turma}))
        Assert.Equal("401234", r.Escola.Codigo_Escola)
    End Sub

    <Fact>
    Public Sub ListaAlunos_RegularComAnoETurmaSeparadosEDadosDoAluno()
        Dim r As clAlunos = t.ListaAlunos_2_3_S_P_N("", "", "R", Caminho())
        Assert.Equal("", r.MSG)
        ' The expected Ano values keep their leading spaces, ten characters wide, except the "0"
        ' row. Changing how Ano is read or trimmed breaks this comparison.
        Assert.Equal("        10|A|101;        10|A|102;        11|B|103;         5|A|201;0|Grupo A - Sala 1|202", Texto(r.ListaAlunos, Function(a) {a.Ano, a.Turma, a.NUMERO}))
        Dim ana As subclAluno = r.ListaAlunos(0)
        Assert.Equal("401234|Ana Sousa|12345678|4700045|Braga|M|910000011|4700045|Braga|A|True|False|False",
                     String.Join("|", ana.ID_Estabelecimento, ana.NOME, ana.BI, ana.ID_Codigo_Postal, ana.Localidade, ana.EncEdu, ana.TelefoneEnc,
                                 ana.ID_Codigo_Postal_Enc, ana.LocalidadeEnc, ana.Escalao_Ase, ana.Id_AusentarLivre, ana.Id_AusentarAlmoco, ana.Id_AusentarUltimo))
        Dim bruno As subclAluno = r.ListaAlunos(1)
        ' The second student's guardian address comes back with an empty Escalao_Ase, so an absent
        ' value must be returned as empty text.
        Assert.Equal("Rua Velha, 3|4700045|Braga|", String.Join("|", bruno.ResidenciaEnc, bruno.ID_Codigo_Postal_Enc, bruno.LocalidadeEnc, bruno.Escalao_Ase))
        Assert.Equal("401234|Escola Secundária do Vale|geral@vale.example", String.Join("|", r.Escola.Codigo_Escola, r.Escola.Nome_escola, r.Escola.Mail_Escola))
    End Sub

    <Theory>
    <InlineData("10", "A", "R", False, "        10|A|R|101;        10|A|R|102")>
    <InlineData("", "", "V", False, "         8|V|V|104;         5|A|R|201;0|Grupo A - Sala 1|R|202")>
    <InlineData("", "", "N", False, "9|N1|N|301;9|N1|N|302")>
    <InlineData("9", "N1", "N", False, "9|N1|N|301;9|N1|N|302")>
    <InlineData("", "", "P", False, "11|P1|N|401")>
    <InlineData("11", "", "P", False, "11|P1|N|401")>
    <InlineData("11", "P1", "P", False, "11|P1|N|401")>
    <InlineData("", "", "P", True, "11|TP2|P|501")>
    <InlineData("11", "TP2", "P", True, "11|TP2|P|501")>
    Public Sub ListaAlunos_CadaRegimeEFiltro(ByVal ano As String, ByVal turma As String, ByVal regime As String, ByVal comIni As Boolean, ByVal esperado As String)
        Dim r As clAlunos = t.ListaAlunos_2_3_S_P_N(ano, turma, regime, If(comIni, Caminho(Profissional), Caminho()))
        Assert.Equal("", r.MSG)
        Assert.Equal(esperado, Texto(r.ListaAlunos, Function(a) {a.Ano, a.Turma, a.Regime, a.NUMERO}))
    End Sub

    <Fact>
    Public Sub ListaFaltasAluno_AnoCorrenteDaBaseGeral()
        ' Only absences of the current school year are expected for student 101.
        Dim r As clFaltas = t.ListaFaltasAluno(101, Caminho())
        Assert.Equal("", r.MSG)
        Assert.Equal("101|Matemática|Mat|I|2|1|2025-10-06;101|Português|Port|J|3|2|2026-01-12",
                     Texto(r.ListaFaltas, Function(f) {f.NUMERO, f.Disciplina, f.DisciplinaReduzido, f.Falta, f.Tempo, f.Periodo, f.Data.ToString("yyyy-MM-dd")}))
    End Sub

    <Fact>
    Public Sub ListaFaltasAluno_DaBaseProfissionalComPeriodoPelasDatasSeaTiver()
        Dim r As clFaltas = t.ListaFaltasAluno(501, Caminho(Profissional))
        Assert.Equal("", r.MSG)
        ' The professional base adds the year in brackets to the subject names. The test name
        ' expects Periodo to come from the dates when the base has them.
        Assert.Equal("501|Física e Química ( 2º Ano)|FQ ( 2º Ano)|I|2|2|2026-02-10",
                     Texto(r.ListaFaltas, Function(f) {f.NUMERO, f.Disciplina, f.DisciplinaReduzido, f.Falta, f.Tempo, f.Periodo, f.Data.ToString("yyyy-MM-dd")}))
        ' With the same professional ini, a student of the general base (102) is still found
        ' there.
        Dim geral As clFaltas = t.ListaFaltasAluno(102, Caminho(Profissional))
        Assert.Equal("", geral.MSG)
        Assert.Equal("102|Mat|I|1", Texto(geral.ListaFaltas, Function(f) {f.NUMERO, f.DisciplinaReduzido, f.Falta, f.Periodo}))
    End Sub

    ' Licenças is empty, so every function behind the licence check refuses and hands back no data.
    <Theory>
    <InlineData("IdentAluno")>
    <InlineData("AlunoRegime")>
    <InlineData("GerarNF_Aluno_2_3_SDiurno")>
    <InlineData("GerarNF_Aluno_2_3_SDiurnoVocacional")>
    <InlineData("GerarNF_Aluno_2_3_SNocturno")>
    <InlineData("Lista_AnosLectivos_RegBio_2_3_S_P_N")>
    <InlineData("GerarNF_Aluno_Profissional")>
    Public Sub FuncoesComLicenca_RecusamSemLicenca(ByVal funcao As String)
        ' CallByName late-binds, so one theory covers seven methods, each called with a Long
        ' number and a folder. A result is either the refusal text itself or an object with MSG.
        Dim r As Object = CallByName(t, funcao, CallType.Method, 101L, Caminho())
        If TypeOf r Is String Then
            Assert.Equal("Licença Inválida ou inexistente!", r)
        Else
            Assert.Equal("Licença Inválida ou inexistente!", r.MSG)
            ' Reflection picks the one property named Lista… or Aluno. Single throws when there
            ' are none or several, so each result type must have exactly one.
            Dim dados As Object = r.GetType().GetProperties().Where(Function(p) p.Name.StartsWith("Lista") OrElse p.Name = "Aluno").Single().GetValue(r, Nothing)
            Assert.True(dados Is Nothing OrElse CType(dados, ICollection).Count = 0)
        End If
    End Sub

    <Fact>
    Public Sub SqlIni_ServidorSoEUsadoComUsawingasql()
        ' With usawingasql=True a Servidor that leads nowhere makes the call fail. The failure
        ' must come back in MSG, starting "Mensagem: ", not as an exception.
        Dim usado As clEstabelecimentos = t.ListaEstabelecimentos(Caminho("Servidor=/nao/existe", "usawingasql=True"))
        Assert.StartsWith("Mensagem: ", usado.MSG)
        Dim ignorado As clEstabelecimentos = t.ListaEstabelecimentos(Caminho("Servidor=/nao/existe", "usawingasql=False"))
        Assert.Equal("", ignorado.MSG)
        Assert.Equal(3, ignorado.ListaEstabelecimentos.Count)
        ' A different Utilizador is used for the login, and an unknown one fails the same way.
        Dim outroLogin As clEstabelecimentos = t.ListaEstabelecimentos(Caminho("Utilizador=ninguem"))
        Assert.StartsWith("Mensagem: ", outroLogin.MSG)
    End Sub

    ' The server sessions of the login Trunca still open once the pools have let go of the idle ones.
    Private Shared Function LigacoesAbertas() As Long
        ' Clearing the pools closes idle pooled connections, so only sessions still held are
        ' counted. The loop polls up to 20 times, 100 ms apart, because the server may list a
        ' session briefly after the client lets go.
        Npgsql.NpgsqlConnection.ClearAllPools()
        Using ligacao As New Npgsql.NpgsqlConnection("Host=localhost;Username=Trunca;Database=valretec;Pooling=false")
            ligacao.Open()
            Using comando As New Npgsql.NpgsqlCommand("SELECT count(*) FROM pg_stat_activity WHERE usename = 'Trunca' AND pid <> pg_backend_pid()", ligacao)
                For tentativa As Integer = 1 To 20
                    Dim abertas As Long = CLng(comando.ExecuteScalar())
                    If abertas = 0 OrElse tentativa = 20 Then Return abertas
                    Threading.Thread.Sleep(100)
                Next
            End Using
        End Using
        Return -1
    End Function

    <Fact>
    Public Sub Ligacao_FechadaNoFimDeCadaChamadaComOuSemErro()
        ' The count after the calls must equal the count before, including the "1x" call that
        ' fails, so connections must close on error paths too.
        Dim antes As Long = LigacoesAbertas()
        t.ListaEstabelecimentos(Caminho())
        t.ListaTurmas_2_3_S_P_N("", "", Caminho(), "R")
        t.ListaTurmas_2_3_S_P_N("1x", "", Caminho(), "R")
        t.ListaFaltasAluno(101, Caminho())
        t.ListaFaltasAluno(501, Caminho(Profissional))
        Assert.Equal(antes, LigacoesAbertas())
    End Sub

    <Fact>
    Public Sub FiltroSemResultados_DaAMensagemEmVezDaLista()
        ' A filter that matches nothing gives a message and an empty list rather than an error.
        Dim alunos As clAlunos = t.ListaAlunos_2_3_S_P_N("12", "", "P", Caminho())
        Assert.Equal("Não existem alunos matriculados no presente ano lectivo!", alunos.MSG)
        Assert.Empty(alunos.ListaAlunos)
        Dim nenhuma As clFaltas = t.ListaFaltasAluno(999, Caminho())
        Assert.Equal("Não existem faltas para este aluno no presente ano lectivo!", nenhuma.MSG)
        ' Numero echoes the number asked for even when there are no absences.
        Assert.Equal(999, nenhuma.Numero)
    End Sub

    <Fact>
    Public Sub RegimeDesconhecido_NaoListaNada()
        ' An unknown regime is treated differently by the two calls: students give the no-students
        ' message, while classes give an empty MSG and an empty list but still fill Escola.
        Dim alunos As clAlunos = t.ListaAlunos_2_3_S_P_N("", "", "X", Caminho())
        Assert.Equal("Não existem alunos matriculados no presente ano lectivo!", alunos.MSG)
        Assert.Empty(alunos.ListaAlunos)
        Dim turmas As clTurmas = t.ListaTurmas_2_3_S_P_N("", "", Caminho(), "X")
        Assert.Equal("", turmas.MSG)
        Assert.Empty(turmas.ListaTurmas)
        Assert.Equal("Escola Secundária do Vale", turmas.Escola.Nome_escola)
    End Sub

    <Fact>
    Public Sub ErroNumaConsulta_VoltaNaMensagem()
        ' "1x" as the year makes a query fail. The error goes into MSG, the list stays empty and
        ' Escola keeps an empty code.
        Dim r As clAlunos = t.ListaAlunos_2_3_S_P_N("1x", "", "R", Caminho())
        Assert.StartsWith("Mensagem: ", r.MSG)
        Assert.Empty(r.ListaAlunos)
        Assert.Equal("", r.Escola.Codigo_Escola)
    End Sub

End Class
