' Deploys SQL Server CLR code from a Windows form, with progress and errors shown in the Mensagem
' label. The update button opens a connection chosen by the real/test radio buttons and drops the
' earlier test procedure and assembly. It then recreates them in one transaction, runs the
' procedure to check its result, calls Recria_S8_CLR_Financeiro and Recria_S8_CLR_Movimento, and
' deletes the three DLLs from the startup folder. Glob_Erro is reset at the start and checked
' after each helper call, and the run stops at the first one that leaves it True. Button1 turns a
' DLL into Base64 text lines written to a file.
Partial Public Class Principal
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Switching the target database clears the message from an earlier run, so its result is not
    ''' read as belonging to the new choice.
    ''' </summary>
    Private Sub Banco_Real_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Banco_Real.CheckedChanged
        Mensagem.Text = ""
    End Sub

    Private Sub Banco_Testes_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Banco_Testes.CheckedChanged
        Mensagem.Text = ""
    End Sub

    Private Sub GroupBox1_Enter(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles GroupBox1.Enter

    End Sub

    ''' <summary>
    ''' Every exit path re-enables B_Atualizar and restores the default cursor; a new early exit
    ''' must do the same or the form stays locked in its busy state.
    ''' </summary>
    Private Sub B_Atualizar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles B_Atualizar.Click

        Dim Cn As New SqlClient.SqlConnection
        Dim Comando As New SqlClient.SqlCommand
        Dim Senha, Nome_Servidor As String
        Dim erro1 As Integer
        Dim Aux As String
        Dim a1 As Boolean = False

        Senha = ""
        Nome_Servidor = ""

        Mensagem.Text = ""
        ' The button is disabled because the DoEvents calls below let the form process clicks
        ' while the run is still going.
        B_Atualizar.Enabled = False
        Me.Cursor = Cursors.WaitCursor
        ' Reset here so a flag left by an earlier failed run does not stop this one at the first
        ' check.
        Glob_Erro = False


        ' The checked option picks the "S8_Real" or "S8_Teste" entry, and the string Abre_ARQID
        ' returns becomes the connection string that Cn opens below.
        If Banco_Real.Checked = True Then
            Glob_Conexão = Abre_ARQID("S8_Real", Application.StartupPath, Senha, Nome_Servidor, 30)

        Else
            Glob_Conexão = Abre_ARQID("S8_Teste", Application.StartupPath, Senha, Nome_Servidor, 30)
        End If


        Try
            Cn.ConnectionString = Me.Glob_Conexão
            Cn.Open()
        Catch ex As Exception
            MsgBox(ex.Message)
            Mensagem.Text = "Erro ao abrir o banco de dados  " & vbNewLine & ex.Message
            Me.Cursor = Cursors.Default
            B_Atualizar.Enabled = True
            Exit Sub
        End Try


        ' Both drops ignore errors so that a first run, where neither object exists yet, carries
        ' on. The procedure is dropped first because SQL Server refuses to drop an assembly that a
        ' procedure still references.
        Try
            Comando.Connection = Cn
            Comando.CommandText = "drop procedure dbo.Retorna_Permissao_Teste"
            Comando.CommandType = CommandType.Text
            Comando.ExecuteNonQuery()
        Catch ex As Exception

        End Try

        Try
            Comando = New SqlClient.SqlCommand()
            Comando.Connection = Cn
            Comando.CommandText = "drop assembly CLR_Teste"
            Comando.CommandType = CommandType.Text
            erro1 = Comando.ExecuteNonQuery()
        Catch ex As Exception

        End Try


        ' This runs before create assembly reads CLR_Teste.dll from the startup folder, and a True
        ' Glob_Erro afterwards ends the run before any transaction is opened.
        Gravar_Assembly_Teste()
        If Me.Glob_Erro = True Then
            Me.B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default

            Exit Sub
        End If


        Mensagem.Text = "Testando permissões..."
        Application.DoEvents()


        'Grava teste
        Dim Transacao As SqlClient.SqlTransaction = Cn.BeginTransaction()


        'Cria assembly
        Try
            ' This command and the four after it join Transacao, so a failure in any of them rolls
            ' back all five; the two drops above ran outside it and stay done.
            Comando = New SqlClient.SqlCommand()
            Comando.Connection = Cn
            Comando.Transaction = Transacao
            ' Doubling single quotes keeps a path such as C:\O'Neil inside the T-SQL literal, and
            ' SQL Server itself opens the file at that path.
            Comando.CommandText = "create assembly CLR_Teste from '" & Replace(Application.StartupPath, "'", "''") & "\CLR_Teste.dll'"
            Comando.CommandType = CommandType.Text

            Comando.ExecuteNonQuery()

        Catch ex As Exception
            MsgBox(ex.Message)
            Mensagem.Text = "Erro ao criar assembly de teste. - " & ex.Message
            Transacao.Rollback()
            Me.B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default

            Exit Sub
        End Try


        Mensagem.Text = "Criando uma procedure de teste..."
        Application.DoEvents()
        Try
            ' The external name is the assembly, then the namespace-qualified class, then the
            ' method, and all three must match a type inside CLR_Teste.dll.
            Aux = "CREATE PROCEDURE [dbo].[Retorna_Permissao_Teste]WITH EXECUTE AS CALLER"
            Aux = Aux & " AS EXTERNAL NAME [CLR_Teste].[CLR_Teste.StoredProcedures].[Retorna_Permissao_Teste] "


            Comando = New SqlClient.SqlCommand()
            Comando.Connection = Cn
            Comando.Transaction = Transacao
            Comando.CommandText = Aux
            Comando.CommandType = CommandType.Text

            Comando.ExecuteNonQuery()


        Catch ex As Exception
            MsgBox(ex.Message)
            Mensagem.Text = "Erro ao criar Procedure. - " & ex.Message
            Transacao.Rollback()
            Me.B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default

            Exit Sub
        End Try

        Mensagem.Text = "Criando uma procedure de teste (2) ..."
        Application.DoEvents()
        Try
            ' The text has no EXEC, which works because SQL Server runs a procedure name as a call
            ' when it is the first statement of the batch.
            Aux = " sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' " & _
            ",@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Permissao_Teste' "

            Comando = New SqlClient.SqlCommand()
            Comando.Connection = Cn
            Comando.Transaction = Transacao
            Comando.CommandText = Aux
            Comando.CommandType = CommandType.Text

            Comando.ExecuteNonQuery()


        Catch ex As Exception
            MsgBox(ex.Message)
            Mensagem.Text = "Erro ao criar Procedure. - " & ex.Message
            Transacao.Rollback()
            Me.B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default

            Exit Sub
        End Try

        Mensagem.Text = "Criando uma procedure de teste (3) ..."
        Application.DoEvents()
        Try
            Aux = "  sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Classe_Stored_Procedure.vb' " & _
            ",@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Permissao_Teste' "

            Comando = New SqlClient.SqlCommand()
            Comando.Connection = Cn
            Comando.Transaction = Transacao
            Comando.CommandText = Aux
            Comando.CommandType = CommandType.Text

            Comando.ExecuteNonQuery()


        Catch ex As Exception
            MsgBox(ex.Message)
            Mensagem.Text = "Erro ao criar Procedure. - " & ex.Message
            Transacao.Rollback()
            Me.B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default

            Exit Sub
        End Try

        Mensagem.Text = "Criando uma procedure de teste (4) ..."
        Application.DoEvents()
        Try
            Aux = "  sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=10 " & _
            ",@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Permissao_Teste' "

            Comando = New SqlClient.SqlCommand()
            Comando.Connection = Cn
            Comando.Transaction = Transacao
            Comando.CommandText = Aux
            Comando.CommandType = CommandType.Text

            Comando.ExecuteNonQuery()


        Catch ex As Exception
            MsgBox(ex.Message)
            Mensagem.Text = "Erro ao criar Procedure. - " & ex.Message
            Transacao.Rollback()
            Me.B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default

            Exit Sub
        End Try


        Mensagem.Text = "Gravando os dados no Banco..."
        Application.DoEvents()
        ' Committing makes the assembly and procedure permanent before the check, so a failed
        ' check below leaves them in the database.
        Transacao.Commit()

        Mensagem.Text = "Verificando teste ..."
        Application.DoEvents()


        Try
            ' ExecuteScalar returns the first column of the first row. No row gives Nothing, which
            ' fails the comparison below, while a DBNull fails the conversion to String and lands
            ' in the Catch.
            Aux = "Retorna_Permissao_Teste"
            Comando = New SqlClient.SqlCommand()
            Comando.Connection = Cn
            Comando.Transaction = Transacao
            Comando.CommandText = Aux
            Comando.CommandType = CommandType.Text


            Dim Retorno As String = Comando.ExecuteScalar()

            ' Only the exact string "8023" lets the run go on to recreate the CLR assemblies.
            If Not Retorno = "8023" Then
                Mensagem.Text = "Erro ao verificar procedure. Processo não foi completado."
                Me.B_Atualizar.Enabled = True
                Me.Cursor = Cursors.Default
                Exit Sub
            End If


        Catch ex As Exception
            MsgBox(ex.Message)
            Mensagem.Text = "Erro ao criar Procedure. - " & ex.Message
            Me.B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default

            Exit Sub
        End Try

        ' Cn is not used again, and no connection is passed to the helpers called below.
        Cn.Close()

        Cn.Dispose()
        Mensagem.Text = "Todos comandos executados."


        'Recria CLR (financeiro) 
        Mensagem.Text = "Recriando CLR Financeiro..."
        Application.DoEvents()
        Recria_S8_CLR_Financeiro()

        ' Recria_S8_CLR_Movimento is reached only when the Financeiro call left Glob_Erro False.
        If Glob_Erro = True Then
            Me.B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End If

        'Recria CLR (movimento) 
        Mensagem.Text = "Recriando CLR Movimento..."
        Application.DoEvents()
        Recria_S8_CLR_Movimento()

        If Glob_Erro = True Then
            Me.B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End If


        ' These deletions run only after both helpers succeed, so any early exit leaves the DLLs
        ' in the startup folder.
        If System.IO.File.Exists(Application.StartupPath & "\CLR_Teste.dll") = True Then
            System.IO.File.Delete(Application.StartupPath & "\CLR_Teste.dll")
        End If


        If System.IO.File.Exists(Application.StartupPath & "\Shop8_CLR_Financeiro.dll") = True Then
            System.IO.File.Delete(Application.StartupPath & "\Shop8_CLR_Financeiro.dll")
        End If

        If System.IO.File.Exists(Application.StartupPath & "\Shop8_CLR_Movimento.dll") = True Then
            System.IO.File.Delete(Application.StartupPath & "\Shop8_CLR_Movimento.dll")
        End If


        ' Later assignments overwrite earlier ones, so the combined text wins when both flags are
        ' True. When neither is True the label keeps "Recriando CLR Movimento...", the last text
        ' set above.
        If Glob_Atualizou_Financeiro = True Then
            Mensagem.Text = "CLR Financeiro atualizada."
        End If

        If Glob_Atualizou_Movimento = True Then
            Mensagem.Text = "CLR Movimento atualizada."
        End If

        If Glob_Atualizou_Financeiro = True And Glob_Atualizou_Movimento = True Then
            Mensagem.Text = "CLR Financeiro atualizada." & vbNewLine & "CLR Movimento Atualizada."
        End If

        Me.B_Atualizar.Enabled = True
        Me.Cursor = Cursors.Default

    End Sub

    Private Sub Principal_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

    End Sub

    ''' <summary>
    ''' Reads a DLL from a fixed path, Base64-encodes it and writes Visual Basic lines of the form
    ''' Aux = Aux &amp; "...", each holding up to 300 characters, which rebuild the string when
    ''' pasted into code.
    ''' </summary>
    Private Sub Button1_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        Dim Arquivo As Byte()
        ReDim Arquivo(45000)

        Mensagem.Text = ""

        Arquivo = My.Computer.FileSystem.ReadAllBytes _
        ("C:\Shop8\Shop8\S8_CLR_Movimento\bin\Shop8_CLR_Movimento.dll")
        Dim Valor As String = Convert.ToBase64String(Arquivo)


        Dim arq As New System.IO.StreamWriter("c:\arq\CLR_Mov.txt")

        Dim Aux, Aux1 As String
        Dim I As Integer

        For I = 1 To Valor.Length

            Aux = Mid(Valor, (I * 300) - 300 + 1, 300)

            Aux = "Aux = Aux  & " & Chr(34) & Aux & Chr(34)
            arq.WriteLine(Aux)

        Next
        ' Closing the writer flushes buffered lines to the file.
        arq.Close()

        Mensagem.Text = "Pronto"

    End Sub
End Class
