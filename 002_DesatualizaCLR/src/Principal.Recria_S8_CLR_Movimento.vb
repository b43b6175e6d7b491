Imports System.Data.SqlClient

Partial Public Class Principal
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Reinstalls the Shop8_CLR_Movimento assembly and its stored procedures on the database chosen
    ''' by Banco_Real. Everything after the version check runs in one transaction on one connection.
    ''' All procedures are dropped, then the assembly; the assembly is recreated from the DLL beside
    ''' this program, and each procedure is recreated with its extended properties. Any failing step
    ''' rolls back, shows its message in Mensagem and returns.
    ''' </summary>
    Private Sub Recria_S8_CLR_Movimento()
        ' Senha and Nome_Servidor are handed to Abre_ARQID along with the entry name. Nothing
        ' later in this method reads either variable, so whatever they hold after the call has no
        ' effect on the update.
        Dim Senha As String
        Dim Nome_Servidor As String
        ' Every command below shares this connection, and the transaction is begun on it, so it
        ' must stay open until Commit or Rollback.
        Dim ComandoStr As New SqlConnection
        ' Each step replaces this with a fresh SqlCommand, so no text, type or transaction carries
        ' over from the step before.
        Dim Comando As New SqlCommand
        ' Filled once from the scalar that Versao_Movimento returns and compared only against "3".
        ' It plays no part in anything after the version check.
        Dim Versao As String
        ' Holds the text of one CREATE PROCEDURE or sp_addextendedproperty batch at a time. Each
        ' step starts by assigning it afresh before appending, so no fragment from an earlier
        ' procedure can leak into the next statement.
        Dim SQLStr As String

        ' Both start empty before Abre_ARQID runs, whichever of the two entries is chosen below.
        Senha = ""
        Nome_Servidor = ""

        'ATUALIZA AS PROCEDURES NO BANCO DE DADOS CLIENTE

        If Me.Banco_Real.Checked = True Then
            ' Banco_Real checked selects the "S8_Real" entry, otherwise "S8_Teste"; the returned
            ' text is used directly as the connection string.
            Glob_Conexão = Abre_ARQID("S8_Real", Application.StartupPath, Senha, Nome_Servidor, 30)
        Else
            ' Both branches pass the same startup path and the same last argument. The real and
            ' test paths therefore differ only in the entry name Abre_ARQID receives.
            Glob_Conexão = Abre_ARQID("S8_Teste", Application.StartupPath, Senha, Nome_Servidor, 30)
        End If

        'Conectando
        ComandoStr.ConnectionString = Glob_Conexão
        ' Open sits outside any Try, so a bad connection string or an unreachable server raises
        ' its exception to the caller. That happens before Gravar_Assembly_S8_CLR_Movimento runs
        ' and before this method writes any status text.
        ComandoStr.Open()

        ' The outcome of this call is read only from Glob_Erro.
        Call Gravar_Assembly_S8_CLR_Movimento()

        ' No transaction exists yet, so leaving here needs no rollback.
        If Glob_Erro Then
            ' This method writes no text of its own on this path, since the status message below
            ' has not been set yet.
            Exit Sub
        End If

        ' This text stays on screen through the whole run. It is replaced by the version-3 notice,
        ' by a step's error message, or by "CLR Atualizada." at the end.
        Mensagem.Text = "Atualizando o sistema... "

        ' Lets the label repaint before the long, blocking database calls start on the UI thread.
        System.Windows.Forms.Application.DoEvents()

        ' The version check runs outside the transaction. Any exception here is ignored and the
        ' full reinstall follows, for example when Versao_Movimento does not exist yet.
        Try

            'consultando se CLR ja atualizada
            Comando = New SqlCommand
            Comando.Connection = ComandoStr
            ' 300 seconds, five minutes per command, against the SqlCommand default of 30; every
            ' command below gets the same limit.
            Comando.CommandTimeout = 300
            ' With CommandType.Text, a batch whose first statement is a procedure name runs that
            ' procedure without EXEC. The sys.sp_addextendedproperty batches below depend on the
            ' same rule, so nothing may be placed before the name.
            Comando.CommandText = "Versao_Movimento"
            Comando.CommandType = CommandType.Text
            ' ExecuteScalar gives the first column of the first row. No row yields Nothing, which
            ' compares unequal to "3"; a database NULL cannot be converted to String and lands in
            ' the Catch.
            Versao = Comando.ExecuteScalar()
            ' This is a string comparison, so only the exact text "3" skips the update; "3.0" or "
            ' 3" would reinstall.
            If Versao = "3" Then 'CLR atualizada com sucesso
                ' Reached for any result that converts to the text "3". For example, an int 3 or
                ' the string "3" both pass, while 30 or "3.1" fall through to the full reinstall.
                Mensagem.Text = "Este banco de dados já está executando a versão 3."
                ' Every exit from here on re-enables B_Atualizar and restores the default cursor
                ' so the form can be used again.
                B_Atualizar.Enabled = True
                Me.Cursor = Cursors.Default
                ' Returning here leaves the database untouched. No transaction was begun and no
                ' drop has run, so the assembly and its procedures stay exactly as they were
                ' found.
                Exit Sub
            End If

        Catch ex As Exception

        End Try

        'iniciando a transação
        Dim Transação As SqlTransaction

        ' From here every command must have Transaction set to Transação. SqlClient rejects a
        ' command on this connection that lacks it while the transaction is pending.
        Transação = ComandoStr.BeginTransaction

        ' This is the only drop whose failure is ignored, so a database without Versao_Movimento
        ' can still be updated. It is recreated last.
        Try

            ' apagando a procedure Versao_Movimento
            Comando = New SqlCommand
            Comando.Connection = ComandoStr
            Comando.Transaction = Transação
            ' The 300-second limit applies to each command separately, not to the whole update.
            ' There are 47 statements in the transaction: 9 procedure drops, the assembly drop and
            ' create, 9 procedure creates and 27 properties. The worst case is therefore 47 × 300
            ' = 14,100 seconds, close to four hours, with the form blocked.
            Comando.CommandTimeout = 300
            ' The procedure is named with its dbo schema, matching the [dbo] used when it is
            ' recreated at the end. A procedure of the same name in another schema is neither
            ' dropped nor replaced.
            Comando.CommandText = "  Drop procedure dbo.Versao_Movimento "
            Comando.CommandType = CommandType.Text
            ' The row count from ExecuteNonQuery is ignored here and in every step below. Only an
            ' exception decides whether the update carries on or rolls back.
            Comando.ExecuteNonQuery()

        Catch ex As Exception

        End Try

        ' Each of these drops must succeed. If the procedure does not exist, the whole update is
        ' rolled back.
        Try

            ' apagando a procedure Retorna_Sequencia
            Comando = New SqlCommand
            ' Each drop below follows the same shape: a new command joined to Transação, the same
            ' time limit and one DROP statement. Only the procedure name in the statement and in
            ' the message changes.
            Comando.Connection = ComandoStr
            Comando.Transaction = Transação
            Comando.CommandTimeout = 300
            Comando.CommandText = "  Drop procedure dbo.Retorna_Sequencia "
            Comando.CommandType = CommandType.Text
            ' DROP PROCEDURE needs ALTER on the schema or CONTROL on the procedure for the login
            ' in the connection string. A login without that permission fails here, at the first
            ' required drop.
            Comando.ExecuteNonQuery()

        Catch ex As Exception
            ' This method reports a failure only through Mensagem. The exception is neither
            ' rethrown nor returned, so a caller can learn the outcome only from the label and
            ' from Transação having been rolled back.
            Mensagem.Text = "Erro ao apagar procedure Retorna_Sequencia." & ex.Message
            ' Rollback also undoes the drops already done, since SQL Server DDL is transactional,
            ' so the database keeps its previous assembly and procedures.
            Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            ' Leaving right after Rollback means no later step runs. No command ever tries to use
            ' a transaction that has already ended.
            Exit Sub
        End Try

        Try

            ' apagando a procedure Retorna_Sequencia_OS
            Comando = New SqlCommand
            Comando.Connection = ComandoStr
            Comando.Transaction = Transação
            Comando.CommandTimeout = 300
            ' Retorna_Sequencia_OS is dropped second but recreated third. The order among the
            ' procedure drops is free, because no drop depends on another procedure; the only
            ' requirement is that all of them come before the assembly drop.
            Comando.CommandText = " Drop procedure dbo.Retorna_Sequencia_OS "
            Comando.CommandType = CommandType.Text
            Comando.ExecuteNonQuery()


        Catch ex As Exception
            ' The messages follow the order of the statements, so the text shown after a failure
            ' tells how far the run got before everything was undone.
            Mensagem.Text = "Erro ao apagar procedure Retorna_Sequencia_OS." & ex.Message
            Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        ' Each Try guards exactly one statement. Its Catch therefore always knows which statement
        ' failed and can name it in Mensagem.
        Try

            ' apagando a procedure 'Retorna_Sequencia_Por_Operacao'
            Comando = New SqlCommand
            Comando.Connection = ComandoStr
            Comando.Transaction = Transação
            Comando.CommandTimeout = 300
            ' Dropping by name ignores the parameter list. This works whatever signature the
            ' existing procedure has, which is what lets the create step below define a different
            ' one.
            Comando.CommandText = "  Drop procedure dbo.Retorna_Sequencia_Por_Operacao"
            Comando.CommandType = CommandType.Text
            Comando.ExecuteNonQuery()


        Catch ex As Exception
            Mensagem.Text = "Erro ao apagar procedure Retorna_sequencia_por_Operacao." & ex.Message
            Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub

        End Try

        Try

            ' apagando a procedure Lanca_Serv_Conta_Cliente
            Comando = New SqlCommand
            Comando.Connection = ComandoStr
            Comando.Transaction = Transação
            Comando.CommandTimeout = 300
            ' Lanca_Serv_Conta_Cliente is later bound to a different class of the assembly than
            ' Lanca_Prod_Conta_Cliente. A drop needs only the name, so both are removed the same
            ' way.
            Comando.CommandText = "  Drop procedure dbo.Lanca_Serv_Conta_Cliente"
            Comando.CommandType = CommandType.Text
            Comando.ExecuteNonQuery()

        Catch ex As Exception
            Mensagem.Text = "Erro ao apagar procedure Lanca_Serv_Conta_Cliente." & ex.Message
            Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub

        End Try

        Try

            ' apagando a procedure Inicia_Estoque_Produto 
            Comando = New SqlCommand
            Comando.Connection = ComandoStr
            Comando.Transaction = Transação
            Comando.CommandTimeout = 300
            ' Each DROP runs inside Transação and keeps its schema lock until Commit or Rollback.
            ' Other sessions that call these procedures wait until the update ends or their own
            ' timeout expires.
            Comando.CommandText = "  Drop procedure dbo.Inicia_Estoque_Produto"
            Comando.CommandType = CommandType.Text
            Comando.ExecuteNonQuery()

        Catch ex As Exception
            Mensagem.Text = "Erro ao apagar procedure Inicia_Estoque_Produto." & ex.Message
            Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub

        End Try

        Try

            ' apagando a procedure Movimenta_Estoque
            Comando = New SqlCommand
            Comando.Connection = ComandoStr
            Comando.Transaction = Transação
            Comando.CommandTimeout = 300
            Comando.CommandText = "  Drop procedure dbo.Movimenta_Estoque "
            Comando.CommandType = CommandType.Text
            Comando.ExecuteNonQuery()

        Catch ex As Exception
            Mensagem.Text = "Erro ao apagar procedure Movimenta_Estoque." & ex.Message
            Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub

        End Try

        Try

            ' apagando a procedure Retorna_Nota
            Comando = New SqlCommand
            Comando.Connection = ComandoStr
            Comando.Transaction = Transação
            Comando.CommandTimeout = 300
            Comando.CommandText = "  Drop procedure dbo.Retorna_Nota "
            Comando.CommandType = CommandType.Text
            Comando.ExecuteNonQuery()

        Catch ex As Exception
            Mensagem.Text = "Erro ao apagar procedure Retorna_Nota." & ex.Message
            Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub

        End Try

        Try
            ' apagando a procedure Lanca_Prod_Conta_Cliente
            Comando = New SqlCommand
            Comando.Connection = ComandoStr
            Comando.Transaction = Transação
            Comando.CommandTimeout = 300
            ' This is the last of the eight drops that must succeed. Together with
            ' Versao_Movimento they make the nine procedures recreated below, so the drop list and
            ' the create list name the same procedures. A new procedure needs an entry in both.
            Comando.CommandText = "Drop procedure dbo.Lanca_Prod_Conta_Cliente"
            Comando.CommandType = CommandType.Text
            Comando.ExecuteNonQuery()

        Catch ex As Exception
            Mensagem.Text = "Erro ao apagar procedure Lanca_Prod_Conta_Cliente." & ex.Message
            Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub

        End Try

        ' This must follow all the procedure drops, because SQL Server refuses to drop an assembly
        ' while objects still reference it.
        Try
            ' apagando o Assembly
            Comando = New SqlCommand
            Comando.Connection = ComandoStr
            Comando.Transaction = Transação
            Comando.CommandTimeout = 300
            ' This drop also fails, and everything rolls back, when no assembly of this name
            ' exists. The update therefore assumes the database already holds Shop8_CLR_Movimento.
            Comando.CommandText = "Drop assembly Shop8_CLR_Movimento"
            Comando.CommandType = CommandType.Text
            Comando.ExecuteNonQuery()

        Catch ex As Exception
            Mensagem.Text = "Erro ao assembly Shop8_CLR_Movimento. " & ex.Message
            Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub

        End Try

        ' The path is read by the SQL Server service, not by this program, so the DLL must sit
        ' where that server can reach it under the same path. SAFE grants the assembly the most
        ' restricted CLR permission set.
        Try
            'criando o Assembly
            Comando = New SqlCommand
            Comando.Connection = ComandoStr
            Comando.Transaction = Transação
            Comando.CommandTimeout = 300
            ' With a startup path such as C:\Shop8 the statement reads FROM
            ' 'C:\Shop8\Shop8_CLR_Movimento.dll'. SQL Server copies the file's bytes into the
            ' database during this statement, so the file is needed only for this step, not when
            ' the procedures are later called.
            Comando.CommandText = "Create ASSEMBLY Shop8_CLR_Movimento FROM '" & Application.StartupPath & "\Shop8_CLR_Movimento.dll' WITH PERMISSION_SET=SAFE"
            Comando.CommandType = CommandType.Text
            Comando.ExecuteNonQuery()

        Catch ex As Exception
            ' A failure here usually means the server could not read the file at that path or the
            ' DLL breaks the SAFE rules. Either way, the rollback brings back the old assembly and
            ' the dropped procedures.
            Mensagem.Text = "Erro ao criar assembly Shop8_CLR_Movimento. " & ex.Message
            Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub

        End Try
        ' Procedures can only be created once the assembly exists. EXTERNAL NAME is
        ' [assembly].[namespace.class].[method], and the class differs per procedure
        ' (StoredProcedures, UserDefinedFunctions, Procedures). It must match the DLL exactly.
        Try
            ' Criando a procedure Retorna_Sequencia
            Comando = New SqlCommand
            Comando.Connection = ComandoStr
            Comando.Transaction = Transação
            Comando.CommandTimeout = 300
            ' Parameters are bound to the CLR method by position, so their order, count and types
            ' must match its signature.
            SQLStr = " CREATE PROCEDURE [dbo].[Retorna_Sequencia] @Filial [int] "
            ' The first part must be the assembly name from CREATE ASSEMBLY above. The middle part
            ' is the full type name in the DLL, namespace included. SQL Server resolves the class
            ' and method while creating the procedure, so a wrong name fails here and not when the
            ' procedure is called.
            SQLStr = SQLStr & " WITH EXECUTE AS CALLER AS  EXTERNAL NAME [Shop8_CLR_Movimento].[Shop8_CLR_Movimento.StoredProcedures].[Retorna_Sequencia] "
            Comando.CommandText = SQLStr
            Comando.CommandType = CommandType.Text
            Comando.ExecuteNonQuery()

        Catch ex As Exception
            ' From this point on, a rollback also removes the new assembly created above. The
            ' database returns to its previous assembly and procedures together.
            Mensagem.Text = "Erro ao criar procedure Retorna_Sequencia. " & ex.Message
            Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub

        End Try
        ' Three extended properties follow each created procedure. sp_addextendedproperty fails on
        ' a name that already exists; that cannot happen here, because dropping the procedure
        ' removed its properties. The message suffixes (2), (3) and (4) tell which of the three
        ' calls failed.
        Try
            ' Extended properties live in the same database as the procedure and are written
            ' inside Transação. A later rollback removes them along with the procedure they
            ' describe.
            Comando = New SqlCommand
            Comando.Connection = ComandoStr
            Comando.Transaction = Transação
            Comando.CommandTimeout = 300
            ' level0 and level1 together point the property at dbo.Retorna_Sequencia. A level1name
            ' that does not match an existing procedure makes the call fail, so this message
            ' appears and the whole update rolls back.
            SQLStr = " sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Sequencia'"
            Comando.CommandText = SQLStr
            Comando.CommandType = CommandType.Text
            Comando.ExecuteNonQuery()

        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Retorna_Sequencia (2).  " & ex.Message
            Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub

        End Try

        Try
            Comando = New SqlCommand
            Comando.Connection = ComandoStr
            Comando.Transaction = Transação
            Comando.CommandTimeout = 300
            ' The value is plain text. SQL Server does not use it to find or load code, so the
            ' file named need not exist anywhere.
            SQLStr = " sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Retorna_Sequencia.vb' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Sequencia'"
            Comando.CommandText = SQLStr
            Comando.CommandType = CommandType.Text
            Comando.ExecuteNonQuery()

        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Retorna_Sequencia (3).  " & ex.Message
            Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub

        End Try

        Try
            Comando = New SqlCommand
            Comando.Connection = ComandoStr
            Comando.Transaction = Transação
            Comando.CommandTimeout = 300
            ' @value=10 is an int, so this property is stored as an integer sql_variant while the
            ' other two are nvarchar.
            SQLStr = " sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=10 ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Sequencia'"
            Comando.CommandText = SQLStr
            Comando.CommandType = CommandType.Text
            Comando.ExecuteNonQuery()

        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Retorna_Sequencia (4).  " & ex.Message
            Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub

        End Try

        ' Creates run in a different order from the drops. Each CREATE refers only to the
        ' assembly, not to another procedure, so any order works once the assembly exists.
        Try
            ' Criando a procedure 'Retorna_Sequencia_Por_Operacao'
            Comando = New SqlCommand
            Comando.Connection = ComandoStr
            Comando.Transaction = Transação
            Comando.CommandTimeout = 300
            ' The CLR method Retorna_Sequencia_Por_Operacao must take an integer first and a
            ' string second. nvarchar(4000) is the size used for every string parameter created in
            ' this method.
            SQLStr = " CREATE PROCEDURE [dbo].[Retorna_Sequencia_Por_Operacao]	@Filial [int], 	@Campo_Operacao [nvarchar](4000) "
            SQLStr = SQLStr & " WITH EXECUTE AS CALLER AS EXTERNAL NAME [Shop8_CLR_Movimento].[Shop8_CLR_Movimento.StoredProcedures].[Retorna_Sequencia_Por_Operacao] "
            Comando.CommandText = SQLStr
            Comando.CommandType = CommandType.Text
            Comando.ExecuteNonQuery()

        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Retorna_Sequencia_por_Operacao. " & ex.Message
            Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub

        End Try

        Try
            Comando = New SqlCommand
            Comando.Connection = ComandoStr
            Comando.Transaction = Transação
            Comando.CommandTimeout = 300
            ' The property names and the AutoDeployed value are the same for all nine procedures.
            ' Only level1name, the file text and the line value can differ from one procedure to
            ' the next.
            SQLStr = " sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Sequencia_Por_Operacao' "
            Comando.CommandText = SQLStr
            Comando.CommandType = CommandType.Text
            Comando.ExecuteNonQuery()

        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Retorna_Sequencia_por_Operacao (2). " & ex.Message
            Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub

        End Try

        Try
            Comando = New SqlCommand
            Comando.Connection = ComandoStr
            Comando.Transaction = Transação
            Comando.CommandTimeout = 300
            ' Uses the same file name as Retorna_Sequencia; only the line value 84 below tells the
            ' two apart.
            SQLStr = "sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Retorna_Sequencia.vb' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Sequencia_Por_Operacao'"
            Comando.CommandText = SQLStr
            Comando.CommandType = CommandType.Text
            Comando.ExecuteNonQuery()

        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Retorna_Sequencia_por_Operacao (3) . " & ex.Message
            Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub

        End Try

        Try
            Comando = New SqlCommand
            Comando.Connection = ComandoStr
            Comando.Transaction = Transação
            Comando.CommandTimeout = 300
            ' Like every line value in this method, 84 is an int literal, and nothing here reads
            ' it back.
            SQLStr = "sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=84 ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Sequencia_Por_Operacao'"
            Comando.CommandText = SQLStr
            Comando.CommandType = CommandType.Text
            Comando.ExecuteNonQuery()

        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Retorna_Sequencia_por_Operacao (4) . " & ex.Message
            Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub

        End Try

        Try
            ' Criando a procedure Retorna_Sequencia_OS 
            Comando = New SqlCommand
            Comando.Connection = ComandoStr
            Comando.Transaction = Transação
            Comando.CommandTimeout = 300
            ' Takes the same single int parameter as Retorna_Sequencia and binds to the same
            ' StoredProcedures class; only the method name differs.
            SQLStr = " CREATE PROCEDURE [dbo].[Retorna_Sequencia_OS] 	@Filial [int] "
            SQLStr = SQLStr & " WITH EXECUTE AS CALLER  AS  EXTERNAL NAME [Shop8_CLR_Movimento].[Shop8_CLR_Movimento.StoredProcedures].[Retorna_Sequencia_OS] "
            Comando.CommandText = SQLStr
            Comando.CommandType = CommandType.Text
            Comando.ExecuteNonQuery()

        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Retorna_Sequencia_OS . " & ex.Message
            Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub

        End Try

        ' The failure messages for this procedure's properties are numbered (1) to (3), not (2) to
        ' (4) as elsewhere.
        Try
            Comando = New SqlCommand
            Comando.Connection = ComandoStr
            Comando.Transaction = Transação
            Comando.CommandTimeout = 300
            SQLStr = "  sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Sequencia_OS' "
            Comando.CommandText = SQLStr
            Comando.CommandType = CommandType.Text
            Comando.ExecuteNonQuery()

        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Retorna_Sequencia_OS (1) . " & ex.Message
            Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub

        End Try

        Try
            Comando = New SqlCommand
            Comando.Connection = ComandoStr
            Comando.Transaction = Transação
            Comando.CommandTimeout = 300
            ' Unlike Retorna_Sequencia_Por_Operacao, this procedure gets a file name of its own in
            ' this property.
            SQLStr = " sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Retorna_Sequencia_OS.vb' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Sequencia_OS'"
            Comando.CommandText = SQLStr
            Comando.CommandType = CommandType.Text
            Comando.ExecuteNonQuery()

        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Retorna_Sequencia_OS (2) . " & ex.Message
            Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub

        End Try

        Try
            Comando = New SqlCommand
            Comando.Connection = ComandoStr
            Comando.Transaction = Transação
            Comando.CommandTimeout = 300
            SQLStr = " sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=10 ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Sequencia_OS'"
            Comando.CommandText = SQLStr
            Comando.CommandType = CommandType.Text
            Comando.ExecuteNonQuery()

        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Retorna_Sequencia_OS (3) . " & ex.Message
            Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub

        End Try

        Try
            'Criando a procedure Lanca_Serv_Conta_Cliente'
            Comando = New SqlCommand
            Comando.Connection = ComandoStr
            Comando.Transaction = Transação
            Comando.CommandTimeout = 300
            SQLStr = " CREATE PROCEDURE [dbo].[Lanca_Serv_Conta_Cliente] "
            ' Six parameters, in the order int, bigint, datetime, bigint, datetime, nvarchar. On
            ' the CLR side bigint maps to a 64-bit integer and datetime to a date-time value, so
            ' each position in the method's signature must use the matching type.
            SQLStr = SQLStr & " @Filial [int], @Sequencia [bigint], 	@Data [datetime], 	@Cliente [bigint], 	@Data_Alteracao [datetime], @Formato_Data_SQL [nvarchar](4000) "
            ' Binds to the UserDefinedFunctions class, not StoredProcedures, although it is
            ' created as a procedure.
            SQLStr = SQLStr & " WITH EXECUTE AS CALLER AS EXTERNAL NAME [Shop8_CLR_Movimento].[Shop8_CLR_Movimento.UserDefinedFunctions].[Lanca_Serv_Conta_Cliente] "
            Comando.CommandText = SQLStr
            Comando.CommandType = CommandType.Text
            Comando.ExecuteNonQuery()

        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Lanca_Serv_Conta_cliente. " & ex.Message
            Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub

        End Try

        Try
            Comando = New SqlCommand
            Comando.Connection = ComandoStr
            Comando.Transaction = Transação
            Comando.CommandTimeout = 300
            SQLStr = "  sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Lanca_Serv_Conta_Cliente'"
            Comando.CommandText = SQLStr
            Comando.CommandType = CommandType.Text
            Comando.ExecuteNonQuery()

        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Lanca_Serv_Conta_cliente (2). " & ex.Message
            Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub

        End Try

        Try
            Comando = New SqlCommand
            Comando.Connection = ComandoStr
            Comando.Transaction = Transação
            Comando.CommandTimeout = 300
            SQLStr = " sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Lanca_Serv_Conta_Cliente.vb' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Lanca_Serv_Conta_Cliente' "
            Comando.CommandText = SQLStr
            Comando.CommandType = CommandType.Text
            Comando.ExecuteNonQuery()

        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Lanca_Serv_Conta_cliente (3). " & ex.Message
            Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub

        End Try

        Try
            Comando = New SqlCommand
            Comando.Connection = ComandoStr
            Comando.Transaction = Transação
            Comando.CommandTimeout = 300
            ' The value 9 is used here and for Inicia_Estoque_Produto; every other procedure gets
            ' 10, except Retorna_Sequencia_Por_Operacao with 84.
            SQLStr = " sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=9 ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Lanca_Serv_Conta_Cliente' "
            Comando.CommandText = SQLStr
            Comando.CommandType = CommandType.Text
            Comando.ExecuteNonQuery()

        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Lanca_Serv_Conta_cliente (4). " & ex.Message
            Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub

        End Try

        Try
            'Criando a procedure Inicia_Estoque_Produto 
            Comando = New SqlCommand
            Comando.Connection = ComandoStr
            Comando.Transaction = Transação
            Comando.CommandTimeout = 300
            ' Ten parameters: one string, @Produto, followed by nine ints from @Classe to @Cor.
            ' The CLR method must list them in the same order with the same types.
            SQLStr = " CREATE PROCEDURE [dbo].[Inicia_Estoque_Produto] @Produto [nvarchar](4000), @Classe [int], 	@Subclasse [int], 	@Grupo [int], 	@Familia [int], @Pesq1 [int], @Pesq2 [int], @Pesq3 [int],@Tamanho [int], @Cor [int] "
            ' Inicia_Estoque_Produto and Movimenta_Estoque bind to the Procedures class.
            SQLStr = SQLStr & " WITH EXECUTE AS CALLER AS EXTERNAL NAME [Shop8_CLR_Movimento].[Shop8_CLR_Movimento.Procedures].[Inicia_Estoque_Produto] "
            Comando.CommandText = SQLStr
            Comando.CommandType = CommandType.Text
            Comando.ExecuteNonQuery()

        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Inicia_Estoque_Produto. " & ex.Message
            Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Try
            Comando = New SqlCommand
            Comando.Connection = ComandoStr
            Comando.Transaction = Transação
            Comando.CommandTimeout = 300
            SQLStr = " sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Inicia_Estoque_Produto'"
            Comando.CommandText = SQLStr
            Comando.CommandType = CommandType.Text
            Comando.ExecuteNonQuery()

        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Inicia_Estoque_Produto. (2) " & ex.Message
            Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Try
            Comando = New SqlCommand
            Comando.Connection = ComandoStr
            Comando.Transaction = Transação
            Comando.CommandTimeout = 300
            SQLStr = " sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Inicia_Estoque_Produto.vb' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Inicia_Estoque_Produto' "
            Comando.CommandText = SQLStr
            Comando.CommandType = CommandType.Text
            Comando.ExecuteNonQuery()

        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Inicia_Estoque_Produto. (3) " & ex.Message
            Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Try
            Comando = New SqlCommand
            Comando.Connection = ComandoStr
            Comando.Transaction = Transação
            Comando.CommandTimeout = 300
            SQLStr = " sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=9 ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Inicia_Estoque_Produto'"
            Comando.CommandText = SQLStr
            Comando.CommandType = CommandType.Text
            Comando.ExecuteNonQuery()

        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Inicia_Estoque_Produto. (4) " & ex.Message
            Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Try
            'Criando a procedure Movimenta_Estoque
            Comando = New SqlCommand
            Comando.Connection = ComandoStr
            Comando.Transaction = Transação
            Comando.CommandTimeout = 300
            ' The parameter names keep their accented letters (@Edição, @Série, @Descrição,
            ' @Tabela_Preço, @Nome_Médio, @Usuário, @Ordem_Serviço), so callers passing parameters
            ' by name must use the same spelling. Each piece ends with a comma or the next begins
            ' with a space; keep one of them when editing.
            SQLStr = " CREATE PROCEDURE [dbo].[Movimenta_Estoque] "
            ' Movimenta_Estoque takes 38 parameters in all: 7 in this piece, then 7, 8, 6, 6 and 4
            ' in the pieces that follow. Adding or moving one means changing the CLR method's
            ' signature in the DLL to match position by position.
            SQLStr = SQLStr & " @Filial [int], @Data [datetime],@Hora [nvarchar](4000),@Produto [nvarchar](4000),@Tipo_Mov [nvarchar](4000),@Tamanho [int],@Cor [int], "
            ' @Desfazendo is bit, which the CLR method receives as a boolean. @Qtde, like every
            ' float parameter in this list, maps to a double.
            SQLStr = SQLStr & " @Edição [bigint],@Série [nvarchar](4000),@Lote [nvarchar](4000),@Validade [datetime],@Aumenta_Diminui [nvarchar](4000),@Desfazendo [bit],@Qtde [float], "
            ' This piece ends with a comma and the next one starts without a space. The comma
            ' alone keeps @Vende2 and @Perc_Vende2 apart.
            SQLStr = SQLStr & " @Valor [float],	@Cli_For [bigint],@Sequencia [bigint],@Descrição [nvarchar](4000),@Vende1 [int],@Perc_Vende1 [float],@Comis_Vende1 [float],@Vende2 [int],"
            SQLStr = SQLStr & "@Perc_Vende2 [float],@Comis_Vende2 [float],@Comissionado [bigint],@Perc_Comissionado [float],@Perc_Vista [float],@Perc_Prazo [float],"
            SQLStr = SQLStr & " @Tabela_Preço [nvarchar](4000),	@Nome_Custo [nvarchar](4000),@Nome_Médio [nvarchar](4000),@Usuário [int],@Caixa [int],@Referencia_Interna [nvarchar](4000),"
            SQLStr = SQLStr & " @Observacao [nvarchar](4000),@Qtde_Etiquetas [int],	@Ordem_Serviço [int],@Formato_Data_SQL [nvarchar](4000)"
            ' The parameter list ends without a comma and this piece starts with a space. A
            ' trailing comma left on the last parameter would make the statement invalid and roll
            ' back the whole update.
            SQLStr = SQLStr & " WITH EXECUTE AS CALLER AS EXTERNAL NAME [Shop8_CLR_Movimento].[Shop8_CLR_Movimento.Procedures].[Movimenta_Estoque]"
            Comando.CommandText = SQLStr
            Comando.CommandType = CommandType.Text
            Comando.ExecuteNonQuery()

        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Movimenta_Estoque " & ex.Message
            Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Try
            Comando = New SqlCommand
            Comando.Connection = ComandoStr
            Comando.Transaction = Transação
            Comando.CommandTimeout = 300
            SQLStr = "  sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Movimenta_Estoque' "
            Comando.CommandText = SQLStr
            Comando.CommandType = CommandType.Text
            Comando.ExecuteNonQuery()

        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Movimenta_Estoque. (2) " & ex.Message
            Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Try
            Comando = New SqlCommand
            Comando.Connection = ComandoStr
            Comando.Transaction = Transação
            Comando.CommandTimeout = 300
            SQLStr = " sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Movimenta_Estoque.vb' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Movimenta_Estoque' "
            Comando.CommandText = SQLStr
            Comando.CommandType = CommandType.Text
            Comando.ExecuteNonQuery()

        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Movimenta_Estoque. (3) " & ex.Message
            Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Try
            Comando = New SqlCommand
            Comando.Connection = ComandoStr
            Comando.Transaction = Transação
            Comando.CommandTimeout = 300
            SQLStr = "  sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=10 ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Movimenta_Estoque' "
            Comando.CommandText = SQLStr
            Comando.CommandType = CommandType.Text
            Comando.ExecuteNonQuery()

        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Movimenta_Estoque. (4) " & ex.Message
            Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Try
            'Criando a procedure Retorna_Nota
            Comando = New SqlCommand
            Comando.Connection = ComandoStr
            Comando.Transaction = Transação
            Comando.CommandTimeout = 300
            ' Two parameters, an int and a string. Retorna_Nota binds to StoredProcedures, like
            ' the Retorna_Sequencia family.
            SQLStr = " CREATE PROCEDURE [dbo].[Retorna_Nota]	@Filial [int],	@Tipo [nvarchar](4000)"
            SQLStr = SQLStr & " WITH EXECUTE AS CALLER AS EXTERNAL NAME [Shop8_CLR_Movimento].[Shop8_CLR_Movimento.StoredProcedures].[Retorna_Nota] "
            Comando.CommandText = SQLStr
            Comando.CommandType = CommandType.Text
            Comando.ExecuteNonQuery()

        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Retorna_Nota. " & ex.Message
            Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Try
            Comando = New SqlCommand
            Comando.Connection = ComandoStr
            Comando.Transaction = Transação
            Comando.CommandTimeout = 300
            SQLStr = " sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Nota' "
            Comando.CommandText = SQLStr
            Comando.CommandType = CommandType.Text
            Comando.ExecuteNonQuery()

        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Retorna_Nota. (2) " & ex.Message
            Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Try
            Comando = New SqlCommand
            Comando.Connection = ComandoStr
            Comando.Transaction = Transação
            Comando.CommandTimeout = 300
            SQLStr = " sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Retorna_Nota.vb' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Nota'"
            Comando.CommandText = SQLStr
            Comando.CommandType = CommandType.Text
            Comando.ExecuteNonQuery()

        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Retorna_Nota. (3) " & ex.Message
            Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Try
            Comando = New SqlCommand
            Comando.Connection = ComandoStr
            Comando.Transaction = Transação
            Comando.CommandTimeout = 300
            SQLStr = " sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=10 ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Nota' "
            Comando.CommandText = SQLStr
            Comando.CommandType = CommandType.Text
            Comando.ExecuteNonQuery()

        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Retorna_Nota. (4) " & ex.Message
            Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Try
            'Criando a procedure Lanca_Prod_Conta_Cliente
            Comando = New SqlCommand
            Comando.Connection = ComandoStr
            Comando.Transaction = Transação
            Comando.CommandTimeout = 300
            ' Same parameter list as Lanca_Serv_Conta_Cliente, but bound to the StoredProcedures
            ' class.
            SQLStr = "  CREATE PROCEDURE [dbo].[Lanca_Prod_Conta_Cliente] @Filial [int],@Sequencia [bigint],@Data [datetime],"
            SQLStr = SQLStr & " @Cliente [bigint],@Data_Alteracao [datetime],@Formato_Data_SQL [nvarchar](4000) "
            SQLStr = SQLStr & " WITH EXECUTE AS CALLER AS EXTERNAL NAME [Shop8_CLR_Movimento].[Shop8_CLR_Movimento.StoredProcedures].[Lanca_Prod_Conta_Cliente] "
            Comando.CommandText = SQLStr
            Comando.CommandType = CommandType.Text
            Comando.ExecuteNonQuery()

        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Lanca_Prod_Conta_Cliente. " & ex.Message
            Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Try
            Comando = New SqlCommand
            Comando.Connection = ComandoStr
            Comando.Transaction = Transação
            Comando.CommandTimeout = 300
            SQLStr = " sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Lanca_Prod_Conta_Cliente'"
            Comando.CommandText = SQLStr
            Comando.CommandType = CommandType.Text
            Comando.ExecuteNonQuery()

        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Lanca_Prod_Conta_Cliente. (2) " & ex.Message
            Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Try
            Comando = New SqlCommand
            Comando.Connection = ComandoStr
            Comando.Transaction = Transação
            Comando.CommandTimeout = 300
            SQLStr = "  sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Lanca_Prod_Conta_Cliente.vb' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Lanca_Prod_Conta_Cliente'"
            Comando.CommandText = SQLStr
            Comando.CommandType = CommandType.Text
            Comando.ExecuteNonQuery()

        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Lanca_Prod_Conta_Cliente. (3) " & ex.Message
            Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Try
            Comando = New SqlCommand
            Comando.Connection = ComandoStr
            Comando.Transaction = Transação
            Comando.CommandTimeout = 300
            SQLStr = "  sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=10 ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Lanca_Prod_Conta_Cliente' "
            Comando.CommandText = SQLStr
            Comando.CommandType = CommandType.Text
            Comando.ExecuteNonQuery()

        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Lanca_Prod_Conta_Cliente. (4) " & ex.Message
            Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        ' Created last because a later run reads this procedure to decide whether to skip. Inside
        ' the transaction it only becomes visible together with everything above.
        Try
            'Criando a procedure Versao_Movimento
            Comando = New SqlCommand
            Comando.Connection = ComandoStr
            Comando.Transaction = Transação
            Comando.CommandTimeout = 300
            ' No parameters. The version check at the top reads this procedure with ExecuteScalar,
            ' so the CLR method must send a row whose first column converts to "3" for later runs
            ' to skip. A method that only set a return value would make ExecuteScalar yield
            ' Nothing, and every run would reinstall.
            SQLStr = "CREATE PROCEDURE [dbo].[Versao_Movimento]  WITH EXECUTE AS CALLER "
            SQLStr = SQLStr & " AS EXTERNAL NAME [Shop8_CLR_Movimento].[Shop8_CLR_Movimento.StoredProcedures].[Versao_Movimento] "
            Comando.CommandText = SQLStr
            Comando.CommandType = CommandType.Text
            Comando.ExecuteNonQuery()

        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Versao_Movimento. " & ex.Message
            Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Try
            Comando = New SqlCommand
            Comando.Connection = ComandoStr
            Comando.Transaction = Transação
            Comando.CommandTimeout = 300
            SQLStr = "sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Versao_Movimento' "
            Comando.CommandText = SQLStr
            Comando.CommandType = CommandType.Text
            Comando.ExecuteNonQuery()

        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Versao_Movimento. (2)  " & ex.Message
            Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        ' This block and the next finish the ninth procedure. After them the only remaining step
        ' is the Commit.
        Try
            Comando = New SqlCommand
            Comando.Connection = ComandoStr
            Comando.Transaction = Transação
            Comando.CommandTimeout = 300
            SQLStr = "sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Versao_Movimento.vb' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Versao_Movimento'"
            Comando.CommandText = SQLStr
            Comando.CommandType = CommandType.Text
            Comando.ExecuteNonQuery()

        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Versao_Movimento. (3)  " & ex.Message
            Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Try
            Comando = New SqlCommand
            Comando.Connection = ComandoStr
            Comando.Transaction = Transação
            Comando.CommandTimeout = 300
            SQLStr = "sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=10 ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Versao_Movimento'"
            Comando.CommandText = SQLStr
            Comando.CommandType = CommandType.Text
            Comando.ExecuteNonQuery()

        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Versao_Movimento. (4)  " & ex.Message
            Transação.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        ' Reached only when every step succeeded; the drops and creates become visible to other
        ' sessions together here.
        Transação.Commit()

        ' Shown only after Commit has returned without an exception. The label then keeps this
        ' text until something else changes it.
        Mensagem.Text = "CLR Atualizada."

    End Sub

End Class
