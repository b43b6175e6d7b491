' Rebuilds SQL Server CLR objects from a Windows form, against either the real or the test
' database chosen by two option buttons. The update click drops any old test procedure and
' assembly and loads a fresh test assembly. It then creates the test assembly, its procedure and
' three extended properties in one transaction, and calls the procedure to check the server's
' reply. Only after that check passes does it call the Financeiro and Movimento rebuild routines
' and delete the DLL files from the startup folder. A second button turns a built DLL into Base64
' source lines.
Imports System.IO
Imports System.Data.SqlClient
Partial Public Class Principal
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Clears any status left from an earlier run, so the text shown always belongs to the database
    ''' that is now selected.
    ''' </summary>
    Private Sub Banco_Real_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Banco_Real.CheckedChanged
        Mensagem.Text = ""
    End Sub

    ''' <summary>
    ''' Same reset as for the real-database option, for the test database.
    ''' </summary>
    Private Sub Banco_Testes_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Banco_Testes.CheckedChanged
        Mensagem.Text = ""
    End Sub

    Private Sub GroupBox1_Enter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GroupBox1.Enter

    End Sub

    ''' <summary>
    ''' Every early exit below re-enables the button and restores the cursor itself, because nothing
    ''' else undoes the state set at the start.
    ''' </summary>
    Private Sub B_Atualizar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B_Atualizar.Click

        Dim SQL_Conexão As New SqlClient.SqlConnection
        Dim SQL_Comando As New SqlClient.SqlCommand
        Dim Senha As String
        Dim Nome_Servidor As String
        Dim Resultado As Integer
        Dim Comando_SQL As String
        Dim Ok As Boolean = False
        Dim Resultado_S8 As String
        Senha = ""
        Nome_Servidor = ""
        Mensagem.Text = ""

        B_Atualizar.Enabled = False
        Me.Cursor = Cursors.WaitCursor
        ' Reset before any step runs, so a failure flag left by an earlier click can't stop this
        ' run at the check after Gravar_Assembly_Teste.
        Glob_Erro = False

        ' A checked real-database option selects the "S8_Real" entry; otherwise "S8_Teste" is
        ' used. The returned string becomes the connection string below.
        If Me.Banco_Real.Checked = True Then
            Glob_Conexão = Funcoes_Banco_Dados_JaltaRio.Abre_ARQID("S8_Real", Application.StartupPath, Senha, Nome_Servidor, 30)
        Else
            Glob_Conexão = Funcoes_Banco_Dados_JaltaRio.Abre_ARQID("S8_Teste", Application.StartupPath, Senha, Nome_Servidor, 30)

        End If

        Try
            SQL_Conexão.ConnectionString = Glob_Conexão
            SQL_Conexão.Open()

        Catch ex As Exception
            Mensagem.Text = "Erro ao abrir o banco de dados  " & Chr(13) & Chr(10) & ex.Message
            Me.Cursor = Cursors.Default
            B_Atualizar.Enabled = True
            Exit Sub
        End Try

        ' The procedure is dropped before the assembly because SQL Server won't drop an assembly
        ' that a procedure still references. Errors are swallowed, so a first run with neither
        ' object present carries on.
        Try
            SQL_Comando.Connection = SQL_Conexão
            SQL_Comando.CommandText = "drop procedure dbo.Retorna_Permissao_Teste"
            SQL_Comando.CommandType = CommandType.Text
            SQL_Comando.ExecuteNonQuery()
        Catch ex As Exception
            Exit Try
        End Try

        Try
            SQL_Comando = New SqlClient.SqlCommand
            SQL_Comando.Connection = SQL_Conexão
            SQL_Comando.CommandText = "drop assembly CLR_Teste"
            SQL_Comando.CommandType = CommandType.Text
            Resultado = SQL_Comando.ExecuteNonQuery()

        Catch ex As Exception
            Exit Try
        End Try


        ' Reports failure only through Glob_Erro, which must be checked straight after the call,
        ' before anything is created on the server.
        Gravar_Assembly_Teste()

        If Glob_Erro = True Then
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End If

        Mensagem.Text = "Testando permissões..."
        Application.DoEvents()

        Dim SQL_Transação As SqlTransaction

        ' The assembly, the procedure and its three properties are created under one transaction,
        ' so a failure at any step rolls back all of them and leaves no half-built procedure.
        SQL_Transação = SQL_Conexão.BeginTransaction

        Try
            SQL_Comando = New SqlClient.SqlCommand
            SQL_Comando.Connection = SQL_Conexão
            SQL_Comando.Transaction = SQL_Transação
            ' Single quotes in the path are doubled so the folder name can't end the T-SQL string
            ' literal early. The server, not this program, reads the DLL at that path.
            SQL_Comando.CommandText = "create assembly CLR_Teste from '" & Replace(Application.StartupPath & "\CLR_Teste.dll", "'", "''") & "'"
            SQL_Comando.CommandType = CommandType.Text
            SQL_Comando.ExecuteNonQuery()

        Catch ex As Exception
            Mensagem.Text = "Erro ao criar assembly de teste. - " & ex.Message
            SQL_Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Mensagem.Text = "Criando uma procedure de teste..."
        Application.DoEvents()

        Try
            ' The procedure binds to a method of a class inside CLR_Teste, so it can only be
            ' created after the assembly above exists in the same transaction.
            Comando_SQL = "CREATE PROCEDURE [dbo].[Retorna_Permissao_Teste]WITH EXECUTE AS CALLER"
            Comando_SQL = Comando_SQL + " AS EXTERNAL NAME [CLR_Teste].[CLR_Teste.StoredProcedures].[Retorna_Permissao_Teste] "
            SQL_Comando = New SqlClient.SqlCommand
            SQL_Comando.Connection = SQL_Conexão
            SQL_Comando.Transaction = SQL_Transação
            SQL_Comando.CommandText = Comando_SQL
            SQL_Comando.CommandType = CommandType.Text
            SQL_Comando.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar Procedure. - " & ex.Message
            SQL_Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Mensagem.Text = "Criando uma procedure de teste (2) ..."
        Application.DoEvents()
        Try
            ' This runs without EXEC, which T-SQL accepts only because the procedure name is the
            ' first statement in the batch. The two commands that follow rely on the same rule.
            Comando_SQL = " sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Permissao_Teste' "
            SQL_Comando = New SqlClient.SqlCommand
            SQL_Comando.Connection = SQL_Conexão
            SQL_Comando.Transaction = SQL_Transação
            SQL_Comando.CommandText = Comando_SQL
            SQL_Comando.CommandType = CommandType.Text
            SQL_Comando.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar Procedure. - " & ex.Message
            SQL_Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Mensagem.Text = "Criando uma procedure de teste (3) ..."
        Application.DoEvents()
        Try
            Comando_SQL = "  sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Classe_Stored_Procedure.vb' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Permissao_Teste' "
            SQL_Comando = New SqlClient.SqlCommand
            SQL_Comando.Connection = SQL_Conexão
            SQL_Comando.Transaction = SQL_Transação
            SQL_Comando.CommandText = Comando_SQL
            SQL_Comando.CommandType = CommandType.Text
            SQL_Comando.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar Procedure. - " & ex.Message
            SQL_Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Mensagem.Text = "Criando uma procedure de teste (4) ..."
        Application.DoEvents()
        Try
            Comando_SQL = "  sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=10 ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Permissao_Teste' "
            SQL_Comando = New SqlClient.SqlCommand
            SQL_Comando.Connection = SQL_Conexão
            SQL_Comando.Transaction = SQL_Transação
            SQL_Comando.CommandText = Comando_SQL
            SQL_Comando.CommandType = CommandType.Text
            SQL_Comando.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar Procedure. - " & ex.Message
            SQL_Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Mensagem.Text = "Gravando os dados no Banco..."
        Application.DoEvents()
        ' Committed before the verification call, so the procedure it runs is already saved even
        ' if that check then fails.
        SQL_Transação.Commit()

        Mensagem.Text = "Verificando teste ..."
        Application.DoEvents()
        Try
            ' Sent as a text batch whose only statement is the procedure name. ExecuteScalar
            ' returns the first column of the first row.
            Comando_SQL = "Retorna_Permissao_Teste"
            SQL_Comando = New SqlClient.SqlCommand
            SQL_Comando.Connection = SQL_Conexão
            SQL_Comando.Transaction = SQL_Transação
            SQL_Comando.CommandText = Comando_SQL
            SQL_Comando.CommandType = CommandType.Text
            Resultado_S8 = SQL_Comando.ExecuteScalar
            ' Only the exact string "8023" counts as success. A Nothing result compares equal to
            ' an empty string in VB, so it fails this test too.
            If Resultado_S8 <> "8023" Then
                Mensagem.Text = "Erro ao verificar procedure. Processo não foi completado."
                B_Atualizar.Enabled = True
                Me.Cursor = Cursors.Default
                Exit Sub
            End If
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar Procedure. - " & ex.Message
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        ' The connection is closed once the check passes, before the two rebuild routines are
        ' called.
        SQL_Conexão.Close()
        SQL_Conexão.Dispose()
        Mensagem.Text = "Todos comandos executados."
        '------------------------------------------------------------
        '  FINANCEIRO
        '------------------------------------------------------------
        Mensagem.Text = "Recriando CLR Financeiro..."
        Application.DoEvents()

        ' Runs only after the test procedure has returned the expected value, so the real CLR
        ' objects are never rebuilt when that test fails.
        Recria_S8_CLR_Financeiro()

        '------------------------------------------------------------
        '  MOVIMENTO 
        '------------------------------------------------------------
        Mensagem.Text = "Recriando CLR Movimento..."
        Application.DoEvents()


        Recria_S8_CLR_Movimento()

        ' The three DLLs are removed once both rebuild calls return. Glob_Erro is not checked
        ' after those calls.
        If File.Exists(Application.StartupPath & "\CLR_Teste.dll") = True Then
            File.Delete(Application.StartupPath & "\CLR_Teste.dll")
        End If

        If File.Exists(Application.StartupPath & "\Shop8_CLR_Financeiro.dll") = True Then
            File.Delete(Application.StartupPath & "\Shop8_CLR_Financeiro.dll")
        End If

        If File.Exists(Application.StartupPath & "\Shop8_CLR_Movimento.dll") = True Then
            File.Delete(Application.StartupPath & "\Shop8_CLR_Movimento.dll")
        End If

        B_Atualizar.Enabled = True
        Me.Cursor = Cursors.Default

    End Sub


    Private Sub Principal_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    ''' <summary>
    ''' Reads the built Movimento DLL, converts it to Base64 and writes it to a text file as VB
    ''' statements that append the text to Aux piece by piece.
    ''' </summary>
    Private Sub Button1_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim Leitura As StreamWriter
        Dim Texto As String
        Dim Bytes(45000) As Byte
        Dim Base64 As String
        Dim Sub_Texto As String
        Dim i As Integer
        Mensagem.Text = ""

        Bytes = My.Computer.FileSystem.ReadAllBytes("C:\Shop8\S8_CLR_Movimento\bin\Shop8_CLR_Movimento.dll")
        Base64 = Convert.ToBase64String(Bytes)
        Leitura = New StreamWriter("c:\CLR_Mov.txt")
        ' Uses a rounded-up chunk count. For a 650-character string, (650+299)\300 = 3 passes,
        ' starting at positions 1, 301 and 601 of the 1-based Mid, and the last chunk holds 50
        ' characters.
        For i = 1 To (Base64.Length + 299) \ 300
            Sub_Texto = Mid(Base64, (i * 300) - 300 + 1, 300)
            ' Each piece becomes one line of the form Aux = Aux & "piece". Base64 text has no
            ' double quotes, so no escaping is needed inside the literal.
            Sub_Texto = "Aux = Aux  & """ & Sub_Texto & """"
            Leitura.WriteLine(Sub_Texto)
        Next
        Leitura.Close()

        Mensagem.Text = "Pronto"

    End Sub


End Class
