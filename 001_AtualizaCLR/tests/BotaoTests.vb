Imports System.Data.SqlClient
Imports System.IO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' O botão "Atualizar Funções no Banco de Dados" contra o substituto do SQL Server
' (stubs/SqlServerStandIn), iniciado com sua semente (versão 3 das duas CLR) numa porta livre de
' 127.0.0.1, com o ARQID.TXT gravado onde o programa o lê.
Public Class BotaoTests
    Implements IDisposable

    ' A janela antes do servidor: se ela falhar, nenhum servidor fica sem Dispose.
    Private ReadOnly Janela As Form = Servidor_SQL.Abrir_Principal(GetType(Atualiza_CLR.Principal).Assembly)
    Private ReadOnly Servidor As New Servidor_SQL()

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Janela.Close()
        Finally
            Servidor.Dispose()
        End Try
    End Sub

    Private Function Controle(ByVal Nome As String) As Control
        Return Janela.Controls.Find(Nome, True)(0)
    End Function

    Private Function Clicar(ByVal Banco As String) As String
        Return Servidor_SQL.Clicar(Janela, Banco)
    End Function

    <Theory>
    <InlineData("Banco_Real", "S8_Real", "S8_Teste")>
    <InlineData("Banco_Testes", "S8_Teste", "S8_Real")>
    Public Sub Atualiza_O_Banco_Escolhido_E_Apaga_As_DLLs(ByVal Botao As String, ByVal Banco As String, ByVal Outro As String)
        Assert.Equal("CLR Financeiro atualizada." & vbNewLine & "CLR Movimento Atualizada.", Clicar(Botao))
        Assert.Equal("4", Servidor.Consultar(Banco, "Versao_Financeiro"))
        Assert.Equal("5", Servidor.Consultar(Banco, "Versao_Movimento"))
        Assert.Equal("8023", Servidor.Consultar(Banco, "Retorna_Permissao_Teste"))
        Assert.Equal("3", Servidor.Consultar(Outro, "Versao_Financeiro"))
        Assert.Equal("3", Servidor.Consultar(Outro, "Versao_Movimento"))
        For Each Dll As String In {"CLR_Teste.dll", "Shop8_CLR_Financeiro.dll", "Shop8_CLR_Movimento.dll"}
            Assert.False(File.Exists(Path.Combine(Application.StartupPath, Dll)), Dll)
        Next
    End Sub

    <Fact>
    Public Sub Banco_Ja_Atualizado_Nao_E_Reinstalado()
        Clicar("Banco_Real")
        Assert.Equal("Este banco de dados já está atualizado.", Clicar("Banco_Real"))
        Assert.Equal("4", Servidor.Consultar("S8_Real", "Versao_Financeiro"))
        Assert.Equal("5", Servidor.Consultar("S8_Real", "Versao_Movimento"))
    End Sub

    <Fact>
    Public Sub Falha_Na_Transacao_Desfaz_E_Deixa_A_Instalacao_Anterior()
        ' A semente sem Retorna_Numero_Recibo: o Drop dentro da transação do Financeiro falha.
        Servidor.Consultar("S8_Real", "Drop procedure dbo.Retorna_Numero_Recibo")
        Assert.StartsWith("Erro ao apagar procedure Retorna_Numero_Recibo.", Clicar("Banco_Real"))
        ' Abre_Dia_Caixa, apagado na transação antes da falha, voltou com o rollback.
        Servidor.Consultar("S8_Real", "Drop procedure dbo.Abre_Dia_Caixa")
        ' Com o erro do Financeiro o Movimento não é tentado.
        Assert.Equal("3", Servidor.Consultar("S8_Real", "Versao_Movimento"))
    End Sub

    <Fact>
    Public Sub Erro_Ao_Gravar_A_Assembly_Do_Financeiro_Libera_O_Botao()
        ' Uma pasta com o nome da DLL: a gravação do Financeiro falha antes da transação.
        Dim Pasta As String = Path.Combine(Application.StartupPath, "Shop8_CLR_Financeiro.dll")
        Directory.CreateDirectory(Pasta)
        Try
            Assert.StartsWith("Erro ao gravar a assembly Shop8_CLR_Financeiro.dll.", Clicar("Banco_Real"))
            Assert.True(Controle("B_Atualizar").Enabled)
            Assert.Equal(Cursors.Default, Janela.Cursor)
            Assert.Equal("3", Servidor.Consultar("S8_Real", "Versao_Movimento"))
        Finally
            Directory.Delete(Pasta)
        End Try
    End Sub

    <Fact>
    Public Sub Resposta_Errada_Do_Teste_Para_Antes_De_Reinstalar()
        ' Quando o programa vai verificar o teste, o procedimento passa a responder outra coisa ("3").
        AddHandler Controle("Mensagem").TextChanged,
            Sub(Rotulo As Object, e As EventArgs)
                If CType(Rotulo, Control).Text <> "Verificando teste ..." Then Exit Sub
                Servidor.Consultar("S8_Real", "drop procedure dbo.Retorna_Permissao_Teste")
                Servidor.Consultar("S8_Real", "CREATE PROCEDURE [dbo].[Retorna_Permissao_Teste] WITH EXECUTE AS CALLER AS EXTERNAL NAME [Shop8_CLR_Financeiro].[Shop8_CLR_Financeiro.StoredProcedures].[Versao_Financeiro]")
            End Sub
        Assert.Equal("Erro ao verificar procedure. Processo não foi completado.", Clicar("Banco_Real"))
        Assert.Equal("3", Servidor.Consultar("S8_Real", "Versao_Financeiro"))
        Assert.Equal("3", Servidor.Consultar("S8_Real", "Versao_Movimento"))
    End Sub

End Class
