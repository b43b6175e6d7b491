Partial Public Class Principal
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Checks the financial routines' version and, unless it is already 3, drops and reinstalls the
    ''' Shop8_CLR_Financeiro assembly and its seven procedures. Every step after BeginTransaction
    ''' rolls back as a unit on the first failure.
    ''' </summary>
    Private Sub Recria_S8_CLR_Financeiro()

        ' This connection is separate from the one B_Atualizar_Click closes before calling this
        ' method. It is opened once below and carries every command here: the version check, the
        ' early drop and the whole transaction. A SqlTransaction needs that, because its commands
        ' must run on the connection that began it.
        Dim objConexao As New SqlClient.SqlConnection
        ' A new SqlCommand is assigned to this variable at every step, so CommandText,
        ' CommandTimeout and Transaction never carry over from one step to the next. Each step
        ' must therefore set its own Connection, timeout and, once objTrans exists, Transaction.
        Dim objCommand As New SqlClient.SqlCommand
        ' Empty values passed to Abre_ARQID together with the database name and folder. Nothing
        ' later in this method reads them.
        Dim Senha = ""
        Dim Nome_Servidor = ""
        ' Assigned only inside the version-check Try. If ExecuteScalar throws, it stays
        ' unassigned, and nothing outside that Try reads it.
        Dim strVersao As String
        Dim strProcedure As String
        Dim blnErro As Boolean = False
        ' Shared by the 36 statements that run from the six procedure drops through the last
        ' property of Versao_Financeiro. Each catch inside that range calls Rollback on it once
        ' and then returns, so it is never used again after a rollback.
        Dim objTrans As SqlClient.SqlTransaction

        ' Banco_Real picks the "S8_Real" entry and anything else picks "S8_Teste", so the same run
        ' can target either database.
        If Banco_Real.Checked Then
            ' Only the database name differs between the two calls. The folder, the empty Senha
            ' and Nome_Servidor and the 30 are the same in both.
            Glob_Conexão = Funcoes_Banco_Dados_JaltaRio.Abre_ARQID("S8_Real", Application.StartupPath, Senha, Nome_Servidor, 30)
        Else
            Glob_Conexão = Funcoes_Banco_Dados_JaltaRio.Abre_ARQID("S8_Teste", Application.StartupPath, Senha, Nome_Servidor, 30)
        End If

        ' Glob_Conexão is a shared field. This replaces whatever B_Atualizar_Click stored there,
        ' using Banco_Real as it is checked at this moment.
        objConexao.ConnectionString = Glob_Conexão
        objConexao.Open()

        ' Runs before any drop. A Glob_Erro set by this point ends the run with nothing in the
        ' database changed.
        Gravar_Assembly_S8_CLR_Financeiro()

        ' B_Atualizar_Click resets Glob_Erro and stops on True after its test-assembly write,
        ' before it calls this method. The flag is therefore False on entry, and only something
        ' run since then, such as the write call above, can make this exit happen. The exit comes
        ' before the version check, so no command has reached the database yet.
        If Glob_Erro Then Exit Sub

        ' DoEvents lets the label repaint before the long blocking commands, since all of this
        ' runs on the UI thread.
        Mensagem.Text = "Atualizando o sistema... "
        Application.DoEvents()

        ' A batch that is only a procedure name executes that procedure, which is why
        ' CommandType.Text works here. Any failure is swallowed on purpose: a missing
        ' Versao_Financeiro, or a result that cannot become a String, counts as "not version 3"
        ' and the reinstall goes on.
        Try
            ' Each command gets 300 seconds, ten times the SqlCommand default of 30. Every command
            ' this method executes sets the same value.
            objCommand = New SqlClient.SqlCommand
            objCommand.Connection = objConexao
            objCommand.CommandTimeout = 300
            ' No Transaction is set here. That is valid only because objConexao has no transaction
            ' open yet.
            objCommand.CommandText = "Versao_Financeiro"
            objCommand.CommandType = CommandType.Text
            ' ExecuteScalar returns Object. Nothing becomes an empty String here, which fails the
            ' "3" test below, so an empty result also leads to reinstall.
            strVersao = objCommand.ExecuteScalar
            ' The only early exit that counts as success. It leaves the database untouched and
            ' hands the button back.
            If strVersao = "3" Then
                ' Worked example: an integer 3 returned by the procedure converts to "3" and stops
                ' here. "3.0", "03" or " 3" compare unequal and lead to the reinstall. After this
                ' return the caller still runs Recria_S8_CLR_Movimento, and its "Recriando CLR
                ' Movimento..." replaces this message on the label.
                Mensagem.Text = "Este banco de dados já está executando a versão 3."
                B_Atualizar.Enabled = True
                Me.Cursor = Cursors.Default
                Exit Sub
            End If
        Catch exx As Exception
        End Try

        ' This drop runs outside the transaction, so a later rollback does not bring it back. Its
        ' failure is ignored because the procedure may not exist. If it stays dropped, the next
        ' run's version check fails and falls through to a full reinstall.
        Try
            objCommand = New SqlClient.SqlCommand
            objCommand.Connection = objConexao
            objCommand.CommandTimeout = 300
            objCommand.CommandText = "  Drop procedure dbo.Versao_Financeiro "
            objCommand.CommandType = CommandType.Text
            objCommand.ExecuteNonQuery()
        Catch exx As Exception
        End Try


        ' From here every command must carry objTrans. On a connection with an open transaction,
        ' SqlClient rejects a command that has no Transaction set.
        objTrans = objConexao.BeginTransaction


        ' Unlike Versao_Financeiro, these six drops have no tolerance for absence. If any of them
        ' is missing, its DROP fails and the whole run rolls back, so all six must exist for the
        ' reinstall to proceed.
        Try
            objCommand = New SqlClient.SqlCommand
            objCommand.Connection = objConexao
            objCommand.Transaction = objTrans
            objCommand.CommandTimeout = 300
            objCommand.CommandText = "  Drop procedure dbo.Abre_Dia_Caixa "
            objCommand.CommandType = CommandType.Text
            objCommand.ExecuteNonQuery()
        Catch ex As Exception
            ' Every failure path shows the step and the server message, rolls back, re-enables
            ' B_Atualizar and restores the cursor, so the form is ready for another attempt.
            Mensagem.Text = "Erro ao apagar procedure Abre_Dia_Caixa." & ex.Message
            ' Worked trace: if Abre_Dia_Caixa is absent, this is the first statement on objTrans,
            ' so Rollback has nothing to restore. The database is left as it was before the run,
            ' except that Versao_Financeiro has already been dropped.
            objTrans.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            ' Every Exit Sub in this method returns to B_Atualizar_Click. Its next steps are
            ' Recria_S8_CLR_Movimento and deleting the three DLLs from Application.StartupPath.
            Exit Sub
        End Try

        ' Every later step has the same shape: a new command, the connection, objTrans, the
        ' timeout, the text, ExecuteNonQuery, and a catch that reports, rolls back, restores the
        ' form and returns.
        Try
            objCommand = New SqlClient.SqlCommand
            objCommand.CommandTimeout = 300
            objCommand.Connection = objConexao
            objCommand.Transaction = objTrans
            objCommand.CommandText = " Drop procedure dbo.Efetua_Lanc_Banc "
            objCommand.CommandType = CommandType.Text
            objCommand.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao apagar procedure Efetua_Lanc_Banc." & ex.Message
            objTrans.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        ' The six drops run in a fixed order, but none depends on another. Only the assembly drop
        ' after them needs all six to have succeeded.
        Try
            objCommand = New SqlClient.SqlCommand
            objCommand.Connection = objConexao
            objCommand.Transaction = objTrans
            objCommand.CommandTimeout = 300
            objCommand.CommandText = "  Drop procedure dbo.Movimenta_Caixa"
            objCommand.CommandType = CommandType.Text
            objCommand.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao apagar procedure Movimenta_Caixa." & ex.Message
            objTrans.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Try
            objCommand = New SqlClient.SqlCommand
            objCommand.Connection = objConexao
            objCommand.Transaction = objTrans
            objCommand.CommandTimeout = 300
            objCommand.CommandText = "  Drop procedure dbo.Retorna_Nosso_Numero_Boleto "
            objCommand.CommandType = CommandType.Text
            objCommand.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao apagar procedure Retorna_Nosso_Numero_Boleto." & ex.Message
            objTrans.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Try
            objCommand = New SqlClient.SqlCommand
            objCommand.Connection = objConexao
            objCommand.Transaction = objTrans
            objCommand.CommandTimeout = 300
            objCommand.CommandText = "  Drop procedure dbo.Retorna_Numero_Carne "
            objCommand.CommandType = CommandType.Text
            objCommand.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao apagar procedure Retorna_Numero_Carne." & ex.Message
            objTrans.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Try
            objCommand = New SqlClient.SqlCommand
            objCommand.Connection = objConexao
            objCommand.Transaction = objTrans
            objCommand.CommandTimeout = 300
            objCommand.CommandText = "Drop procedure dbo.Retorna_Numero_Recibo"
            objCommand.CommandType = CommandType.Text
            objCommand.ExecuteNonQuery()
        Catch ex As Exception
            ' Worked trace: if Retorna_Numero_Recibo is absent, the five drops before it succeed
            ' and this one throws. Rollback then brings those five procedures back, and the old
            ' assembly was never touched. Versao_Financeiro stays dropped because its drop ran
            ' before BeginTransaction, so the next run finds no version procedure and goes
            ' straight to this same sequence.
            Mensagem.Text = "Erro ao apagar procedure Retorna_Numero_Recibo." & ex.Message
            objTrans.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        ' SQL Server refuses to drop an assembly while procedures still reference it. That is why
        ' every procedure that points at it is dropped first.
        Try
            objCommand = New SqlClient.SqlCommand
            objCommand.Connection = objConexao
            objCommand.Transaction = objTrans
            objCommand.CommandTimeout = 300
            ' By now all seven procedures bound to this assembly are gone: Versao_Financeiro
            ' outside the transaction and the other six inside it. Any other object still bound to
            ' Shop8_CLR_Financeiro would make this drop fail and roll back the six drops with it.
            objCommand.CommandText = "Drop assembly Shop8_CLR_Financeiro"
            objCommand.CommandType = CommandType.Text
            objCommand.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao assembly Shop8_CLR_Financeiro. " & ex.Message
            objTrans.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        ' The assembly must exist before any CREATE PROCEDURE ... EXTERNAL NAME below, since those
        ' names resolve against it at creation time.
        Try
            ' CREATE ASSEMBLY reads Shop8_CLR_Financeiro.dll from Application.StartupPath, the
            ' same file that B_Atualizar_Click deletes after both rebuilds. PERMISSION_SET=SAFE is
            ' the most restricted permission set SQL Server offers for CLR assemblies.
            objCommand = New SqlClient.SqlCommand
            objCommand.Connection = objConexao
            objCommand.Transaction = objTrans
            objCommand.CommandTimeout = 300
            ' The SQL Server service reads this file, not the client. Application.StartupPath must
            ' therefore resolve to the same folder on the server, either a local path when both
            ' run on one machine or a reachable share. Doubling single quotes keeps a path such as
            ' C:\Lojas d'Oeste from ending the T-SQL literal early.
            objCommand.CommandText = "Create ASSEMBLY Shop8_CLR_Financeiro FROM '" & Application.StartupPath.Replace("'", "''") & "\Shop8_CLR_Financeiro.dll' WITH PERMISSION_SET=SAFE"
            objCommand.CommandType = CommandType.Text
            objCommand.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar assembly Shop8_CLR_Financeiro. " & ex.Message
            ' A failed create also rolls back the assembly drop, so the old Shop8_CLR_Financeiro
            ' and its six procedures come back. Their drops all ran on objTrans.
            objTrans.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        ' CREATE PROCEDURE must be the only statement in its batch, so each one gets its own
        ' command.
        Try
            objCommand = New SqlClient.SqlCommand
            objCommand.Connection = objConexao
            objCommand.Transaction = objTrans
            objCommand.CommandTimeout = 300
            ' Parameter names, order and types must match the Abre_Dia_Caixa method in
            ' Shop8_CLR_Financeiro.StoredProcedures. A mismatch makes this CREATE fail and rolls
            ' back the whole reinstall, including the assembly.
            strProcedure = "CREATE PROCEDURE [dbo].[Abre_Dia_Caixa] @Filial [int],	@Caixa [int], @Data [datetime],"
            ' Each appended piece starts with a space, and the piece before it ends in a comma or
            ' a space, so tokens never run together. The tabs inside are ordinary whitespace to
            ' T-SQL.
            strProcedure = strProcedure & " @Hora [nvarchar](4000),	@Usuario [int],	@Formato_Data_BD [nvarchar](4000)"
            ' EXTERNAL NAME has three parts: [assembly].[class].[method]. The middle part is the
            ' full CLR type name, so Shop8_CLR_Financeiro.StoredProcedures is one bracketed
            ' identifier even though it contains a dot.
            strProcedure = strProcedure & " WITH EXECUTE AS CALLER AS EXTERNAL NAME [Shop8_CLR_Financeiro].[Shop8_CLR_Financeiro.StoredProcedures].[Abre_Dia_Caixa] "
            ' Each T-SQL type pairs with a CLR parameter type: int with Int32 or SqlInt32,
            ' datetime with DateTime or SqlDateTime, and nvarchar(4000) with String or SqlString.
            ' @Hora and @Formato_Data_BD therefore arrive as text, not as a time or a date.
            objCommand.CommandText = strProcedure
            objCommand.CommandType = CommandType.Text
            objCommand.ExecuteNonQuery()
        Catch ex As Exception
            ' This message has no number. The messages numbered (2), (3) and (4) below mark this
            ' procedure's AutoDeployed, SqlAssemblyFile and SqlAssemblyFileLine steps, and every
            ' procedure uses the same numbering.
            Mensagem.Text = "Erro ao criar procedure Abre_Dia_Caixa. " & ex.Message
            objTrans.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        ' The three extended properties are added immediately after each CREATE. The procedure is
        ' brand new, so none of the names can already exist on it. A failure in any of them still
        ' undoes everything.
        Try
            objCommand = New SqlClient.SqlCommand
            objCommand.Connection = objConexao
            objCommand.Transaction = objTrans
            objCommand.CommandTimeout = 300
            ' There is no EXEC here. That works only because the call is the first statement of
            ' its batch, so nothing may be placed before it in this string.
            strProcedure = " sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Abre_Dia_Caixa'"
            objCommand.CommandText = strProcedure
            objCommand.CommandType = CommandType.Text
            objCommand.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Abre_Dia_Caixa (2).  " & ex.Message
            objTrans.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        ' SqlAssemblyFile holds a .vb file name and SqlAssemblyFileLine holds 10. Both only label
        ' the procedure; the EXTERNAL NAME alone decides which method runs.
        Try
            objCommand = New SqlClient.SqlCommand
            objCommand.Connection = objConexao
            objCommand.Transaction = objTrans
            objCommand.CommandTimeout = 300
            ' This call and the next one carry EXEC, unlike the other property calls. With EXEC
            ' the call would also be valid after other statements in the batch, but here it
            ' behaves the same either way.
            strProcedure = " EXEC sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Abre_Dia_Caixa.vb' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Abre_Dia_Caixa'"
            objCommand.CommandText = strProcedure
            objCommand.CommandType = CommandType.Text
            objCommand.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Abre_Dia_Caixa (3).  " & ex.Message
            objTrans.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Try
            objCommand = New SqlClient.SqlCommand
            objCommand.Connection = objConexao
            objCommand.Transaction = objTrans
            objCommand.CommandTimeout = 300
            ' The value 10 is a plain integer, with no N'' prefix, unlike the other two
            ' properties.
            strProcedure = " EXEC sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=10 ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Abre_Dia_Caixa'"
            objCommand.CommandText = strProcedure
            objCommand.CommandType = CommandType.Text
            objCommand.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Abre_Dia_Caixa (4).  " & ex.Message
            objTrans.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        ' Same rule as Abre_Dia_Caixa: this signature must match Efetua_Lanc_Banc in the assembly.
        ' Its 22 parameters are easy to reorder by mistake.
        Try
            objCommand = New SqlClient.SqlCommand
            objCommand.Connection = objConexao
            objCommand.Transaction = objTrans
            objCommand.CommandTimeout = 300
            strProcedure = " CREATE PROCEDURE [dbo].[Efetua_Lanc_Banc]  	@Data [datetime],  	@Conta [int], 	@Doc_Tipo [nvarchar](4000),  	@Tipo_Outros [nvarchar](4000), 	@Doc_Numero [nvarchar](4000),"
            ' @Credito and @Debito are float, which pairs with Double or SqlDouble. @Cheque_Pre,
            ' @Consolidado and @Tem_Detalhe are bit, which pairs with Boolean or SqlBoolean.
            strProcedure = strProcedure & " @Cheque_Pre [bit],	@Descricao [nvarchar](4000), 	@Credito [float], 	@Debito [float], 	@Consolidado [bit], 	@Gerou_Conta [nvarchar](4000), 	@Conta_Selecao [nvarchar](4000), "
            strProcedure = strProcedure & " @Origem_Tipo [nvarchar](4000), 	@Origem_Tabela [nvarchar](4000), 	@Origem_Selecao [nvarchar](4000), 	@Tem_Detalhe [bit], 	@Usuario [int], 	@Data_Criacao [datetime], "
            ' This piece ends in spaces and the WITH piece starts with one, which keeps
            ' @Formato_Data_BD [nvarchar](4000) apart from WITH.
            strProcedure = strProcedure & " @Hora_Criacao [nvarchar](4000),  @Identificador [nvarchar](4000),  	@Filial [int], 	@Formato_Data_BD [nvarchar](4000)   "
            strProcedure = strProcedure & " WITH EXECUTE AS CALLER AS EXTERNAL NAME [Shop8_CLR_Financeiro].[Shop8_CLR_Financeiro.StoredProcedures].[Efetua_Lanc_Banc] "
            objCommand.CommandText = strProcedure
            objCommand.CommandType = CommandType.Text
            objCommand.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Efetua_Lanc_Banc. " & ex.Message
            objTrans.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Try
            objCommand = New SqlClient.SqlCommand
            objCommand.Connection = objConexao
            objCommand.Transaction = objTrans
            objCommand.CommandTimeout = 300
            ' @level1name must name the procedure just created in dbo. A wrong name makes
            ' sp_addextendedproperty fail, and the whole reinstall rolls back, including the new
            ' assembly and every procedure created before it.
            strProcedure = " sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Efetua_Lanc_Banc'"
            objCommand.CommandText = strProcedure
            objCommand.CommandType = CommandType.Text
            objCommand.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Efetua_Lanc_Banc (2). " & ex.Message
            objTrans.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Try
            objCommand = New SqlClient.SqlCommand
            objCommand.Connection = objConexao
            objCommand.Transaction = objTrans
            objCommand.CommandTimeout = 300
            strProcedure = " sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Efetua_Lanc_Banc.vb' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Efetua_Lanc_Banc' "
            objCommand.CommandText = strProcedure
            objCommand.CommandType = CommandType.Text
            objCommand.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Efetua_Lanc_Banc (3) . " & ex.Message
            objTrans.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Try
            objCommand = New SqlClient.SqlCommand
            objCommand.Connection = objConexao
            objCommand.Transaction = objTrans
            objCommand.CommandTimeout = 300
            strProcedure = "sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=10 ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Efetua_Lanc_Banc' "
            objCommand.CommandText = strProcedure
            objCommand.CommandType = CommandType.Text
            objCommand.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Efetua_Lanc_Banc (4) . " & ex.Message
            objTrans.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Try
            objCommand = New SqlClient.SqlCommand
            objCommand.Connection = objConexao
            objCommand.Transaction = objTrans
            objCommand.CommandTimeout = 300
            ' Must match Movimenta_Caixa in the assembly. Its 16 parameters include @Nova_Ordem as
            ' bit and @Valor as float.
            strProcedure = "  CREATE PROCEDURE [dbo].[Movimenta_Caixa] 	@Filial [int], 	@Caixa [int], 	@Data [datetime], 	@Hora [nvarchar](4000), "
            strProcedure = strProcedure & " @Tipo_Mov [nvarchar](4000), 	@Ref_Interna [nvarchar](4000), 	@Descricao [nvarchar](4000),  	@Descricao_Det [nvarchar](4000),"
            strProcedure = strProcedure & " @Tipo_Valor [nvarchar](4000), 	@Valor [float], 	@Link_Tipo [nvarchar](4000), 	@Link_Selecao [nvarchar](4000),"
            ' @Nova_Ordem is bit and pairs with Boolean. @Formato_Data_BD comes last here, as it
            ' does in Abre_Dia_Caixa and Efetua_Lanc_Banc.
            strProcedure = strProcedure & " @Link_Tabela [nvarchar](4000), 	@Usuario [int], 	@Nova_Ordem [bit], 	@Formato_Data_BD [nvarchar](4000)"
            strProcedure = strProcedure & " WITH EXECUTE AS CALLER AS EXTERNAL NAME [Shop8_CLR_Financeiro].[Shop8_CLR_Financeiro.StoredProcedures].[Movimenta_Caixa]"
            objCommand.CommandText = strProcedure
            objCommand.CommandType = CommandType.Text
            objCommand.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Movimenta_Caixa. " & ex.Message
            objTrans.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Try
            objCommand = New SqlClient.SqlCommand
            objCommand.Connection = objConexao
            objCommand.Transaction = objTrans
            objCommand.CommandTimeout = 300
            strProcedure = " sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Movimenta_Caixa' "
            objCommand.CommandText = strProcedure
            objCommand.CommandType = CommandType.Text
            objCommand.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Movimenta_Caixa. (2) " & ex.Message
            objTrans.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Try
            objCommand = New SqlClient.SqlCommand
            objCommand.Connection = objConexao
            objCommand.Transaction = objTrans
            objCommand.CommandTimeout = 300
            strProcedure = " sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Movimenta_Caixa.vb' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Movimenta_Caixa'"
            objCommand.CommandText = strProcedure
            objCommand.CommandType = CommandType.Text
            objCommand.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Movimenta_Caixa. (3) " & ex.Message
            objTrans.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Try
            objCommand = New SqlClient.SqlCommand
            objCommand.Connection = objConexao
            objCommand.Transaction = objTrans
            objCommand.CommandTimeout = 300
            strProcedure = " sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=10 ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Movimenta_Caixa' "
            objCommand.CommandText = strProcedure
            objCommand.CommandType = CommandType.Text
            objCommand.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Movimenta_Caixa. (4) " & ex.Message
            objTrans.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Try
            objCommand = New SqlClient.SqlCommand
            objCommand.Connection = objConexao
            objCommand.Transaction = objTrans
            objCommand.CommandTimeout = 300
            ' Here @Conta is bigint, not int as elsewhere. The CLR method must accept a 64-bit
            ' value, or creation fails.
            strProcedure = " CREATE PROCEDURE [dbo].[Retorna_Nosso_Numero_Boleto] 	@Conta [bigint] "
            strProcedure = strProcedure & " WITH EXECUTE AS CALLER AS EXTERNAL NAME [Shop8_CLR_Financeiro].[Shop8_CLR_Financeiro.StoredProcedures].[Retorna_Nosso_Numero_Boleto] "
            objCommand.CommandText = strProcedure
            objCommand.CommandType = CommandType.Text
            objCommand.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Retorna_Nosso_Numero_Boleto " & ex.Message
            objTrans.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Try
            objCommand = New SqlClient.SqlCommand
            objCommand.Connection = objConexao
            objCommand.Transaction = objTrans
            objCommand.CommandTimeout = 300
            strProcedure = "  sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Nosso_Numero_Boleto' "
            objCommand.CommandText = strProcedure
            objCommand.CommandType = CommandType.Text
            objCommand.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Retorna_Nosso_Numero_Boleto. (2) " & ex.Message
            objTrans.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        ' Like each SqlAssemblyFile value in this method, this file name is the procedure name
        ' with .vb appended.
        Try
            objCommand = New SqlClient.SqlCommand
            objCommand.Connection = objConexao
            objCommand.Transaction = objTrans
            objCommand.CommandTimeout = 300
            strProcedure = " sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Retorna_Nosso_Numero_Boleto.vb' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Nosso_Numero_Boleto' "
            objCommand.CommandText = strProcedure
            objCommand.CommandType = CommandType.Text
            objCommand.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Retorna_Nosso_Numero_Boleto. (3) " & ex.Message
            objTrans.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Try
            objCommand = New SqlClient.SqlCommand
            objCommand.Connection = objConexao
            objCommand.Transaction = objTrans
            objCommand.CommandTimeout = 300
            strProcedure = "  sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=10 ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Nosso_Numero_Boleto' "
            objCommand.CommandText = strProcedure
            objCommand.CommandType = CommandType.Text
            objCommand.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Retorna_Nosso_Numero_Boleto. (4) " & ex.Message
            objTrans.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        ' The creates follow the same order as the six drops, and Versao_Financeiro is added at
        ' the end. Retorna_Numero_Carne and Retorna_Numero_Recibo each take a single int @Filial,
        ' so their CLR methods take one Int32 or SqlInt32.
        Try
            objCommand = New SqlClient.SqlCommand
            objCommand.Connection = objConexao
            objCommand.Transaction = objTrans
            objCommand.CommandTimeout = 300
            strProcedure = "CREATE PROCEDURE [dbo].[Retorna_Numero_Carne]  	@Filial [int]"
            strProcedure = strProcedure & " WITH EXECUTE AS CALLER AS  EXTERNAL NAME [Shop8_CLR_Financeiro].[Shop8_CLR_Financeiro.StoredProcedures].[Retorna_Numero_Carne] "
            objCommand.CommandText = strProcedure
            objCommand.CommandType = CommandType.Text
            objCommand.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Retorna_Numero_Carne. " & ex.Message
            objTrans.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Try
            objCommand = New SqlClient.SqlCommand
            objCommand.Connection = objConexao
            objCommand.Transaction = objTrans
            objCommand.CommandTimeout = 300
            strProcedure = " sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Numero_Carne' "
            objCommand.CommandText = strProcedure
            objCommand.CommandType = CommandType.Text
            objCommand.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Retorna_Numero_Carne. (2) " & ex.Message
            objTrans.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Try
            objCommand = New SqlClient.SqlCommand
            objCommand.Connection = objConexao
            objCommand.Transaction = objTrans
            objCommand.CommandTimeout = 300
            strProcedure = " sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Retorna_Numero_Carne.vb' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Numero_Carne' "
            objCommand.CommandText = strProcedure
            objCommand.CommandType = CommandType.Text
            objCommand.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Retorna_Numero_Carne. (3) " & ex.Message
            objTrans.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Try
            objCommand = New SqlClient.SqlCommand
            objCommand.Connection = objConexao
            objCommand.Transaction = objTrans
            objCommand.CommandTimeout = 300
            strProcedure = " sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=10 ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Numero_Carne'"
            objCommand.CommandText = strProcedure
            objCommand.CommandType = CommandType.Text
            objCommand.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Retorna_Numero_Carne. (4) " & ex.Message
            objTrans.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Try
            objCommand = New SqlClient.SqlCommand
            objCommand.Connection = objConexao
            objCommand.Transaction = objTrans
            objCommand.CommandTimeout = 300
            ' Here WITH EXECUTE AS CALLER ends the first piece and the second piece begins with "
            ' AS". That leading space is all that separates CALLER from AS.
            strProcedure = "CREATE PROCEDURE [dbo].[Retorna_Numero_Recibo]  @Filial [int] WITH EXECUTE AS CALLER"
            strProcedure = strProcedure & " AS EXTERNAL NAME [Shop8_CLR_Financeiro].[Shop8_CLR_Financeiro.StoredProcedures].[Retorna_Numero_Recibo]"
            objCommand.CommandText = strProcedure
            objCommand.CommandType = CommandType.Text
            objCommand.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Retorna_Numero_Recibo. " & ex.Message
            objTrans.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Try
            objCommand = New SqlClient.SqlCommand
            objCommand.Connection = objConexao
            objCommand.Transaction = objTrans
            objCommand.CommandTimeout = 300
            strProcedure = " sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Numero_Recibo' "
            objCommand.CommandText = strProcedure
            objCommand.CommandType = CommandType.Text
            objCommand.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Retorna_Numero_Recibo. (2) " & ex.Message
            objTrans.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Try
            objCommand = New SqlClient.SqlCommand
            objCommand.Connection = objConexao
            objCommand.Transaction = objTrans
            objCommand.CommandTimeout = 300
            strProcedure = " sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Retorna_Numero_Recibo.vb' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Numero_Recibo' "
            objCommand.CommandText = strProcedure
            objCommand.CommandType = CommandType.Text
            objCommand.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Retorna_Numero_Recibo. (3) " & ex.Message
            objTrans.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        ' SqlAssemblyFileLine is 10 for all seven procedures, so it does not tell them apart. Only
        ' @level1name ties each property to its procedure.
        Try
            objCommand = New SqlClient.SqlCommand
            objCommand.Connection = objConexao
            objCommand.Transaction = objTrans
            objCommand.CommandTimeout = 300
            strProcedure = "   sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=10 ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Numero_Recibo'  "
            objCommand.CommandText = strProcedure
            objCommand.CommandType = CommandType.Text
            objCommand.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Retorna_Numero_Recibo. (4) " & ex.Message
            objTrans.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        ' Versao_Financeiro is created last, and the version check above calls it. Because
        ' everything commits together, a database never sees this procedure without the rest.
        Try
            objCommand = New SqlClient.SqlCommand
            objCommand.Connection = objConexao
            objCommand.Transaction = objTrans
            objCommand.CommandTimeout = 300
            ' Created with no parameters, matching the argument-free batch "Versao_Financeiro"
            ' that the version check sends. If it declared parameters without defaults, that check
            ' would throw, its catch would swallow the error, and every run would reinstall.
            strProcedure = "CREATE PROCEDURE [dbo].[Versao_Financeiro]  WITH EXECUTE AS CALLER "
            strProcedure = strProcedure & " AS EXTERNAL NAME [Shop8_CLR_Financeiro].[Shop8_CLR_Financeiro.StoredProcedures].[Versao_Financeiro] "
            objCommand.CommandText = strProcedure
            objCommand.CommandType = CommandType.Text
            objCommand.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Versao_Financeiro. " & ex.Message
            objTrans.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Try
            objCommand = New SqlClient.SqlCommand
            objCommand.Connection = objConexao
            objCommand.Transaction = objTrans
            objCommand.CommandTimeout = 300
            ' Once this property and the next two succeed, the commit makes Versao_Financeiro
            ' callable again. A later run's check then reaches it and compares its result with
            ' "3".
            strProcedure = "sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Versao_Financeiro' "
            objCommand.CommandText = strProcedure
            objCommand.CommandType = CommandType.Text
            objCommand.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Versao_Financeiro. (2)  " & ex.Message
            objTrans.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Try
            objCommand = New SqlClient.SqlCommand
            objCommand.Connection = objConexao
            objCommand.Transaction = objTrans
            objCommand.CommandTimeout = 300
            strProcedure = "sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Versao_Financeiro.vb' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Versao_Financeiro'"
            objCommand.CommandText = strProcedure
            objCommand.CommandType = CommandType.Text
            objCommand.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Versao_Financeiro. (3)  " & ex.Message
            objTrans.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Try
            objCommand = New SqlClient.SqlCommand
            objCommand.Connection = objConexao
            objCommand.Transaction = objTrans
            objCommand.CommandTimeout = 300
            strProcedure = "sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=10 ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Versao_Financeiro'"
            objCommand.CommandText = strProcedure
            objCommand.CommandType = CommandType.Text
            objCommand.ExecuteNonQuery()
        Catch ex As Exception
            ' Worked trace: a failure here, the last of the 36 statements on objTrans, still
            ' undoes all of them. The old assembly and the six procedures dropped inside the
            ' transaction return, the new assembly and the seven creates vanish, and
            ' Versao_Financeiro, dropped before the transaction began, stays absent.
            Mensagem.Text = "Erro ao criar procedure Versao_Financeiro. (4)  " & ex.Message
            objTrans.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        ' Reached only when every drop and create has succeeded. The assembly, the seven
        ' procedures and their properties become visible together.
        objTrans.Commit()

        'Conclui o processo                
        Mensagem.Text = "CLR Atualizada."


    End Sub


End Class
