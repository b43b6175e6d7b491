' Replaces the financial CLR assembly in a SQL Server database and recreates the stored procedures
' bound to it, reporting progress and errors in the form's Mensagem label.
' Recria_S8_CLR_Financeiro picks the real or test database from the Banco_Real check box and opens
' a connection. It then calls Gravar_Assembly_S8_CLR_Financeiro, asks Versao_Financeiro for the
' installed version, and stops if that version is already at least "4". Otherwise, inside one
' transaction, it drops the old procedures and the assembly, creates the assembly from the DLL
' beside the executable, and recreates seven procedures, each with three extended properties.
' Results reach the caller through the shared flags Glob_Erro and Glob_Atualizou_Financeiro.
Imports System.Data.SqlClient
Partial Public Class Principal
    Inherits System.Windows.Forms.Form

#Region "CLR Financeiro"

    ''' <summary>
    ''' Returns nothing; its result is the database change, the text left in Mensagem and the two
    ''' global flags. Exceptions from Abre_ARQID or cn.Open are not caught here and reach the caller
    ''' before either flag is touched. After that, each exit leaves a signal: Glob_Erro True on a
    ''' failed step, Glob_Atualizou_Financeiro False when the version is current, and
    ''' Glob_Atualizou_Financeiro True with a commit on success.
    ''' </summary>
    Private Sub Recria_S8_CLR_Financeiro()
        'Esta procedure irá remover a versao antiga da CLR que está na pasta,
        'irá gravar uma CLR nova que é distribuida junto com o próprio atualizador.
        'irá atualizar os objetos que a CLR altera e atualiza a versão
        'Variáveis

        Dim cn As New SqlClient.SqlConnection
        ' cm is replaced by a fresh SqlCommand before every step, so no command text, transaction
        ' or timeout carries over from the step before.
        Dim cm As New SqlClient.SqlCommand
        ' Senha and Nome_Servidor start empty and are handed to Abre_ARQID; nothing later in this
        ' method reads them.
        Dim Senha As String = ""
        Dim Nome_Servidor As String = ""
        ' QualVersao is a String, so the version test below compares text, not numbers.
        Dim Strsql, QualVersao As String
        Dim Erro As Boolean = False
        ' One transaction groups every drop and create that follows the version check, so an error
        ' in any step can undo all of them with a single Rollback.
        Dim TrAtualiza As SqlTransaction

        'Ver qual banco de dados está sendo utilizado
        If Banco_Real.Checked Then
            ' The returned value becomes the connection string. Storing it in the shared
            ' Glob_Conexão overwrites whatever an earlier call left there.
            Glob_Conexão = Funcoes_Banco_Dados_JaltaRio.Abre_ARQID("S8_Real", Application.StartupPath, Senha, Nome_Servidor, 30)
        Else
            Glob_Conexão = Funcoes_Banco_Dados_JaltaRio.Abre_ARQID("S8_Teste", Application.StartupPath, Senha, Nome_Servidor, 30)
        End If

        ' The same call is made for both databases; only the first argument, "S8_Real" or
        ' "S8_Teste", differs, and the check box alone decides which.
        cn.ConnectionString = Glob_Conexão
        ' The connection is opened before Gravar_Assembly_S8_CLR_Financeiro runs and stays open
        ' for every step below. No Try surrounds Open.
        cn.Open()

        'Apaga e grava uma Nova Assembly
        Gravar_Assembly_S8_CLR_Financeiro()
        ' Gravar_Assembly_S8_CLR_Financeiro runs before the version check, so it runs even when
        ' the database is then found to be up to date. On failure this jumps to the end and leaves
        ' Glob_Atualizou_Financeiro as it was; the caller re-enables B_Atualizar and the cursor.
        If Glob_Erro = True Then
            ' Jumps straight to the Sair label. No transaction exists yet, so there is nothing to
            ' roll back, and the messages and flags set by Gravar_Assembly_S8_CLR_Financeiro are
            ' left as they are.
            GoTo Sair
        End If
        Mensagem.Text = "Atualizando o sistema... "
        ' The rest of the method blocks the UI thread, so DoEvents lets the new label text paint
        ' before the long database work starts.
        Application.DoEvents()

        'Verificar se esta CLR não já esta atualizada
        Try
            cm = New SqlClient.SqlCommand
            cm.Connection = cn
            ' 300 seconds, ten times the SqlCommand default of 30, gives the server time for the
            ' version call and, in later steps, for loading the assembly.
            cm.CommandTimeout = 300
            ' With CommandType.Text, a batch whose first statement is a procedure name runs that
            ' procedure without EXEC, so the bare name is enough.
            cm.CommandText = "Versao_Financeiro"
            cm.CommandType = CommandType.Text
            ' ExecuteScalar returns the first column of the first row, and VB converts it to
            ' String on assignment. If Versao_Financeiro does not exist, or returns something that
            ' cannot convert, the exception is swallowed below and the update goes ahead.
            QualVersao = cm.ExecuteScalar
            ' This is a text comparison: "4" and "5" pass, and "3" fails. A Nothing result
            ' compares as an empty string, which sorts below "4", so it also leads to the update.
            If QualVersao >= "4" Then
                Mensagem.Text = "Este banco de dados já está atualizado."
                B_Atualizar.Enabled = True
                ' Setting Glob_Atualizou_Financeiro to False tells the caller nothing was changed.
                ' Glob_Erro is left untouched, and the connection and any work done by
                ' Gravar_Assembly_S8_CLR_Financeiro stay as they are.
                Glob_Atualizou_Financeiro = False
                Cursor = Cursors.Default
                Exit Sub
            End If
        Catch ex As Exception

        End Try

        'CLR_Financeiro 
        'apagando a versao anterior
        Try
            cm = New SqlClient.SqlCommand
            cm.Connection = cn
            cm.CommandTimeout = 300
            ' This drop runs before BeginTransaction, so a later Rollback does not bring
            ' Versao_Financeiro back. An error, for instance when the procedure is already gone,
            ' is ignored. On the next run the version call then fails, and the update is attempted
            ' again.
            cm.CommandText = "  Drop procedure dbo.Versao_Financeiro "
            cm.CommandType = CommandType.Text
            cm.ExecuteNonQuery()
        Catch ex As Exception

        End Try

        'Atualizando a CLR
        Glob_Atualizou_Financeiro = True

        ' Glob_Atualizou_Financeiro is already True when the transaction starts, and no rollback
        ' path below resets it. After a failed update the caller therefore sees it True alongside
        ' Glob_Erro True, and needs both flags to tell success from failure.
        TrAtualiza = cn.BeginTransaction()


        '-- Removendo o procedure Abre_Dia_Caixa
        Try
            cm = New SqlClient.SqlCommand
            cm.Connection = cn
            ' While a connection has an open local transaction, SqlClient makes ExecuteNonQuery
            ' throw for any command on it whose Transaction property is not that transaction. This
            ' is why every block below sets cm.Transaction.
            cm.Transaction = TrAtualiza
            cm.CommandTimeout = 300
            ' These drops have no existence test, so the six procedures and the assembly must all
            ' exist. If any is missing, the transaction rolls back and nothing below runs. Every
            ' failed step, drop or create, sets Glob_Erro to True.
            cm.CommandText = "  Drop procedure dbo.Abre_Dia_Caixa "
            cm.CommandType = CommandType.Text
            cm.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao apagar procedure Abre_Dia_Caixa." & ex.Message
            ' Rollback undoes only the drops already made inside TrAtualiza; the earlier drop of
            ' Versao_Financeiro stays in effect. The method then returns without committing or
            ' reaching Sair.
            TrAtualiza.Rollback()
            B_Atualizar.Enabled = True
            Glob_Erro = True
            Cursor = Cursors.Default
            Exit Sub
        End Try


        '-- Removendo o procedure Efetua_Lanc_Banc
        Try
            cm = New SqlClient.SqlCommand
            cm.CommandTimeout = 300
            cm.Connection = cn
            cm.Transaction = TrAtualiza
            ' Every procedure whose EXTERNAL NAME points into Shop8_CLR_Financeiro must be dropped
            ' before the assembly, because SQL Server refuses to drop an assembly that objects
            ' still reference.
            cm.CommandText = " Drop procedure dbo.Efetua_Lanc_Banc "
            cm.CommandType = CommandType.Text
            cm.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao apagar procedure Efetua_Lanc_Banc." & ex.Message
            TrAtualiza.Rollback()
            B_Atualizar.Enabled = True
            Glob_Erro = True
            Cursor = Cursors.Default
            Exit Sub
        End Try

        '-- Removendo o procedure Movimenta_Caixa
        Try
            cm = New SqlClient.SqlCommand
            cm.Connection = cn
            cm.Transaction = TrAtualiza
            cm.CommandTimeout = 300
            ' Each DROP is sent as its own command so that the error message names the exact
            ' procedure that failed.
            cm.CommandText = "  Drop procedure dbo.Movimenta_Caixa"
            cm.CommandType = CommandType.Text
            cm.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao apagar procedure Movimenta_Caixa." & ex.Message
            TrAtualiza.Rollback()
            B_Atualizar.Enabled = True
            Glob_Erro = True
            Cursor = Cursors.Default
            Exit Sub
        End Try

        '-- Removendo o procedure Retorna_Nosso_Numero_Boleto
        Try
            cm = New SqlClient.SqlCommand
            cm.Connection = cn
            cm.Transaction = TrAtualiza
            cm.CommandTimeout = 300
            ' Like the other drops, this one carries the "dbo." schema, matching the [dbo] schema
            ' used when the procedure is created again below.
            cm.CommandText = "  Drop procedure dbo.Retorna_Nosso_Numero_Boleto "
            cm.CommandType = CommandType.Text
            cm.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao apagar procedure Retorna_Nosso_Numero_Boleto." & ex.Message
            TrAtualiza.Rollback()
            B_Atualizar.Enabled = True
            Glob_Erro = True
            Cursor = Cursors.Default
            Exit Sub
        End Try

        '-- Removendo o procedure Retorna_Numero_Carne
        Try
            cm = New SqlClient.SqlCommand
            cm.Connection = cn
            cm.Transaction = TrAtualiza
            cm.CommandTimeout = 300
            cm.CommandText = "  Drop procedure dbo.Retorna_Numero_Carne "
            cm.CommandType = CommandType.Text
            cm.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao apagar procedure Retorna_Numero_Carne." & ex.Message
            TrAtualiza.Rollback()
            B_Atualizar.Enabled = True
            Glob_Erro = True
            Cursor = Cursors.Default
            Exit Sub
        End Try

        ' -- Removendo o procedure Retorna_Numero_Recibo
        Try
            cm = New SqlClient.SqlCommand
            cm.Connection = cn
            cm.Transaction = TrAtualiza
            cm.CommandTimeout = 300
            ' Retorna_Numero_Recibo is the last of the six procedures dropped inside the
            ' transaction; Versao_Financeiro was dropped earlier, outside it.
            cm.CommandText = "Drop procedure dbo.Retorna_Numero_Recibo"
            cm.CommandType = CommandType.Text
            cm.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao apagar procedure Retorna_Numero_Recibo." & ex.Message
            TrAtualiza.Rollback()
            B_Atualizar.Enabled = True
            Glob_Erro = True
            Cursor = Cursors.Default
            Exit Sub
        End Try

        '-- Removendo o assembly Shop8_CLR_Financeiro
        Try
            cm = New SqlClient.SqlCommand
            cm.Connection = cn
            cm.Transaction = TrAtualiza
            cm.CommandTimeout = 300
            ' Runs only after all procedures bound to the assembly are gone. The name must match
            ' the first part of every EXTERNAL NAME used below.
            cm.CommandText = "Drop assembly Shop8_CLR_Financeiro"
            cm.CommandType = CommandType.Text
            cm.ExecuteNonQuery()


        Catch ex As Exception
            Mensagem.Text = "Erro ao assembly Shop8_CLR_Financeiro. " & ex.Message
            TrAtualiza.Rollback()
            B_Atualizar.Enabled = True
            Glob_Erro = True
            Cursor = Cursors.Default
            Exit Sub
        End Try

        '-- Criando o assembly Shop8_CLR_Financeiro
        Try
            cm = New SqlClient.SqlCommand
            cm.Connection = cn
            cm.Transaction = TrAtualiza
            cm.CommandTimeout = 300
            ' SQL Server reads the DLL path itself, so Application.StartupPath must also be valid
            ' and readable from the server's side. Single quotes are doubled to keep the T-SQL
            ' literal intact; a folder named C:\App's becomes
            ' 'C:\App''s\Shop8_CLR_Financeiro.dll'. PERMISSION_SET=SAFE limits the assembly to the
            ' most restricted CLR permission set.
            cm.CommandText = "Create ASSEMBLY Shop8_CLR_Financeiro FROM '" & Replace(Application.StartupPath, "'", "''") & "\Shop8_CLR_Financeiro.dll' WITH PERMISSION_SET=SAFE"
            cm.CommandType = CommandType.Text
            cm.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar assembly Shop8_CLR_Financeiro. " & ex.Message
            TrAtualiza.Rollback()
            B_Atualizar.Enabled = True
            Glob_Erro = True
            Cursor = Cursors.Default
            Exit Sub
        End Try

        '-- Criando o procedure Abre_Dia_Caixa
        Try
            cm = New SqlClient.SqlCommand
            cm.Connection = cn
            cm.Transaction = TrAtualiza
            cm.CommandTimeout = 300
            ' CREATE PROCEDURE must be the only statement in its batch, so each procedure gets its
            ' own command. EXTERNAL NAME gives the assembly, the namespace-qualified class and the
            ' method, in that order. The six parameters and their types must match that method's
            ' signature in the DLL, or the create fails and everything rolls back.
            Strsql = "CREATE PROCEDURE [dbo].[Abre_Dia_Caixa] @Filial [int]," & _
            "	@Caixa [int]," & _
            " @Data [datetime]," & _
            " @Hora [nvarchar](4000)," & _
            "	@Usuario [int]," & _
            "	@Formato_Data_BD [nvarchar](4000)" & _
            " WITH EXECUTE AS CALLER AS EXTERNAL NAME [Shop8_CLR_Financeiro].[Shop8_CLR_Financeiro.StoredProcedures].[Abre_Dia_Caixa] "
            cm.CommandText = Strsql
            cm.CommandType = CommandType.Text
            cm.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Abre_Dia_Caixa. " & ex.Message
            TrAtualiza.Rollback()
            B_Atualizar.Enabled = True
            Glob_Erro = True
            Cursor = Cursors.Default
            Exit Sub
        End Try

        Try
            cm = New SqlClient.SqlCommand
            cm.Connection = cn
            cm.Transaction = TrAtualiza
            cm.CommandTimeout = 300
            ' Without EXEC, this call still works because it is the first statement of the batch.
            ' The @level arguments tie the property to the procedure dbo.Abre_Dia_Caixa, which
            ' exists at this point only inside the uncommitted transaction.
            Strsql = " sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' " & _
                ",@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Abre_Dia_Caixa'"
            cm.CommandText = Strsql
            cm.CommandType = CommandType.Text
            cm.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Abre_Dia_Caixa (2).  " & ex.Message
            TrAtualiza.Rollback()
            B_Atualizar.Enabled = True
            Glob_Erro = True
            Cursor = Cursors.Default
            Exit Sub
        End Try

        Try
            cm = New SqlClient.SqlCommand
            cm.Connection = cn
            cm.Transaction = TrAtualiza
            cm.CommandTimeout = 300
            ' EXEC here and its absence in the AutoDeployed step behave the same, because each
            ' call is alone in its batch.
            Strsql = " EXEC sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Abre_Dia_Caixa.vb' " & _
                ",@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Abre_Dia_Caixa'"
            cm.CommandText = Strsql
            cm.CommandType = CommandType.Text
            cm.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Abre_Dia_Caixa (3).  " & ex.Message
            TrAtualiza.Rollback()
            B_Atualizar.Enabled = True
            Glob_Erro = True
            Cursor = Cursors.Default
            Exit Sub
        End Try

        Try
            cm = New SqlClient.SqlCommand
            cm.Connection = cn
            cm.Transaction = TrAtualiza
            cm.CommandTimeout = 300
            ' @value=10 is sent as an int, which sp_addextendedproperty stores as sql_variant.
            Strsql = " EXEC sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=10 " & _
                ",@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Abre_Dia_Caixa'"
            cm.CommandText = Strsql
            cm.CommandType = CommandType.Text
            cm.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Abre_Dia_Caixa (4).  " & ex.Message
            TrAtualiza.Rollback()
            B_Atualizar.Enabled = True
            Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        'Procedure Efetua_Lanc_Banc
        Try
            cm = New SqlClient.SqlCommand
            cm.Connection = cn
            cm.Transaction = TrAtualiza
            cm.CommandTimeout = 300
            ' Twenty-two parameters, bound by position to the CLR method, so their order must not
            ' change. Tabs inside the string are ordinary T-SQL whitespace. float maps to a Double
            ' in the CLR method, and nvarchar(4000) maps to a string.
            Strsql = " CREATE PROCEDURE [dbo].[Efetua_Lanc_Banc]  	@Data [datetime],  	@Conta [int], 	@Doc_Tipo [nvarchar](4000),  	@Tipo_Outros [nvarchar](4000), 	@Doc_Numero [nvarchar](4000)," & _
                " @Cheque_Pre [bit],	@Descricao [nvarchar](4000), 	@Credito [float], 	@Debito [float], 	@Consolidado [bit], 	@Gerou_Conta [nvarchar](4000), 	@Conta_Selecao [nvarchar](4000), " & _
                " @Origem_Tipo [nvarchar](4000), 	@Origem_Tabela [nvarchar](4000), 	@Origem_Selecao [nvarchar](4000), 	@Tem_Detalhe [bit], 	@Usuario [int], 	@Data_Criacao [datetime], " & _
                " @Hora_Criacao [nvarchar](4000),  @Identificador [nvarchar](4000),  	@Filial [int], 	@Formato_Data_BD [nvarchar](4000)   " & _
                " WITH EXECUTE AS CALLER AS EXTERNAL NAME [Shop8_CLR_Financeiro].[Shop8_CLR_Financeiro.StoredProcedures].[Efetua_Lanc_Banc] "

            cm.CommandText = Strsql
            cm.CommandType = CommandType.Text
            cm.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Efetua_Lanc_Banc. " & ex.Message
            TrAtualiza.Rollback()
            B_Atualizar.Enabled = True
            Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        Try
            cm = New SqlClient.SqlCommand
            cm.Connection = cn
            cm.Transaction = TrAtualiza
            cm.CommandTimeout = 300
            ' Each procedure is followed by the same three property calls: AutoDeployed,
            ' SqlAssemblyFile and SqlAssemblyFileLine. A procedure added to the assembly needs its
            ' own drop, create and three property blocks to match.
            Strsql = " sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' " & _
                ",@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Efetua_Lanc_Banc'"
            cm.CommandText = Strsql
            cm.CommandType = CommandType.Text
            cm.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Efetua_Lanc_Banc (2). " & ex.Message
            TrAtualiza.Rollback()
            B_Atualizar.Enabled = True
            Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        Try
            cm = New SqlClient.SqlCommand
            cm.Connection = cn
            cm.Transaction = TrAtualiza
            cm.CommandTimeout = 300
            ' The SqlAssemblyFile value is only stored text naming a .vb file; nothing in this
            ' method reads it back.
            Strsql = " sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Efetua_Lanc_Banc.vb' " & _
                ",@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Efetua_Lanc_Banc' "

            cm.CommandText = Strsql
            cm.CommandType = CommandType.Text
            cm.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Efetua_Lanc_Banc (3) . " & ex.Message
            TrAtualiza.Rollback()
            B_Atualizar.Enabled = True
            Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        Try
            cm = New SqlClient.SqlCommand
            cm.Connection = cn
            cm.Transaction = TrAtualiza
            cm.CommandTimeout = 300
            Strsql = "sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=10 " & _
                ",@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Efetua_Lanc_Banc' "

            cm.CommandText = Strsql
            cm.CommandType = CommandType.Text
            cm.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Efetua_Lanc_Banc (4) . " & ex.Message
            TrAtualiza.Rollback()
            B_Atualizar.Enabled = True
            Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        'Procedure Movimenta_Caixa
        Try
            cm = New SqlClient.SqlCommand
            cm.Connection = cn
            cm.Transaction = TrAtualiza
            cm.CommandTimeout = 300
            ' Seventeen parameters, ending with @Forma_Pagamento. Callers that pass values by
            ' position rely on this exact order, and it must match the CLR method.
            Strsql = "  CREATE PROCEDURE [dbo].[Movimenta_Caixa] 	@Filial [int], 	@Caixa [int], 	@Data [datetime], 	@Hora [nvarchar](4000), " & _
                " @Tipo_Mov [nvarchar](4000), 	@Ref_Interna [nvarchar](4000), 	@Descricao [nvarchar](4000),  	@Descricao_Det [nvarchar](4000)," & _
                " @Tipo_Valor [nvarchar](4000), 	@Valor [float], 	@Link_Tipo [nvarchar](4000), 	@Link_Selecao [nvarchar](4000)," & _
                " @Link_Tabela [nvarchar](4000), 	@Usuario [int], 	@Nova_Ordem [bit], 	@Formato_Data_BD [nvarchar](4000), @Forma_Pagamento [nvarchar](4000)" & _
                " WITH EXECUTE AS CALLER AS EXTERNAL NAME [Shop8_CLR_Financeiro].[Shop8_CLR_Financeiro.StoredProcedures].[Movimenta_Caixa]"

            cm.CommandText = Strsql
            cm.CommandType = CommandType.Text
            cm.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Movimenta_Caixa. " & ex.Message
            TrAtualiza.Rollback()
            B_Atualizar.Enabled = True
            Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        Try
            cm = New SqlClient.SqlCommand
            cm.Connection = cn
            cm.Transaction = TrAtualiza
            cm.CommandTimeout = 300
            ' Any failure in a property step rolls back everything before it, including the new
            ' assembly and the procedures already created.
            Strsql = " sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' " & _
                ",@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Movimenta_Caixa' "

            cm.CommandText = Strsql
            cm.CommandType = CommandType.Text
            cm.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Movimenta_Caixa. (2) " & ex.Message
            TrAtualiza.Rollback()
            B_Atualizar.Enabled = True
            Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        Try
            cm = New SqlClient.SqlCommand
            cm.Connection = cn
            cm.Transaction = TrAtualiza
            cm.CommandTimeout = 300
            Strsql = " sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Movimenta_Caixa.vb' " & _
                ",@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Movimenta_Caixa'"

            cm.CommandText = Strsql
            cm.CommandType = CommandType.Text
            cm.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Movimenta_Caixa. (3) " & ex.Message
            TrAtualiza.Rollback()
            B_Atualizar.Enabled = True
            Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        Try
            cm = New SqlClient.SqlCommand
            cm.Connection = cn
            cm.Transaction = TrAtualiza
            cm.CommandTimeout = 300
            Strsql = " sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=10 " & _
                ",@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Movimenta_Caixa' "

            cm.CommandText = Strsql
            cm.CommandType = CommandType.Text
            cm.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Movimenta_Caixa. (4) " & ex.Message
            TrAtualiza.Rollback()
            B_Atualizar.Enabled = True
            Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        'Procedure CLR Retorna_Nosso_Numero_Boleto
        Try
            cm = New SqlClient.SqlCommand
            cm.Connection = cn
            cm.Transaction = TrAtualiza
            cm.CommandTimeout = 300
            ' bigint corresponds to a 64-bit integer in the CLR method, unlike the int @Filial
            ' parameters of the other procedures.
            Strsql = " CREATE PROCEDURE [dbo].[Retorna_Nosso_Numero_Boleto] " & _
                "	@Conta [bigint] " & _
                " WITH EXECUTE AS CALLER AS EXTERNAL NAME [Shop8_CLR_Financeiro].[Shop8_CLR_Financeiro.StoredProcedures].[Retorna_Nosso_Numero_Boleto] "
            cm.CommandText = Strsql
            cm.CommandType = CommandType.Text
            cm.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Retorna_Nosso_Numero_Boleto " & ex.Message
            TrAtualiza.Rollback()
            B_Atualizar.Enabled = True
            Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        Try
            cm = New SqlClient.SqlCommand
            cm.Connection = cn
            cm.Transaction = TrAtualiza
            cm.CommandTimeout = 300
            Strsql = "  sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' " & _
                ",@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Nosso_Numero_Boleto' "

            cm.CommandText = Strsql
            cm.CommandType = CommandType.Text
            cm.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Retorna_Nosso_Numero_Boleto. (2) " & ex.Message
            TrAtualiza.Rollback()
            B_Atualizar.Enabled = True
            Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        Try
            cm = New SqlClient.SqlCommand
            cm.Connection = cn
            cm.Transaction = TrAtualiza
            cm.CommandTimeout = 300
            Strsql = " sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Retorna_Nosso_Numero_Boleto.vb' " & _
                ",@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Nosso_Numero_Boleto' "

            cm.CommandText = Strsql
            cm.CommandType = CommandType.Text
            cm.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Retorna_Nosso_Numero_Boleto. (3) " & ex.Message
            ' The rollback leaves the database with the old assembly and the six old procedures,
            ' but without Versao_Financeiro, whose drop happened outside the transaction.
            TrAtualiza.Rollback()

            B_Atualizar.Enabled = True
            Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        Try
            cm = New SqlClient.SqlCommand
            cm.Connection = cn
            cm.Transaction = TrAtualiza
            cm.CommandTimeout = 300
            Strsql = "  sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=10 " & _
                ",@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Nosso_Numero_Boleto' "

            cm.CommandText = Strsql
            cm.CommandType = CommandType.Text
            cm.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Retorna_Nosso_Numero_Boleto. (4) " & ex.Message
            TrAtualiza.Rollback()
            B_Atualizar.Enabled = True
            Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        'Procedure Retorna_Numero_Carne
        Try
            cm = New SqlClient.SqlCommand
            cm.Connection = cn
            cm.Transaction = TrAtualiza
            cm.CommandTimeout = 300
            ' The single @Filial parameter is an int. The create fails unless the assembly created
            ' above contains a matching Retorna_Numero_Carne method.
            Strsql = "CREATE PROCEDURE [dbo].[Retorna_Numero_Carne] " & _
                " 	@Filial [int]" & _
                " WITH EXECUTE AS CALLER AS " & _
                " EXTERNAL NAME [Shop8_CLR_Financeiro].[Shop8_CLR_Financeiro.StoredProcedures].[Retorna_Numero_Carne] "

            cm.CommandText = Strsql
            cm.CommandType = CommandType.Text
            cm.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Retorna_Numero_Carne. " & ex.Message
            TrAtualiza.Rollback()
            B_Atualizar.Enabled = True
            Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        Try
            cm = New SqlClient.SqlCommand
            cm.Connection = cn
            cm.Transaction = TrAtualiza
            cm.CommandTimeout = 300
            Strsql = " sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' " & _
                ",@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Numero_Carne' "

            cm.CommandText = Strsql
            cm.CommandType = CommandType.Text
            cm.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Retorna_Numero_Carne. (2) " & ex.Message
            TrAtualiza.Rollback()
            B_Atualizar.Enabled = True
            Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        Try
            cm = New SqlClient.SqlCommand
            cm.Connection = cn
            cm.Transaction = TrAtualiza
            cm.CommandTimeout = 300
            Strsql = " sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Retorna_Numero_Carne.vb' " & _
                ",@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Numero_Carne' "

            cm.CommandText = Strsql
            cm.CommandType = CommandType.Text
            cm.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Retorna_Numero_Carne. (3) " & ex.Message
            TrAtualiza.Rollback()
            B_Atualizar.Enabled = True
            Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        Try
            cm = New SqlClient.SqlCommand
            cm.Connection = cn
            cm.Transaction = TrAtualiza
            cm.CommandTimeout = 300
            Strsql = " sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=10 " & _
                ",@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Numero_Carne'"

            cm.CommandText = Strsql
            cm.CommandType = CommandType.Text
            cm.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Retorna_Numero_Carne. (4) " & ex.Message
            TrAtualiza.Rollback()
            B_Atualizar.Enabled = True
            Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        'Procedure  Retorna_Numero_Recibo
        Try
            cm = New SqlClient.SqlCommand
            cm.Connection = cn
            cm.Transaction = TrAtualiza
            cm.CommandTimeout = 300
            ' Same shape as Retorna_Numero_Carne: one int @Filial bound to its own method in the
            ' StoredProcedures class.
            Strsql = "CREATE PROCEDURE [dbo].[Retorna_Numero_Recibo]  @Filial [int] WITH EXECUTE AS CALLER" & _
                " AS EXTERNAL NAME [Shop8_CLR_Financeiro].[Shop8_CLR_Financeiro.StoredProcedures].[Retorna_Numero_Recibo]"

            cm.CommandText = Strsql
            cm.CommandType = CommandType.Text
            cm.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Retorna_Numero_Recibo. " & ex.Message
            TrAtualiza.Rollback()
            B_Atualizar.Enabled = True
            Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        Try
            cm = New SqlClient.SqlCommand
            cm.Connection = cn
            cm.Transaction = TrAtualiza
            cm.CommandTimeout = 300
            Strsql = " sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' " & _
                ",@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Numero_Recibo' "

            cm.CommandText = Strsql
            cm.CommandType = CommandType.Text
            cm.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Retorna_Numero_Recibo. (2) " & ex.Message
            TrAtualiza.Rollback()
            B_Atualizar.Enabled = True
            Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        Try
            cm = New SqlClient.SqlCommand
            cm.Connection = cn
            cm.Transaction = TrAtualiza
            cm.CommandTimeout = 300
            Strsql = " sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Retorna_Numero_Recibo.vb' " & _
                ",@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Numero_Recibo' "

            cm.CommandText = Strsql
            cm.CommandType = CommandType.Text
            cm.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Retorna_Numero_Recibo. (3) " & ex.Message
            TrAtualiza.Rollback()
            B_Atualizar.Enabled = True
            Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        Try
            cm = New SqlClient.SqlCommand
            cm.Connection = cn
            cm.Transaction = TrAtualiza
            cm.CommandTimeout = 300
            ' The extra spaces inside these strings do not matter to SQL Server; the batch still
            ' starts with the procedure call.
            Strsql = "   sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=10 " & _
                ",@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Numero_Recibo'  "

            cm.CommandText = Strsql
            cm.CommandType = CommandType.Text
            cm.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Retorna_Numero_Recibo. (4) " & ex.Message
            TrAtualiza.Rollback()
            B_Atualizar.Enabled = True
            Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        'Procedure Versao_Financeiro
        Try
            cm = New SqlClient.SqlCommand
            cm.Connection = cn
            cm.Transaction = TrAtualiza
            cm.CommandTimeout = 300
            ' Versao_Financeiro takes no parameters, and it is the procedure the version check at
            ' the top calls. After the commit, the next run compares whatever this new assembly
            ' method returns against "4".
            Strsql = "CREATE PROCEDURE [dbo].[Versao_Financeiro] " & _
                " WITH EXECUTE AS CALLER " & _
                " AS EXTERNAL NAME [Shop8_CLR_Financeiro].[Shop8_CLR_Financeiro.StoredProcedures].[Versao_Financeiro] "

            cm.CommandText = Strsql
            cm.CommandType = CommandType.Text
            cm.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Versao_Financeiro. " & ex.Message
            TrAtualiza.Rollback()
            B_Atualizar.Enabled = True
            Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        Try
            cm = New SqlClient.SqlCommand
            cm.Connection = cn
            cm.Transaction = TrAtualiza
            cm.CommandTimeout = 300
            ' The property steps for Versao_Financeiro are the last work in the transaction. A
            ' failure here still undoes the whole update.
            Strsql = "sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' " & _
                ",@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Versao_Financeiro' "

            cm.CommandText = Strsql
            cm.CommandType = CommandType.Text
            cm.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Versao_Financeiro. (2)  " & ex.Message
            TrAtualiza.Rollback()
            B_Atualizar.Enabled = True
            Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        Try
            cm = New SqlClient.SqlCommand
            cm.Connection = cn
            cm.Transaction = TrAtualiza
            cm.CommandTimeout = 300
            Strsql = "sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Versao_Financeiro.vb' " & _
                ",@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Versao_Financeiro'"

            cm.CommandText = Strsql
            cm.CommandType = CommandType.Text
            cm.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Versao_Financeiro. (3)  " & ex.Message
            TrAtualiza.Rollback()
            B_Atualizar.Enabled = True
            Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        Try
            cm = New SqlClient.SqlCommand
            cm.Connection = cn
            cm.Transaction = TrAtualiza
            cm.CommandTimeout = 300
            Strsql = "sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=10 " & _
                ",@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Versao_Financeiro'"

            cm.CommandText = Strsql
            cm.CommandType = CommandType.Text
            cm.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar procedure Versao_Financeiro. (4)  " & ex.Message
            TrAtualiza.Rollback()
            B_Atualizar.Enabled = True
            Cursor = Cursors.Default
            Glob_Erro = True
            Exit Sub
        End Try

        ' Commit makes the new assembly, the seven procedures and their properties visible
        ' together. Before this point a rollback would leave none of them in place.
        TrAtualiza.Commit()
        ' Only this success path ends with this message. The flags are not changed here, so
        ' Glob_Atualizou_Financeiro keeps the True set before the transaction.
        Mensagem.Text = "CLR Atualizada."

' Reached either by the GoTo after a failed Gravar_Assembly_S8_CLR_Financeiro or by falling
' through after the commit. No cleanup runs here; the method simply ends.
Sair:

    End Sub

#End Region


End Class
