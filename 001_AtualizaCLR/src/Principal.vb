' Checks that the chosen SQL Server database accepts CLR code, then rebuilds the movement
' assembly. Atualiza_Movimento drops a test procedure and assembly and calls
' Gravar_Assembly_Teste. In one transaction it then creates the assembly from a DLL in the startup
' folder, binds a procedure to it and adds three extended properties, and commits. It runs the
' procedure and checks the result. Only on success does it call Recria_S8_CLR_Movimento and delete
' the two DLLs. Every early exit restores the button and the cursor.
Imports System.Data.SqlClient
Imports System.IO

Partial Public Class Principal

    ''' <summary>
    ''' Set by Atualiza_Movimento to the connection string returned for the database picked by
    ''' Banco_Real.
    ''' </summary>
    Dim Glob_Conexão As String
    Dim Glob_Conexão_Teste As String

    ''' <summary>
    ''' Reset to False when Atualiza_Movimento starts and read right after Gravar_Assembly_Teste;
    ''' True there ends the run before anything is created.
    ''' </summary>
    Dim Glob_Erro As Boolean = False
    Dim Glob_Atualizou_Movimento As Boolean = False
    Dim Glob_Atualizou_Financeiro As Boolean = False

    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Runs the steps strictly in order: open, drop, write test assembly, create inside a
    ''' transaction, commit, verify, recreate. Each step depends on the ones before it.
    ''' </summary>
    Private Sub Atualiza_Movimento()
        Dim Sql_Conexão As New SqlConnection
        Dim Sql_Comando As New SqlCommand
        Dim Comando As String
        Dim Retorno_Produto As String

        Dim Senha As String = ""
        Dim Nome_Servidor As String = ""


        Mensagem.Text = ""
        ' The button stays disabled for the whole run. Every exit path re-enables it and resets
        ' the cursor, so any new exit must do the same.
        B_Atualizar.Enabled = False
        Me.Cursor = Cursors.WaitCursor

        Glob_Erro = False


        'Abrir a conexão com o Banco de dados
        If Banco_Real.Checked = True Then
            ' Checked selects "S8_Real", otherwise "S8_Teste". Whatever Abre_ARQID returns is used
            ' as the connection string.
            Glob_Conexão = Funcoes_Banco_Dados_JaltaRio.Abre_ARQID("S8_Real", Application.StartupPath(), Senha, Nome_Servidor, 30)
        Else
            Glob_Conexão = Funcoes_Banco_Dados_JaltaRio.Abre_ARQID("S8_Teste", Application.StartupPath(), Senha, Nome_Servidor, 30)
        End If
        ' If the connection fails to open, the error is shown twice (message box and label) and
        ' nothing else runs.
        Try
            Sql_Conexão.ConnectionString = Glob_Conexão
            Sql_Conexão.Open()
        Catch ex As Exception
            MsgBox(ex.Message)
            Mensagem.Text = "Erro ao abrir o banco de dados  " & vbNewLine & ex.Message
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        ' These drops have empty catches so that a first run, where the objects do not exist yet,
        ' still continues. The procedure is dropped first because SQL Server will not drop an
        ' assembly that a procedure still references.
        Try
            Sql_Comando.Connection = Sql_Conexão
            Sql_Comando.CommandText = "drop procedure dbo.Retorna_Permissão"
            Sql_Comando.CommandType = CommandType.Text
            Sql_Comando.ExecuteNonQuery()
        Catch ex As Exception

        End Try
        Try
            Sql_Comando = New SqlCommand
            Sql_Comando.Connection = Sql_Conexão
            Sql_Comando.CommandText = "drop assembly Projeto_Teste"
            Sql_Comando.CommandType = CommandType.Text
            Sql_Comando.ExecuteNonQuery()
        Catch ex As Exception

        End Try

        ' Gravar_Assembly_Teste reports failure only through Glob_Erro.
        Gravar_Assembly_Teste()
        If Glob_Erro = True Then
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End If

        '================================== Tentar criar Assembly de teste

        Mensagem.Text = "Testando permissões..."
        Application.DoEvents()
        Dim Transação_SQL As SqlTransaction
        ' Groups the assembly, the procedure and the three properties. Any failure rolls back all
        ' of them, so no partly registered procedure is left behind.
        Transação_SQL = Sql_Conexão.BeginTransaction

        Try
            Sql_Comando = New SqlCommand
            Sql_Comando.Connection = Sql_Conexão
            Sql_Comando.Transaction = Transação_SQL

            ' Single quotes in the folder are doubled so the T-SQL literal stays intact, e.g.
            ' C:\It's\App becomes C:\It''s\App.
            Sql_Comando.CommandText = "create assembly Projeto_Teste from '" + Application.StartupPath().Replace("'", "''") + "\Projeto_Teste.dll'"
            Sql_Comando.CommandType = CommandType.Text
            Sql_Comando.ExecuteNonQuery()
        Catch ex As Exception
            MsgBox(ex.Message)

            Mensagem.Text = "Erro ao criar assembly de teste. - " + ex.Message

            Transação_SQL.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        '---------------------------------------
        'Nova procedure

        Mensagem.Text = "Criando uma procedure de teste..."
        Application.DoEvents()


        Try
            ' No space is needed before WITH because the closing bracket ends the name. EXTERNAL
            ' NAME binds the procedure to assembly, class and method.
            Comando = "CREATE PROCEDURE [dbo].[Retorna_Permissão]" + "WITH EXECUTE AS CALLER"
            Comando = Comando + " AS EXTERNAL NAME [Projeto_Teste].[Projeto_Teste.StoredProcedures].[Retorna_Permissão] "


            Sql_Comando = New SqlCommand
            Sql_Comando.Connection = Sql_Conexão
            Sql_Comando.Transaction = Transação_SQL

            Sql_Comando.CommandText = Comando
            Sql_Comando.CommandType = CommandType.Text
            Sql_Comando.ExecuteNonQuery()
        Catch ex As Exception
            MsgBox(ex.Message)
            Mensagem.Text = "Erro ao criar Procedure. - " + ex.Message

            Transação_SQL.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default

            Exit Sub
        End Try

        Mensagem.Text = "Criando uma procedure de teste (2) ..."
        Application.DoEvents()


        Try
            ' Each of the three property calls must succeed. The procedure drop above also removes
            ' its properties, so they do not clash on a rerun.
            Comando = " sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Permissão' "


            Sql_Comando = New SqlCommand
            Sql_Comando.Connection = Sql_Conexão
            Sql_Comando.Transaction = Transação_SQL

            Sql_Comando.CommandText = Comando
            Sql_Comando.CommandType = CommandType.Text
            Sql_Comando.ExecuteNonQuery()
        Catch ex As Exception
            MsgBox(ex.Message)
            Mensagem.Text = "Erro ao criar Procedure. - " + ex.Message

            Transação_SQL.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default

            Exit Sub
        End Try


        Mensagem.Text = "Criando uma procedure de teste (3) ..."
        Application.DoEvents()


        Try
            Comando = "  sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Classe_Stored_Procedure.vb' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Permissão' "

            Sql_Comando = New SqlCommand
            Sql_Comando.Connection = Sql_Conexão
            Sql_Comando.Transaction = Transação_SQL

            Sql_Comando.CommandText = Comando
            Sql_Comando.CommandType = CommandType.Text
            Sql_Comando.ExecuteNonQuery()
        Catch ex As Exception
            MsgBox(ex.Message)
            Mensagem.Text = "Erro ao criar Procedure. - " + ex.Message

            Transação_SQL.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default

            Exit Sub
        End Try


        Mensagem.Text = "Criando uma procedure de teste (4) ..."
        Application.DoEvents()
        Try
            Comando = "  sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=10 ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Permissão' "

            Sql_Comando = New SqlCommand
            Sql_Comando.Connection = Sql_Conexão
            Sql_Comando.Transaction = Transação_SQL

            Sql_Comando.CommandText = Comando
            Sql_Comando.CommandType = CommandType.Text
            Sql_Comando.ExecuteNonQuery()
        Catch ex As Exception
            MsgBox(ex.Message)
            Mensagem.Text = "Erro ao criar Procedure. - " + ex.Message

            Transação_SQL.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default

            Exit Sub
        End Try

        Mensagem.Text = "Gravando os dados no Banco..."
        Application.DoEvents()
        ' Commit happens before verification, so the check runs against the stored objects.
        Transação_SQL.Commit()

        '---------------------------------------
        ' Verificar se funcionou a nova Rotina.

        Mensagem.Text = "Verificando teste ..."
        Application.DoEvents()


        Try
            ' With CommandType.Text, a bare procedure name is executed as a call to that
            ' procedure.
            Comando = "Retorna_Permissão"
            Sql_Comando = New SqlCommand
            Sql_Comando.Connection = Sql_Conexão
            Sql_Comando.Transaction = Transação_SQL
            Sql_Comando.CommandText = Comando
            Sql_Comando.CommandType = CommandType.Text
            ' ExecuteScalar reads the first column of the first row. Anything other than the
            ' string "8006", including no row at all, stops the run.
            Retorno_Produto = CStr(Sql_Comando.ExecuteScalar)
            If Retorno_Produto <> "8006" Then
                Mensagem.Text = "Erro ao verificar procedure. Processo não foi completado."
                B_Atualizar.Enabled = True
                Me.Cursor = Cursors.Default
                Exit Sub
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
            Mensagem.Text = "Erro ao criar Procedure. - " + ex.Message

            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default

            Exit Sub
        End Try


        'fechar conexão com o Banco de Dados
        Sql_Conexão.Close()
        ' The connection is released here, before Recria_S8_CLR_Movimento runs.
        Sql_Conexão.Dispose()

        Mensagem.Text = "Todos comandos executados."

        '--------------------------------------------------------------------
        'Rotina gravada com sucesso

        Mensagem.Text = "Recriando CLR Movimento..."
        Application.DoEvents()
        Recria_S8_CLR_Movimento()
        ' Both DLLs are deleted only after the recreation call returns. CREATE ASSEMBLY has
        ' already copied the test assembly's bits into the database.
        If File.Exists(Application.StartupPath() + "\Projeto_Teste.dll") Then
            File.Delete(Application.StartupPath() + "\Projeto_Teste.dll")
        End If
        If File.Exists(Application.StartupPath() + "\Shop8_CLR_Movimento.dll") Then
            File.Delete(Application.StartupPath() + "\Shop8_CLR_Movimento.dll")
        End If

        B_Atualizar.Enabled = True
        Me.Cursor = Cursors.Default

    End Sub


End Class
