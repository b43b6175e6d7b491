Imports System.Data.SqlClient
Imports System.IO

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' O botão "Instala Funções no Banco de Dados Versão 3" contra o substituto do SQL Server
' (stubs/SqlServerStandIn, ver 001_AtualizaCLR/tests/Servidor_SQL.vb). O banco sai da versão 3 da
' semente pelo próprio AtualizaCLR, como o usuário faria.
Public Class BotaoTests
    Implements IDisposable

    ' A janela antes do servidor: se ela falhar, nenhum servidor fica sem Dispose.
    Private ReadOnly Janela As Form = Servidor_SQL.Abrir_Principal(GetType(Desatualiza_CLR.Principal).Assembly)
    Private ReadOnly Servidor As New Servidor_SQL()

    ''' <summary>
    ''' xUnit builds a new BotaoTests for each test and calls Dispose after it, so every test starts
    ''' with its own window and server. The Finally disposes the server even when closing the window
    ''' throws.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Janela.Close()
        Finally
            Servidor.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Runs Atualiza_CLR on the chosen radio button and requires both assemblies to report success.
    ''' Afterwards Financeiro answers version 4 and Movimento answers 5, which the asserts in the
    ''' tests rely on. The window is closed even when the assert fails.
    ''' </summary>
    Private Sub Atualizar(ByVal Banco As String)
        Dim Atualiza As Form = Servidor_SQL.Abrir_Principal(GetType(Atualiza_CLR.Principal).Assembly)
        Try
            Assert.Equal("CLR Financeiro atualizada." & vbNewLine & "CLR Movimento Atualizada.", Servidor_SQL.Clicar(Atualiza, Banco))
        Finally
            Atualiza.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Each row gives the radio button, the database it selects and the other database. Both
    ''' databases are raised first, so the test shows that only the chosen one returns to 3. For
    ''' Banco_Testes, S8_Teste reads 3 and 3 while S8_Real keeps 4 and 5.
    ''' </summary>
    <Theory>
    <InlineData("Banco_Real", "S8_Real", "S8_Teste")>
    <InlineData("Banco_Testes", "S8_Teste", "S8_Real")>
    Public Sub Volta_O_Banco_Escolhido_A_Versao_3_E_Apaga_As_DLLs(ByVal Botao As String, ByVal Banco As String, ByVal Outro As String)
        Atualizar("Banco_Real")
        Atualizar("Banco_Testes")
        Assert.Equal("CLR Atualizada.", Servidor_SQL.Clicar(Janela, Botao))
        Assert.Equal("3", Servidor.Consultar(Banco, "Versao_Financeiro"))
        Assert.Equal("3", Servidor.Consultar(Banco, "Versao_Movimento"))
        Assert.Equal("8023", Servidor.Consultar(Banco, "Retorna_Permissao_Teste"))
        Assert.Equal("4", Servidor.Consultar(Outro, "Versao_Financeiro"))
        Assert.Equal("5", Servidor.Consultar(Outro, "Versao_Movimento"))
        ' The DLL name is passed as the assert message, so a failure says which file remained next
        ' to the executable.
        For Each Dll As String In {"CLR_Teste.dll", "Shop8_CLR_Financeiro.dll", "Shop8_CLR_Movimento.dll"}
            Assert.False(File.Exists(Path.Combine(Application.StartupPath, Dll)), Dll)
        Next
    End Sub

    <Fact>
    Public Sub Banco_Ja_Na_Versao_3_Nao_E_Reinstalado()
        Servidor.Consultar("S8_Real", "Drop procedure dbo.Retorna_Nota")
        ' Sem Retorna_Nota uma reinstalação do Movimento falharia: a mensagem mostra que não houve.
        Assert.Equal("Este banco de dados já está executando a versão 3.", Servidor_SQL.Clicar(Janela, "Banco_Real"))
        Assert.Equal("3", Servidor.Consultar("S8_Real", "Versao_Movimento"))
    End Sub

    <Fact>
    Public Sub Falha_Na_Transacao_Desfaz_E_Deixa_A_Instalacao_Anterior_Respondendo()
        ' Raising S8_Real to 4 and 5 gives the button something to reinstall. Dropping
        ' Retorna_Nota then makes the reinstall fail at its drop step, and the message joins the
        ' program's text with the server's error.
        Atualizar("Banco_Real")
        Servidor.Consultar("S8_Real", "Drop procedure dbo.Retorna_Nota")
        Assert.StartsWith("Erro ao apagar procedure Retorna_Nota.Cannot drop the procedure 'dbo.Retorna_Nota'",
                          Servidor_SQL.Clicar(Janela, "Banco_Real"))
        ' Both versions answer as before the click, so the failed transaction left the earlier
        ' installation working.
        Assert.Equal("5", Servidor.Consultar("S8_Real", "Versao_Movimento"))
        Assert.Equal("3", Servidor.Consultar("S8_Real", "Versao_Financeiro"))
    End Sub

    <Fact>
    Public Sub Resposta_Errada_Do_Teste_Para_Antes_De_Reinstalar()
        Atualizar("Banco_Real")
        ' Quando o programa vai verificar o teste, o procedimento passa a responder outra coisa ("4").
        AddHandler Janela.Controls.Find("Mensagem", True)(0).TextChanged,
            Sub(Rotulo As Object, e As EventArgs)
                ' The handler runs on every change of the Mensagem text and acts only at the
                ' verification step. There it rebinds the test procedure to Versao_Financeiro,
                ' which answers 4.
                If CType(Rotulo, Control).Text <> "Verificando teste ..." Then Exit Sub
                Servidor.Consultar("S8_Real", "drop procedure dbo.Retorna_Permissao_Teste")
                Servidor.Consultar("S8_Real", "CREATE PROCEDURE [dbo].[Retorna_Permissao_Teste] WITH EXECUTE AS CALLER AS EXTERNAL NAME [Shop8_CLR_Financeiro].[Shop8_CLR_Financeiro.StoredProcedures].[Versao_Financeiro]")
            End Sub
        Assert.Equal("Erro ao verificar procedure. Processo não foi completado.", Servidor_SQL.Clicar(Janela, "Banco_Real"))
        ' Versions 4 and 5 remain, so the wrong answer stopped the program before anything was
        ' reinstalled.
        Assert.Equal("4", Servidor.Consultar("S8_Real", "Versao_Financeiro"))
        Assert.Equal("5", Servidor.Consultar("S8_Real", "Versao_Movimento"))
    End Sub

    <Fact>
    Public Sub Erro_Na_Verificacao_Depois_Do_Commit_Termina_Na_Mensagem_Do_Programa()
        ' Quando o programa vai verificar o teste, o procedimento já não existe.
        AddHandler Janela.Controls.Find("Mensagem", True)(0).TextChanged,
            Sub(Rotulo As Object, e As EventArgs)
                If CType(Rotulo, Control).Text = "Verificando teste ..." Then Servidor.Consultar("S8_Real", "drop procedure dbo.Retorna_Permissao_Teste")
            End Sub
        Assert.StartsWith("Erro ao criar Procedure. - ", Servidor_SQL.Clicar(Janela, "Banco_Real"))
        Assert.True(Janela.Controls.Find("B_Atualizar", True)(0).Enabled)
    End Sub

    <Fact>
    Public Sub Senha_Errada_Termina_Na_Mensagem_Do_Programa()
        ' Gravar_ARQID("errada") makes the program log in with a wrong password. The expected
        ' text, with two spaces before the line break, is the program's message followed by the
        ' server's login error.
        Servidor.Gravar_ARQID("errada")
        Dim Mensagem As String = Servidor_SQL.Clicar(Janela, "Banco_Real")
        Assert.StartsWith("Erro ao abrir o banco de dados  " & vbCrLf & "Login failed for user 'sa'.", Mensagem)
    End Sub

End Class
