Partial Public Class Principal
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Reinstalls the Shop8_CLR_Movimento assembly and recreates the procedures bound to it, but
    ''' only when Versao_Movimento reports something below "5". All drops and creates share one
    ''' transaction, so any failure rolls the database back to the procedures and assembly it had
    ''' before.
    ''' </summary>
    Private Sub Recria_S8_CLR_Movimento()
        ' The one connection opened below carries the version check, every drop and create, and
        ' the transaction that groups them. It is a local object, so no other method can run
        ' statements on it.
        Dim SQLConnection1 As New SqlClient.SqlConnection
        ' This first command object is replaced by a fresh SqlCommand before every statement, so
        ' none of its own settings are ever used.
        Dim cm As New SqlClient.SqlCommand
        ' Senha and Nome_Servidor start empty and are handed to Abre_ARQID with the configuration
        ' name. Nothing later in this method reads them.
        Dim Senha As String = ""
        Dim Nome_Servidor As String = ""
        ' Versao is a String while ExecuteScalar returns Object, so the assignment depends on an
        ' implicit late-bound conversion. That conversion is the point where a DBNull result
        ' throws.
        Dim Versao As String
        Dim ComandoSQL As String
        Dim Commit As Boolean = False

        ' The checkbox picks which of the two named configurations supplies the connection string.
        ' Everything below then runs against that database.
        If Banco_Real.Checked = True Then
            ' Abre_ARQID returns the connection string, which is stored in the shared
            ' Glob_Conexão. Any code that reads that global after this call sees the database
            ' picked here. StartupPath is the same folder that CREATE ASSEMBLY later reads the DLL
            ' from.
            Glob_Conexão = Abre_ARQID("S8_Real", System.Windows.Forms.Application.StartupPath, Senha, Nome_Servidor, 30)
        Else
            ' Apart from the configuration name, this is the same call as the branch above, so the
            ' real and test databases differ only in what their configurations hold.
            Glob_Conexão = Abre_ARQID("S8_Teste", System.Windows.Forms.Application.StartupPath, Senha, Nome_Servidor, 30)
        End If

        ' SqlConnection parses the string as soon as it is assigned, so a malformed string throws
        ' here. A well-formed string that points at an unreachable server throws at Open instead.
        ' Neither exception is caught in this method.
        SQLConnection1.ConnectionString = Glob_Conexão

        ' Open is outside every Try. If the server cannot be reached, the exception goes to the
        ' caller before Gravar_Assembly_S8_CLR_Movimento runs and before anything is dropped.
        SQLConnection1.Open()

        ' This runs on the already opened connection but before any transaction exists. If it sets
        ' Glob_Erro, the method stops before anything is dropped.
        Call Gravar_Assembly_S8_CLR_Movimento()

        ' Glob_Erro is never cleared in this method. This test therefore sees whatever value the
        ' global holds when Gravar_Assembly_S8_CLR_Movimento returns, including a value set before
        ' the call.
        If Glob_Erro = True Then
            ' This early return leaves Mensagem, B_Atualizar and the cursor as they were. The
            ' rollback exits further down reset the button and the cursor themselves.
            Exit Sub
        End If

        ' The in-progress text stays until one of three things replaces it: an error message, the
        ' up-to-date message, or the success text written after Commit.
        Mensagem.Text = "Atualizando o sistema... "

        ' Lets the form repaint the status text before the calls below block the UI thread, which
        ' can take up to several minutes.
        System.Windows.Forms.Application.DoEvents()

        ' Any exception in this block is discarded. The only outcome the block can force is the
        ' early exit taken when the version is high enough.
        Try

            ' Each step builds a new SqlCommand instead of reusing one. This keeps CommandText,
            ' Transaction and timeout values from one step from leaking into the next.
            cm = New SqlClient.SqlCommand

            ' The version check runs on the same connection that will later own the transaction.
            ' No transaction is open yet, so this command needs no Transaction property.
            cm.Connection = SQLConnection1
            ' Timeout is in seconds, so each statement may run for up to five minutes before
            ' SqlClient gives up.
            cm.CommandTimeout = 300
            ' A bare procedure name sent as command text is still executed. As the first statement
            ' of a batch, T-SQL does not need EXEC.
            cm.CommandText = "Versao_Movimento"
            ' Text is already the default CommandType for SqlCommand. Every step sets it
            ' explicitly anyway.
            cm.CommandType = CommandType.Text

            ' Runs outside any transaction because none has been started yet. If the procedure is
            ' missing or fails, the empty Catch below swallows the error and the reinstall goes
            ' ahead.
            Versao = cm.ExecuteScalar

            ' This is a string comparison, not a numeric one. A result of Nothing compares as an
            ' empty string, which is below "5", so the reinstall runs. A DBNull result throws when
            ' assigned to Versao, which also leads to the reinstall.
            If Versao >= "5" Then
                ' This branch is reached for results such as "5", "5.1" or "6". A result of "10"
                ' never reaches it: the comparison goes character by character, "1" sorts before
                ' "5", so "10" counts as below "5" and the reinstall runs.
                Mensagem.Text = "Este banco de dados já está atualizado."
                ' False tells later code that this run changed nothing. The True set further down
                ' marks the opposite case, where the reinstall begins.
                Glob_Atualizou_Movimento = False
                ' The button is enabled again so the user can start another update. Every rollback
                ' exit below does the same.
                B_Atualizar.Enabled = True

                ' The cursor is reset on this exit and on every rollback exit. The success path at
                ' the end leaves the cursor as it is.
                Me.Cursor = Cursors.Default

                ' This exit comes before BeginTransaction, so nothing has been dropped or created
                ' in this database.
                Exit Sub
            End If

        Catch ex As Exception

        End Try

        ' Reached both when the version is below "5" and when the version check itself failed. The
        ' flag stays True even if the transaction below is later rolled back.
        Glob_Atualizou_Movimento = True

        ' Every command from here on must be given this transaction. SqlClient rejects a command
        ' on a connection with a pending local transaction unless its Transaction property is set.
        Dim Tran As SqlClient.SqlTransaction = SQLConnection1.BeginTransaction


        ' Errors from dropping Versao_Movimento are ignored, so a database that never had the
        ' version procedure can still be updated.
        Try

            ' This drop runs inside Tran. A rollback at any later step therefore restores whatever
            ' Versao_Movimento existed, together with the other procedures.
            cm = New SqlClient.SqlCommand

            cm.Connection = SQLConnection1
            cm.Transaction = Tran
            cm.CommandTimeout = 300
            ' SQL Server ignores the leading and trailing spaces in this and the later command
            ' texts. They have no effect on the statement.
            cm.CommandText = "  Drop procedure dbo.Versao_Movimento "
            cm.CommandType = CommandType.Text

            cm.ExecuteNonQuery()

        Catch err As Exception

        End Try

        ' From here on, each failed drop rolls back and stops. Every other procedure listed must
        ' already exist, or the update cannot proceed.
        Try

            ' Retorna_Sequencia is the first drop that must succeed. A rollback in this block
            ' undoes only the Versao_Movimento drop above, if that drop took effect.
            cm = New SqlClient.SqlCommand

            cm.Connection = SQLConnection1
            cm.Transaction = Tran
            cm.CommandTimeout = 300
            ' Dropping a procedure that does not exist raises a server error. That error lands in
            ' the Catch below and aborts the whole update.
            cm.CommandText = "  Drop procedure dbo.Retorna_Sequencia "
            cm.CommandType = CommandType.Text

            ' If this drop succeeds, the procedure no longer exists inside the transaction. Other
            ' sessions that call it are blocked or fail until the transaction ends.
            cm.ExecuteNonQuery()

        Catch err As Exception
            ' MsgBox is modal, so the rollback below runs only after the user closes the box.
            ' Until then the uncommitted drops stay pending on the server.
            MsgBox(err.Message)

            ' Mensagem keeps the error text after the method returns. The user can still see which
            ' step failed after closing the box.
            Mensagem.Text = "Erro ao apagar procedure Retorna_Sequencia." & err.Message
            ' Rolling back undoes any drops already done in this transaction, so the existing
            ' procedures stay in place.
            Tran.Rollback()
            ' After the rollback the database is back to where it started. Another attempt through
            ' the re-enabled button repeats every step from the version check onward.
            B_Atualizar.Enabled = True
            ' Setting Glob_Erro lets the caller test whether this exit happened.
            Glob_Erro = True
            Me.Cursor = Cursors.Default
            ' Every rollback exit returns immediately. No later drop or create ever runs on a
            ' transaction that has been rolled back.
            Exit Sub
        End Try

        Try

            cm = New SqlClient.SqlCommand

            cm.Connection = SQLConnection1
            cm.Transaction = Tran
            cm.CommandTimeout = 300
            ' This drop is the second one that must succeed. A rollback here restores both
            ' Retorna_Sequencia and Versao_Movimento.
            cm.CommandText = " Drop procedure dbo.Retorna_Sequencia_OS "
            cm.CommandType = CommandType.Text

            ' Each drop block has its own copy of the error handling. Changing what happens on
            ' failure means editing every Catch in the method.
            cm.ExecuteNonQuery()

        Catch err As Exception
            MsgBox(err.Message)

            Mensagem.Text = "Erro ao apagar procedure Retorna_Sequencia_OS." & err.Message
            ' This rollback also undoes the Retorna_Sequencia drop that succeeded in the previous
            ' block.
            Tran.Rollback()
            B_Atualizar.Enabled = True
            Glob_Erro = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Try

            cm = New SqlClient.SqlCommand

            cm.Connection = SQLConnection1
            cm.Transaction = Tran
            cm.CommandTimeout = 300
            ' Retorna_Sequencia_Por_Operacao is dropped third but recreated second. The order of
            ' the procedure drops among themselves does not matter. What matters is that all of
            ' them come before the assembly drop.
            cm.CommandText = "  Drop procedure dbo.Retorna_Sequencia_Por_Operacao"
            cm.CommandType = CommandType.Text

            ' The command text has no leading space before the closing name and no trailing space.
            ' A single statement needs neither.
            cm.ExecuteNonQuery()

        Catch err As Exception
            MsgBox(err.Message)

            Mensagem.Text = "Erro ao apagar procedure Retorna_sequencia_por_Operacao." & err.Message
            Tran.Rollback()
            B_Atualizar.Enabled = True
            Glob_Erro = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Try

            cm = New SqlClient.SqlCommand

            cm.Connection = SQLConnection1
            cm.Transaction = Tran
            cm.CommandTimeout = 300
            ' Lanca_Serv_Conta_Cliente binds to a different class than most of the others. A drop
            ' uses only the procedure name, so the class matters only when the procedure is
            ' created.
            cm.CommandText = "  Drop procedure dbo.Lanca_Serv_Conta_Cliente"
            cm.CommandType = CommandType.Text

            ' At this point four required procedures and possibly Versao_Movimento have been
            ' dropped in the pending transaction. The rollback in this Catch restores all of them.
            cm.ExecuteNonQuery()

        Catch err As Exception
            MsgBox(err.Message)

            Mensagem.Text = "Erro ao apagar procedure Lanca_Serv_Conta_Cliente." & err.Message
            Tran.Rollback()
            B_Atualizar.Enabled = True
            Glob_Erro = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Try

            cm = New SqlClient.SqlCommand

            cm.Connection = SQLConnection1
            cm.Transaction = Tran
            cm.CommandTimeout = 300
            ' Inicia_Estoque_Produto is one of the two procedures bound to the Procedures class.
            ' It too must be gone before the assembly can be dropped.
            cm.CommandText = "  Drop procedure dbo.Inicia_Estoque_Produto"
            cm.CommandType = CommandType.Text

            ' A failure here, for example when the procedure was renamed in this database, stops
            ' the update before the assembly is touched.
            cm.ExecuteNonQuery()

        Catch err As Exception
            MsgBox(err.Message)

            Mensagem.Text = "Erro ao apagar procedure Inicia_Estoque_Produto." & err.Message
            Tran.Rollback()
            B_Atualizar.Enabled = True
            Glob_Erro = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Try

            cm = New SqlClient.SqlCommand

            cm.Connection = SQLConnection1
            cm.Transaction = Tran
            cm.CommandTimeout = 300
            ' Movimenta_Estoque is the second procedure bound to the Procedures class.
            cm.CommandText = "  Drop procedure dbo.Movimenta_Estoque "
            cm.CommandType = CommandType.Text

            cm.ExecuteNonQuery()

        Catch err As Exception
            MsgBox(err.Message)

            Mensagem.Text = "Erro ao apagar procedure Movimenta_Estoque." & err.Message
            Tran.Rollback()
            B_Atualizar.Enabled = True
            Glob_Erro = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Try

            cm = New SqlClient.SqlCommand

            cm.Connection = SQLConnection1
            cm.Transaction = Tran
            cm.CommandTimeout = 300
            ' Retorna_Nota is dropped by name only. Its parameters appear only in the CREATE
            ' further down.
            cm.CommandText = "  Drop procedure dbo.Retorna_Nota "
            cm.CommandType = CommandType.Text

            cm.ExecuteNonQuery()

        Catch err As Exception
            MsgBox(err.Message)

            Mensagem.Text = "Erro ao apagar procedure Retorna_Nota." & err.Message
            Tran.Rollback()
            B_Atualizar.Enabled = True
            Glob_Erro = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Try

            cm = New SqlClient.SqlCommand

            cm.Connection = SQLConnection1
            cm.Transaction = Tran
            cm.CommandTimeout = 300
            ' After this drop, eight required procedures and Versao_Movimento are removed, which
            ' is exactly the set recreated below. A new procedure added to the DLL needs a drop
            ' here and a create below. Otherwise the assembly drop fails because that procedure
            ' still references the assembly.
            cm.CommandText = "Drop procedure dbo.Lanca_Prod_Conta_Cliente"
            cm.CommandType = CommandType.Text

            cm.ExecuteNonQuery()

        Catch err As Exception
            MsgBox(err.Message)

            Mensagem.Text = "Erro ao apagar procedure Lanca_Prod_Conta_Cliente." & err.Message
            Tran.Rollback()
            B_Atualizar.Enabled = True
            Glob_Erro = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        ' The assembly is dropped only after every procedure bound to it. SQL Server refuses to
        ' drop an assembly that procedures still reference, so this step must stay after all the
        ' procedure drops.
        Try

            cm = New SqlClient.SqlCommand

            cm.Connection = SQLConnection1
            cm.Transaction = Tran
            cm.CommandTimeout = 300
            ' The drop fails if the assembly is missing, or if any other object still references
            ' it, such as a function, a type or a procedure not listed above. In either case the
            ' whole update rolls back.
            cm.CommandText = "Drop assembly Shop8_CLR_Movimento"
            cm.CommandType = CommandType.Text

            ' Once this succeeds, inside the pending transaction, neither the assembly nor any of
            ' the nine procedures exists until the creates below rebuild them.
            cm.ExecuteNonQuery()

        Catch err As Exception
            MsgBox(err.Message)

            Mensagem.Text = "Erro ao assembly Shop8_CLR_Movimento. " & err.Message
            Tran.Rollback()
            B_Atualizar.Enabled = True
            Glob_Erro = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        ' The assembly must be created before any procedure below, because each EXTERNAL NAME is
        ' resolved against it when the procedure is created.
        Try

            cm = New SqlClient.SqlCommand

            cm.Connection = SQLConnection1
            cm.Transaction = Tran
            cm.CommandTimeout = 300
            ' The file path is read by the SQL Server service, not by this program. So the DLL in
            ' the application folder must be reachable from the server under that path. Single
            ' quotes in the path are doubled so the string literal stays intact.
            cm.CommandText = "Create ASSEMBLY Shop8_CLR_Movimento FROM '" & System.Windows.Forms.Application.StartupPath.Replace("'", "''") & "\Shop8_CLR_Movimento.dll' WITH PERMISSION_SET=SAFE"
            cm.CommandType = CommandType.Text

            ' CREATE ASSEMBLY reads and checks the DLL here. A missing or unreadable file, or one
            ' the server rejects, fails at this step and rolls back every drop above.
            cm.ExecuteNonQuery()

        Catch err As Exception
            MsgBox(err.Message)

            ' The rollback triggered by this message restores the old assembly as well as all nine
            ' procedures.
            Mensagem.Text = "Erro ao criar assembly Shop8_CLR_Movimento. " & err.Message
            Tran.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            ' Failures set Glob_Erro for the caller, in addition to rolling back.
            Glob_Erro = True
            Exit Sub
        End Try

        ' Each create names an assembly, class and method that must exist in the new DLL with a
        ' matching signature. If any of them does not match, the CREATE fails and the whole update
        ' is rolled back.
        Try

            cm = New SqlClient.SqlCommand

            cm.Connection = SQLConnection1
            cm.Transaction = Tran
            cm.CommandTimeout = 300

            ' Each procedure is created in its own command. CREATE PROCEDURE must be the only
            ' statement in its batch.
            ComandoSQL = " CREATE PROCEDURE [dbo].[Retorna_Sequencia] @Filial [int] "
            ' EXTERNAL NAME has three parts: the assembly [Shop8_CLR_Movimento], the class
            ' [Shop8_CLR_Movimento.StoredProcedures] written with its namespace, and the method
            ' [Retorna_Sequencia]. The first part must equal the name given in CREATE ASSEMBLY
            ' above. The two fragments meet at spaces, because the first ends with a space and the
            ' second starts with one.
            ComandoSQL = ComandoSQL & " WITH EXECUTE AS CALLER AS  EXTERNAL NAME [Shop8_CLR_Movimento].[Shop8_CLR_Movimento.StoredProcedures].[Retorna_Sequencia] "

            cm.CommandText = ComandoSQL
            cm.CommandType = CommandType.Text

            ' This runs inside Tran. Other sessions see the new procedure only after Commit.
            cm.ExecuteNonQuery()

        Catch err As Exception
            MsgBox(err.Message)

            Mensagem.Text = "Erro ao criar procedure Retorna_Sequencia. " & err.Message
            Tran.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        Try

            cm = New SqlClient.SqlCommand

            cm.Connection = SQLConnection1
            cm.Transaction = Tran
            cm.CommandTimeout = 300

            ' The procedure is called without EXEC, which T-SQL allows only because it is the
            ' first statement of this batch. Prepending anything to this text would require adding
            ' EXEC.
            ComandoSQL = " sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Sequencia'"

            cm.CommandText = ComandoSQL
            cm.CommandType = CommandType.Text

            ' sp_addextendedproperty needs the procedure to exist, so each property call must come
            ' after its CREATE. The call also fails if a property with the same name is already on
            ' the object. That cannot happen here, because the procedure was just created.
            cm.ExecuteNonQuery()

        Catch err As Exception
            MsgBox(err.Message)

            ' The numbers (2) to (4) in these messages identify which of the three property steps
            ' failed for a given procedure.
            Mensagem.Text = "Erro ao criar procedure Retorna_Sequencia (2).  " & err.Message
            Tran.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        Try

            cm = New SqlClient.SqlCommand

            cm.Connection = SQLConnection1
            cm.Transaction = Tran
            cm.CommandTimeout = 300

            ' SqlAssemblyFile is stored only as descriptive metadata on the procedure. The server
            ' does not read it when running the procedure, so its value does not affect execution.
            ComandoSQL = " sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Retorna_Sequencia.vb' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Sequencia'"

            cm.CommandText = ComandoSQL
            cm.CommandType = CommandType.Text

            cm.ExecuteNonQuery()

        Catch err As Exception
            MsgBox(err.Message)

            Mensagem.Text = "Erro ao criar procedure Retorna_Sequencia (3).  " & err.Message
            Tran.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        Try

            cm = New SqlClient.SqlCommand

            cm.Connection = SQLConnection1
            cm.Transaction = Tran
            cm.CommandTimeout = 300

            ' The value is passed as a number, unlike the other properties, which take Unicode
            ' strings.
            ComandoSQL = " sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=10 ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Sequencia'"

            cm.CommandText = ComandoSQL
            cm.CommandType = CommandType.Text

            ' This is the third and last property for Retorna_Sequencia. A failure here still
            ' rolls back the procedure, the assembly and all the drops, even though the procedure
            ' itself was created.
            cm.ExecuteNonQuery()

        Catch err As Exception
            MsgBox(err.Message)

            Mensagem.Text = "Erro ao criar procedure Retorna_Sequencia (4).  " & err.Message
            Tran.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        Try

            cm = New SqlClient.SqlCommand

            cm.Connection = SQLConnection1
            cm.Transaction = Tran
            cm.CommandTimeout = 300

            ' The string contains tab characters between parameters. T-SQL treats them as ordinary
            ' whitespace.
            ComandoSQL = " CREATE PROCEDURE [dbo].[Retorna_Sequencia_Por_Operacao]	@Filial [int], 	@Campo_Operacao [nvarchar](4000) "
            ' Parameters bind by position and type. @Filial maps to the method's first argument,
            ' an int, and @Campo_Operacao to its second, an nvarchar(4000) string. The space at
            ' the start of this fragment keeps "(4000)" and WITH apart.
            ComandoSQL = ComandoSQL & " WITH EXECUTE AS CALLER AS EXTERNAL NAME [Shop8_CLR_Movimento].[Shop8_CLR_Movimento.StoredProcedures].[Retorna_Sequencia_Por_Operacao] "

            cm.CommandText = ComandoSQL
            cm.CommandType = CommandType.Text

            cm.ExecuteNonQuery()

        Catch err As Exception
            MsgBox(err.Message)

            Mensagem.Text = "Erro ao criar procedure Retorna_Sequencia_por_Operacao. " & err.Message
            Tran.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        Try

            cm = New SqlClient.SqlCommand

            cm.Connection = SQLConnection1
            cm.Transaction = Tran
            cm.CommandTimeout = 300

            ' This is the same AutoDeployed property as for Retorna_Sequencia. level1name must
            ' name the procedure that was just created, or the call fails and everything rolls
            ' back.
            ComandoSQL = " sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Sequencia_Por_Operacao' "

            cm.CommandText = ComandoSQL
            cm.CommandType = CommandType.Text

            cm.ExecuteNonQuery()

        Catch err As Exception
            MsgBox(err.Message)

            Mensagem.Text = "Erro ao criar procedure Retorna_Sequencia_por_Operacao (2). " & err.Message
            Tran.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        Try

            cm = New SqlClient.SqlCommand

            cm.Connection = SQLConnection1
            cm.Transaction = Tran
            cm.CommandTimeout = 300

            ' The file value here is the same as for Retorna_Sequencia. Every other procedure gets
            ' a file name that matches its own name.
            ComandoSQL = "sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Retorna_Sequencia.vb' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Sequencia_Por_Operacao'"

            cm.CommandText = ComandoSQL
            cm.CommandType = CommandType.Text

            cm.ExecuteNonQuery()

        Catch err As Exception
            MsgBox(err.Message)

            Mensagem.Text = "Erro ao criar procedure Retorna_Sequencia_por_Operacao (3) . " & err.Message
            Tran.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        Try

            cm = New SqlClient.SqlCommand

            cm.Connection = SQLConnection1
            cm.Transaction = Tran
            cm.CommandTimeout = 300

            ' 84 is the only SqlAssemblyFileLine value in this method other than 10 or 9.
            ComandoSQL = "sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=84 ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Sequencia_Por_Operacao'"

            cm.CommandText = ComandoSQL
            cm.CommandType = CommandType.Text

            cm.ExecuteNonQuery()

        Catch err As Exception
            MsgBox(err.Message)

            Mensagem.Text = "Erro ao criar procedure Retorna_Sequencia_por_Operacao (4) . " & err.Message
            Tran.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        Try

            cm = New SqlClient.SqlCommand

            cm.Connection = SQLConnection1
            cm.Transaction = Tran
            cm.CommandTimeout = 300

            ' This string also contains a tab before @Filial. The first fragment ends with a space
            ' and the second begins with one, so WITH stays separate from [int].
            ComandoSQL = " CREATE PROCEDURE [dbo].[Retorna_Sequencia_OS] 	@Filial [int] "
            ComandoSQL = ComandoSQL & " WITH EXECUTE AS CALLER  AS  EXTERNAL NAME [Shop8_CLR_Movimento].[Shop8_CLR_Movimento.StoredProcedures].[Retorna_Sequencia_OS] "

            cm.CommandText = ComandoSQL
            cm.CommandType = CommandType.Text

            ' Retorna_Sequencia_OS is created after Retorna_Sequencia_Por_Operacao, although it
            ' was dropped before it. The creates depend only on the assembly, not on each other.
            cm.ExecuteNonQuery()

        Catch err As Exception
            MsgBox(err.Message)

            Mensagem.Text = "Erro ao criar procedure Retorna_Sequencia_OS . " & err.Message
            Tran.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        Try

            cm = New SqlClient.SqlCommand

            cm.Connection = SQLConnection1
            cm.Transaction = Tran
            cm.CommandTimeout = 300

            ComandoSQL = "  sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Sequencia_OS' "

            cm.CommandText = ComandoSQL
            cm.CommandType = CommandType.Text

            cm.ExecuteNonQuery()

        Catch err As Exception
            MsgBox(err.Message)

            ' For this procedure the message suffixes are one lower than elsewhere: (1) is
            ' AutoDeployed, (2) is SqlAssemblyFile and (3) is SqlAssemblyFileLine. Its CREATE
            ' message carries no number.
            Mensagem.Text = "Erro ao criar procedure Retorna_Sequencia_OS (1) . " & err.Message
            Tran.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try


        Try

            cm = New SqlClient.SqlCommand

            cm.Connection = SQLConnection1
            cm.Transaction = Tran
            cm.CommandTimeout = 300

            ' The file value follows the usual pattern of the procedure name plus ".vb".
            ComandoSQL = " sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Retorna_Sequencia_OS.vb' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Sequencia_OS'"

            cm.CommandText = ComandoSQL
            cm.CommandType = CommandType.Text

            cm.ExecuteNonQuery()

        Catch err As Exception
            MsgBox(err.Message)

            Mensagem.Text = "Erro ao criar procedure Retorna_Sequencia_OS (2) . " & err.Message
            Tran.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        Try

            cm = New SqlClient.SqlCommand

            cm.Connection = SQLConnection1
            cm.Transaction = Tran
            cm.CommandTimeout = 300

            ComandoSQL = " sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=10 ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Sequencia_OS'"

            cm.CommandText = ComandoSQL
            cm.CommandType = CommandType.Text

            cm.ExecuteNonQuery()

        Catch err As Exception
            MsgBox(err.Message)

            ' This (3) marks the SqlAssemblyFileLine step, which other procedures label (4).
            Mensagem.Text = "Erro ao criar procedure Retorna_Sequencia_OS (3) . " & err.Message
            Tran.Rollback()
            B_Atualizar.Enabled = True
            Glob_Erro = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Try

            cm = New SqlClient.SqlCommand

            cm.Connection = SQLConnection1
            cm.Transaction = Tran
            cm.CommandTimeout = 300

            ' The parameter order and types here must match the CLR method they bind to. A
            ' mismatch makes the CREATE fail and rolls back everything.
            ComandoSQL = " CREATE PROCEDURE [dbo].[Lanca_Serv_Conta_Cliente] "
            ' The six parameters, in order, are int, bigint, datetime, bigint, datetime and
            ' nvarchar(4000). On the CLR side these correspond to Int32, Int64, DateTime, Int64,
            ' DateTime and String, or to their SqlTypes equivalents.
            ComandoSQL = ComandoSQL & " @Filial [int], @Sequencia [bigint], 	@Data [datetime], 	@Cliente [bigint], 	@Data_Alteracao [datetime], @Formato_Data_SQL [nvarchar](4000) "
            ' This procedure binds to a method in the UserDefinedFunctions class, not
            ' StoredProcedures. The class name must match where the method lives in the DLL.
            ComandoSQL = ComandoSQL & " WITH EXECUTE AS CALLER AS EXTERNAL NAME [Shop8_CLR_Movimento].[Shop8_CLR_Movimento.UserDefinedFunctions].[Lanca_Serv_Conta_Cliente] "

            cm.CommandText = ComandoSQL
            cm.CommandType = CommandType.Text

            ' A method of this name must exist in UserDefinedFunctions in the new DLL, or this
            ' CREATE fails even though the assembly loaded.
            cm.ExecuteNonQuery()

        Catch err As Exception
            MsgBox(err.Message)

            Mensagem.Text = "Erro ao criar procedure Lanca_Serv_Conta_cliente. " & err.Message
            Tran.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        Try

            cm = New SqlClient.SqlCommand

            cm.Connection = SQLConnection1
            cm.Transaction = Tran
            cm.CommandTimeout = 300

            ComandoSQL = "  sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Lanca_Serv_Conta_Cliente'"

            cm.CommandText = ComandoSQL
            cm.CommandType = CommandType.Text

            cm.ExecuteNonQuery()

        Catch err As Exception
            MsgBox(err.Message)

            Mensagem.Text = "Erro ao criar procedure Lanca_Serv_Conta_cliente (2). " & err.Message
            Tran.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        Try

            cm = New SqlClient.SqlCommand

            cm.Connection = SQLConnection1
            cm.Transaction = Tran
            cm.CommandTimeout = 300

            ' The file value is the procedure name plus ".vb", as for most procedures.
            ComandoSQL = " sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Lanca_Serv_Conta_Cliente.vb' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Lanca_Serv_Conta_Cliente' "

            cm.CommandText = ComandoSQL
            cm.CommandType = CommandType.Text

            cm.ExecuteNonQuery()

        Catch err As Exception
            MsgBox(err.Message)

            Mensagem.Text = "Erro ao criar procedure Lanca_Serv_Conta_cliente (3). " & err.Message
            Tran.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        Try

            cm = New SqlClient.SqlCommand

            cm.Connection = SQLConnection1
            cm.Transaction = Tran
            cm.CommandTimeout = 300

            ' This is one of the two line values of 9. All the other procedures except
            ' Retorna_Sequencia_Por_Operacao use 10.
            ComandoSQL = " sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=9 ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Lanca_Serv_Conta_Cliente' "

            cm.CommandText = ComandoSQL
            cm.CommandType = CommandType.Text

            cm.ExecuteNonQuery()

        Catch err As Exception
            MsgBox(err.Message)

            Mensagem.Text = "Erro ao criar procedure Lanca_Serv_Conta_cliente (4). " & err.Message
            Tran.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        Try

            cm = New SqlClient.SqlCommand

            cm.Connection = SQLConnection1
            cm.Transaction = Tran
            cm.CommandTimeout = 300

            ' There are ten parameters: one nvarchar(4000) followed by nine ints. The fragment
            ' ends with a space, which separates [int] from the WITH fragment that follows.
            ComandoSQL = " CREATE PROCEDURE [dbo].[Inicia_Estoque_Produto] @Produto [nvarchar](4000), @Classe [int], 	@Subclasse [int], 	@Grupo [int], 	@Familia [int], @Pesq1 [int], @Pesq2 [int], @Pesq3 [int],@Tamanho [int], @Cor [int] "
            ' Inicia_Estoque_Produto and Movimenta_Estoque bind to the Procedures class. The other
            ' procedures bind to StoredProcedures or UserDefinedFunctions.
            ComandoSQL = ComandoSQL & " WITH EXECUTE AS CALLER AS EXTERNAL NAME [Shop8_CLR_Movimento].[Shop8_CLR_Movimento.Procedures].[Inicia_Estoque_Produto] "

            cm.CommandText = ComandoSQL
            cm.CommandType = CommandType.Text

            ' On the CLR side the nine int parameters must be Int32 or SqlInt32, in the same
            ' positions as declared here.
            cm.ExecuteNonQuery()

        Catch err As Exception
            MsgBox(err.Message)

            Mensagem.Text = "Erro ao criar procedure Inicia_Estoque_Produto. " & err.Message
            Tran.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        Try

            cm = New SqlClient.SqlCommand

            cm.Connection = SQLConnection1
            cm.Transaction = Tran
            cm.CommandTimeout = 300

            ComandoSQL = " sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Inicia_Estoque_Produto'"

            cm.CommandText = ComandoSQL
            cm.CommandType = CommandType.Text

            cm.ExecuteNonQuery()

        Catch err As Exception
            MsgBox(err.Message)

            Mensagem.Text = "Erro ao criar procedure Inicia_Estoque_Produto. (2) " & err.Message
            Tran.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        Try

            cm = New SqlClient.SqlCommand

            cm.Connection = SQLConnection1
            cm.Transaction = Tran
            cm.CommandTimeout = 300

            ComandoSQL = " sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Inicia_Estoque_Produto.vb' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Inicia_Estoque_Produto' "

            cm.CommandText = ComandoSQL
            cm.CommandType = CommandType.Text

            cm.ExecuteNonQuery()

        Catch err As Exception
            MsgBox(err.Message)

            Mensagem.Text = "Erro ao criar procedure Inicia_Estoque_Produto. (3) " & err.Message
            Tran.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        Try

            cm = New SqlClient.SqlCommand

            cm.Connection = SQLConnection1
            cm.Transaction = Tran
            cm.CommandTimeout = 300

            ' Apart from level1name, the property calls for this procedure use the same three
            ' names as every other procedure.
            ComandoSQL = " sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=9 ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Inicia_Estoque_Produto'"

            cm.CommandText = ComandoSQL
            cm.CommandType = CommandType.Text

            cm.ExecuteNonQuery()

        Catch err As Exception
            MsgBox(err.Message)

            Mensagem.Text = "Erro ao criar procedure Inicia_Estoque_Produto. (4) " & err.Message
            Tran.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        Try

            cm = New SqlClient.SqlCommand

            cm.Connection = SQLConnection1
            cm.Transaction = Tran
            cm.CommandTimeout = 300

            ' This long parameter list is built piece by piece and must keep the same order and
            ' types as the CLR method. Each fragment needs a comma or a space at its joint.
            ' Dropping one would merge two parameter declarations into one.
            ComandoSQL = " CREATE PROCEDURE [dbo].[Movimenta_Estoque] "
            ' This fragment holds 7 parameters. The following fragments hold 7, 8, 6, 6, 4, 7 and
            ' 7, for 52 in total. The Movimenta_Estoque method in the DLL must take exactly 52
            ' arguments with matching types.
            ComandoSQL = ComandoSQL & " @Filial [int], @Data [datetime],@Hora [nvarchar](4000),@Produto [nvarchar](4000),@Tipo_Mov [nvarchar](4000),@Tamanho [int],@Cor [int], "
            ' Parameter names with accented letters, such as @Edição, are valid T-SQL identifiers.
            ' SqlClient sends the command text as Unicode, so these names reach the server intact.
            ComandoSQL = ComandoSQL & " @Edição [bigint],@Série [nvarchar](4000),@Lote [nvarchar](4000),@Validade [datetime],@Aumenta_Diminui [nvarchar](4000),@Desfazendo [bit],@Qtde [float], "
            ' On the CLR side, float here corresponds to Double, bit to Boolean and bigint to
            ' Int64.
            ComandoSQL = ComandoSQL & " @Valor [float],	@Cli_For [bigint],@Sequencia [bigint],@Descrição [nvarchar](4000),@Vende1 [int],@Perc_Vende1 [float],@Comis_Vende1 [float],@Vende2 [int],"
            ' This fragment starts with no space. That works only because the previous fragment
            ' ends with a comma; without the comma, "@Vende2 [int]" and "@Perc_Vende2" would run
            ' together.
            ComandoSQL = ComandoSQL & "@Perc_Vende2 [float],@Comis_Vende2 [float],@Comissionado [bigint],@Perc_Comissionado [float],@Perc_Vista [float],@Perc_Prazo [float],"
            ComandoSQL = ComandoSQL & " @Tabela_Preço [nvarchar](4000),	@Nome_Custo [nvarchar](4000),@Nome_Médio [nvarchar](4000),@Usuário [int],@Caixa [int],@Referencia_Interna [nvarchar](4000),"
            ComandoSQL = ComandoSQL & " @Observacao [nvarchar](4000),@Qtde_Etiquetas [int],	@Ordem_Serviço [int],@Formato_Data_SQL [nvarchar](4000), "
            ComandoSQL = ComandoSQL & "@CST_PIS [nvarchar](4000),	@Base_PIS [float], @Perc_PIS [float], @Valor_PIS [float], @Base_PISST [float], @Perc_PISST [float],	@Valor_PISST [float],"
            ' The last parameter has no trailing comma, because T-SQL does not allow one before
            ' WITH. The space before WITH comes from the start of the next fragment.
            ComandoSQL = ComandoSQL & "@CST_Cofins [nvarchar](4000),	@Base_Cofins [float], @Perc_Cofins [float],	@Valor_Cofins [float],	@Base_CofinsST [float],	@Perc_CofinsST [float],	@Valor_CofinsST [float]"
            ComandoSQL = ComandoSQL & " WITH EXECUTE AS CALLER AS EXTERNAL NAME [Shop8_CLR_Movimento].[Shop8_CLR_Movimento.Procedures].[Movimenta_Estoque]"

            cm.CommandText = ComandoSQL
            cm.CommandType = CommandType.Text

            ' This single statement is the longest one sent here. Like the others, it is bounded
            ' by the five-minute CommandTimeout.
            cm.ExecuteNonQuery()

        Catch err As Exception
            MsgBox(err.Message)

            Mensagem.Text = "Erro ao criar procedure Movimenta_Estoque " & err.Message
            Tran.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        Try

            cm = New SqlClient.SqlCommand

            cm.Connection = SQLConnection1
            cm.Transaction = Tran
            cm.CommandTimeout = 300

            ComandoSQL = "  sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Movimenta_Estoque' "

            cm.CommandText = ComandoSQL
            cm.CommandType = CommandType.Text

            cm.ExecuteNonQuery()

        Catch err As Exception
            MsgBox(err.Message)

            Mensagem.Text = "Erro ao criar procedure Movimenta_Estoque. (2) " & err.Message
            Tran.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try


        Try

            cm = New SqlClient.SqlCommand

            cm.Connection = SQLConnection1
            cm.Transaction = Tran
            cm.CommandTimeout = 300

            ComandoSQL = " sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Movimenta_Estoque.vb' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Movimenta_Estoque' "

            cm.CommandText = ComandoSQL
            cm.CommandType = CommandType.Text

            cm.ExecuteNonQuery()

        Catch err As Exception
            MsgBox(err.Message)

            Mensagem.Text = "Erro ao criar procedure Movimenta_Estoque. (3) " & err.Message
            Tran.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        Try

            cm = New SqlClient.SqlCommand

            cm.Connection = SQLConnection1
            cm.Transaction = Tran
            cm.CommandTimeout = 300

            ' This block attaches the SqlAssemblyFileLine property to Movimenta_Estoque.
            ComandoSQL = "  sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=10 ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Movimenta_Estoque' "

            cm.CommandText = ComandoSQL
            cm.CommandType = CommandType.Text

            cm.ExecuteNonQuery()

        Catch err As Exception
            MsgBox(err.Message)

            Mensagem.Text = "Erro ao criar procedure Movimenta_Estoque. (4) " & err.Message
            Tran.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        Try

            cm = New SqlClient.SqlCommand

            cm.Connection = SQLConnection1
            cm.Transaction = Tran
            cm.CommandTimeout = 300

            ' Retorna_Nota takes @Filial as int and @Tipo as nvarchar(4000). The fragment ends
            ' right after "(4000)", so the space that separates it from WITH comes from the next
            ' fragment.
            ComandoSQL = " CREATE PROCEDURE [dbo].[Retorna_Nota]	@Filial [int],	@Tipo [nvarchar](4000)"
            ComandoSQL = ComandoSQL & " WITH EXECUTE AS CALLER AS EXTERNAL NAME [Shop8_CLR_Movimento].[Shop8_CLR_Movimento.StoredProcedures].[Retorna_Nota] "

            cm.CommandText = ComandoSQL
            cm.CommandType = CommandType.Text

            ' A method named Retorna_Nota must exist in StoredProcedures in the new DLL, or the
            ' CREATE fails.
            cm.ExecuteNonQuery()

        Catch err As Exception
            MsgBox(err.Message)

            Mensagem.Text = "Erro ao criar procedure Retorna_Nota. " & err.Message
            Tran.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        Try

            cm = New SqlClient.SqlCommand

            cm.Connection = SQLConnection1
            cm.Transaction = Tran
            cm.CommandTimeout = 300

            ComandoSQL = " sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Nota' "

            cm.CommandText = ComandoSQL
            cm.CommandType = CommandType.Text

            cm.ExecuteNonQuery()

        Catch err As Exception
            MsgBox(err.Message)

            Mensagem.Text = "Erro ao criar procedure Retorna_Nota. (2) " & err.Message
            Tran.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try


        Try

            cm = New SqlClient.SqlCommand

            cm.Connection = SQLConnection1
            cm.Transaction = Tran
            cm.CommandTimeout = 300

            ComandoSQL = " sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Retorna_Nota.vb' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Nota'"

            cm.CommandText = ComandoSQL
            cm.CommandType = CommandType.Text

            cm.ExecuteNonQuery()

        Catch err As Exception
            MsgBox(err.Message)

            Mensagem.Text = "Erro ao criar procedure Retorna_Nota. (3) " & err.Message
            Tran.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        Try

            cm = New SqlClient.SqlCommand

            cm.Connection = SQLConnection1
            cm.Transaction = Tran
            cm.CommandTimeout = 300

            ' This is the SqlAssemblyFileLine property for Retorna_Nota, the last property before
            ' Lanca_Prod_Conta_Cliente.
            ComandoSQL = " sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=10 ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Nota' "

            cm.CommandText = ComandoSQL
            cm.CommandType = CommandType.Text

            cm.ExecuteNonQuery()

        Catch err As Exception
            MsgBox(err.Message)

            Mensagem.Text = "Erro ao criar procedure Retorna_Nota. (4) " & err.Message
            Tran.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        Try

            cm = New SqlClient.SqlCommand

            cm.Connection = SQLConnection1
            cm.Transaction = Tran
            cm.CommandTimeout = 300

            ComandoSQL = "  CREATE PROCEDURE [dbo].[Lanca_Prod_Conta_Cliente] @Filial [int],@Sequencia [bigint],@Data [datetime],"
            ' The six parameter types and their order are the same as for
            ' Lanca_Serv_Conta_Cliente. This procedure, however, binds to a method in
            ' StoredProcedures, not UserDefinedFunctions.
            ComandoSQL = ComandoSQL & " @Cliente [bigint],@Data_Alteracao [datetime],@Formato_Data_SQL [nvarchar](4000) "
            ComandoSQL = ComandoSQL & " WITH EXECUTE AS CALLER AS EXTERNAL NAME [Shop8_CLR_Movimento].[Shop8_CLR_Movimento.StoredProcedures].[Lanca_Prod_Conta_Cliente] "

            cm.CommandText = ComandoSQL
            cm.CommandType = CommandType.Text

            ' This is the last of the eight required procedures. Only Versao_Movimento remains to
            ' be created after it.
            cm.ExecuteNonQuery()

        Catch err As Exception
            MsgBox(err.Message)

            Mensagem.Text = "Erro ao criar procedure Lanca_Prod_Conta_Cliente. " & err.Message
            Tran.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        Try

            cm = New SqlClient.SqlCommand

            cm.Connection = SQLConnection1
            cm.Transaction = Tran
            cm.CommandTimeout = 300

            ComandoSQL = " sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Lanca_Prod_Conta_Cliente'"

            cm.CommandText = ComandoSQL
            cm.CommandType = CommandType.Text

            cm.ExecuteNonQuery()

        Catch err As Exception
            MsgBox(err.Message)

            Mensagem.Text = "Erro ao criar procedure Lanca_Prod_Conta_Cliente. (2) " & err.Message
            Tran.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try
        Try

            cm = New SqlClient.SqlCommand

            cm.Connection = SQLConnection1
            cm.Transaction = Tran
            cm.CommandTimeout = 300

            ComandoSQL = "  sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Lanca_Prod_Conta_Cliente.vb' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Lanca_Prod_Conta_Cliente'"

            cm.CommandText = ComandoSQL
            cm.CommandType = CommandType.Text

            cm.ExecuteNonQuery()

        Catch err As Exception
            MsgBox(err.Message)

            Mensagem.Text = "Erro ao criar procedure Lanca_Prod_Conta_Cliente. (3) " & err.Message
            Tran.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        Try

            cm = New SqlClient.SqlCommand

            cm.Connection = SQLConnection1
            cm.Transaction = Tran
            cm.CommandTimeout = 300

            ComandoSQL = "  sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=10 ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Lanca_Prod_Conta_Cliente' "

            cm.CommandText = ComandoSQL
            cm.CommandType = CommandType.Text

            cm.ExecuteNonQuery()

        Catch err As Exception
            MsgBox(err.Message)

            Mensagem.Text = "Erro ao criar procedure Lanca_Prod_Conta_Cliente. (4) " & err.Message
            Tran.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        ' Versao_Movimento is recreated last. Its result is what the next run compares against "5"
        ' to decide whether to repeat this work.
        Try

            cm = New SqlClient.SqlCommand

            cm.Connection = SQLConnection1
            cm.Transaction = Tran
            cm.CommandTimeout = 300

            ' There is no parameter list, so WITH follows the procedure name directly. Like the
            ' others, this procedure needs a method of that name in StoredProcedures in the new
            ' DLL.
            ComandoSQL = "CREATE PROCEDURE [dbo].[Versao_Movimento]  WITH EXECUTE AS CALLER "
            ComandoSQL = ComandoSQL & " AS EXTERNAL NAME [Shop8_CLR_Movimento].[Shop8_CLR_Movimento.StoredProcedures].[Versao_Movimento] "

            cm.CommandText = ComandoSQL
            cm.CommandType = CommandType.Text

            ' If this CREATE fails, the rollback restores whatever Versao_Movimento existed
            ' before. The next run then reads the old version and tries the reinstall again.
            cm.ExecuteNonQuery()

        Catch err As Exception
            MsgBox(err.Message)

            Mensagem.Text = "Erro ao criar procedure Versao_Movimento. " & err.Message
            Tran.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        Try

            cm = New SqlClient.SqlCommand

            cm.Connection = SQLConnection1
            cm.Transaction = Tran
            cm.CommandTimeout = 300

            ComandoSQL = "sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Versao_Movimento' "

            cm.CommandText = ComandoSQL
            cm.CommandType = CommandType.Text

            ' Even at this late stage, a failed property call discards every change made in the
            ' transaction, including the eight procedures already recreated.
            cm.ExecuteNonQuery()

        Catch err As Exception
            MsgBox(err.Message)

            Mensagem.Text = "Erro ao criar procedure Versao_Movimento. (2)  " & err.Message
            Tran.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        Try

            cm = New SqlClient.SqlCommand

            cm.Connection = SQLConnection1
            cm.Transaction = Tran
            cm.CommandTimeout = 300

            ComandoSQL = "sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Versao_Movimento.vb' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Versao_Movimento'"

            cm.CommandText = ComandoSQL
            cm.CommandType = CommandType.Text

            cm.ExecuteNonQuery()

        Catch err As Exception
            MsgBox(err.Message)

            Mensagem.Text = "Erro ao criar procedure Versao_Movimento. (3)  " & err.Message
            Tran.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        Try

            cm = New SqlClient.SqlCommand

            cm.Connection = SQLConnection1
            cm.Transaction = Tran
            cm.CommandTimeout = 300

            ' This is the last statement inside the transaction. Only Commit follows it.
            ComandoSQL = "sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=10 ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Versao_Movimento'"

            cm.CommandText = ComandoSQL
            cm.CommandType = CommandType.Text

            cm.ExecuteNonQuery()

        Catch err As Exception
            MsgBox(err.Message)

            Mensagem.Text = "Erro ao criar procedure Versao_Movimento. (4)  " & err.Message
            Tran.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        ' Nothing is persisted until this point. Any earlier exit after BeginTransaction leaves
        ' the database as it was before the update started.
        Tran.Commit()

        ' This text is set only after Commit returns. An exception from Commit is not caught here,
        ' so it reaches the caller while the in-progress text is still showing. On success,
        ' B_Atualizar and the cursor are left as they are.
        Mensagem.Text = "CLR Atualizada."

    End Sub

End Class
