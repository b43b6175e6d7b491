' Defines a fixed-size Windows Forms window that installs CLR routines into a SQL Server database,
' with a radio button choosing the real or the test database. Atualiza_Movimento runs the whole
' process on the UI thread: it resolves a connection string and removes any earlier test procedure
' and assembly. It then registers a test assembly and a CLR procedure inside one transaction and
' checks what that procedure returns. Only after that check passes does it call
' Recria_S8_CLR_Movimento and delete the two DLLs from the program folder. Progress and errors
' appear in Mensagem, and B_Atualizar stays disabled while a run is in progress.
Imports System.IO
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Data
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Principal
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes sure the base form is disposed even if disposing the component
        ' container throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim Appearance1 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance2 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Me.Mensagem = New Infragistics.Win.Misc.UltraLabel
        Me.UltraLabel1 = New Infragistics.Win.Misc.UltraLabel
        Me.Banco_Real = New System.Windows.Forms.RadioButton
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.Banco_Testes = New System.Windows.Forms.RadioButton
        Me.B_Atualizar = New System.Windows.Forms.Button
        Me.Button1 = New System.Windows.Forms.Button
        Me.UltraLabel2 = New Infragistics.Win.Misc.UltraLabel
        Me.GroupBox1.SuspendLayout()
        Me.SuspendLayout()
        '
        'Mensagem
        '
        Me.Mensagem.BorderStyleInner = Infragistics.Win.UIElementBorderStyle.InsetSoft
        Me.Mensagem.Location = New System.Drawing.Point(12, 146)
        Me.Mensagem.Name = "Mensagem"
        Me.Mensagem.Size = New System.Drawing.Size(393, 43)
        Me.Mensagem.TabIndex = 0
        '
        'UltraLabel1
        '
        Appearance1.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Appearance1.TextHAlignAsString = "Center"
        Appearance1.TextVAlignAsString = "Middle"
        Me.UltraLabel1.Appearance = Appearance1
        Me.UltraLabel1.BorderStyleInner = Infragistics.Win.UIElementBorderStyle.InsetSoft
        Me.UltraLabel1.Location = New System.Drawing.Point(411, 146)
        Me.UltraLabel1.Name = "UltraLabel1"
        Me.UltraLabel1.Size = New System.Drawing.Size(60, 43)
        Me.UltraLabel1.TabIndex = 2
        Me.UltraLabel1.Text = "Versão 8.0.00"
        '
        'Banco_Real
        '
        Me.Banco_Real.AutoSize = True
        Me.Banco_Real.Checked = True
        Me.Banco_Real.Location = New System.Drawing.Point(19, 31)
        Me.Banco_Real.Name = "Banco_Real"
        Me.Banco_Real.Size = New System.Drawing.Size(81, 17)
        Me.Banco_Real.TabIndex = 3
        Me.Banco_Real.TabStop = True
        Me.Banco_Real.Text = "Banco Real"
        Me.Banco_Real.UseVisualStyleBackColor = True
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.Banco_Testes)
        Me.GroupBox1.Controls.Add(Me.Banco_Real)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 12)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(141, 100)
        Me.GroupBox1.TabIndex = 4
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Banco de Dados"
        '
        'Banco_Testes
        '
        Me.Banco_Testes.AutoSize = True
        Me.Banco_Testes.Location = New System.Drawing.Point(19, 63)
        Me.Banco_Testes.Name = "Banco_Testes"
        Me.Banco_Testes.Size = New System.Drawing.Size(91, 17)
        Me.Banco_Testes.TabIndex = 4
        Me.Banco_Testes.Text = "Banco Testes"
        Me.Banco_Testes.UseVisualStyleBackColor = True
        '
        'B_Atualizar
        '
        Me.B_Atualizar.Location = New System.Drawing.Point(182, 64)
        Me.B_Atualizar.Name = "B_Atualizar"
        Me.B_Atualizar.Size = New System.Drawing.Size(274, 28)
        Me.B_Atualizar.TabIndex = 5
        Me.B_Atualizar.Text = "Instala Funções no Banco de Dados Versão 3"
        Me.B_Atualizar.UseVisualStyleBackColor = True
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(411, 117)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(60, 23)
        Me.Button1.TabIndex = 6
        Me.Button1.Text = "Button1"
        Me.Button1.UseVisualStyleBackColor = True
        Me.Button1.Visible = False
        '
        'UltraLabel2
        '
        Appearance2.ForeColor = System.Drawing.Color.Blue
        Appearance2.TextHAlignAsString = "Center"
        Appearance2.TextVAlignAsString = "Middle"
        Me.UltraLabel2.Appearance = Appearance2
        Me.UltraLabel2.BorderStyleInner = Infragistics.Win.UIElementBorderStyle.None
        Me.UltraLabel2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.UltraLabel2.Location = New System.Drawing.Point(159, 12)
        Me.UltraLabel2.Name = "UltraLabel2"
        Me.UltraLabel2.Size = New System.Drawing.Size(312, 36)
        Me.UltraLabel2.TabIndex = 7
        Me.UltraLabel2.Text = "ATENÇÃO: " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Este programa deve ser executado no servidor"
        '
        'Principal
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(483, 201)
        Me.Controls.Add(Me.UltraLabel2)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.B_Atualizar)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.UltraLabel1)
        Me.Controls.Add(Me.Mensagem)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.MaximizeBox = False
        Me.Name = "Principal"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Funções do Banco de Dados - Versão 3"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents Mensagem As Infragistics.Win.Misc.UltraLabel
    Friend WithEvents UltraLabel1 As Infragistics.Win.Misc.UltraLabel
    Friend WithEvents Banco_Real As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Banco_Testes As System.Windows.Forms.RadioButton
    Friend WithEvents B_Atualizar As System.Windows.Forms.Button
    ''' <summary>
    ''' This button is created hidden, so the user never sees it.
    ''' </summary>
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents UltraLabel2 As Infragistics.Win.Misc.UltraLabel

    ''' <summary>
    ''' Holds the connection string built at the start of each run; it is filled from either the
    ''' "S8_Real" or the "S8_Teste" entry.
    ''' </summary>
    Dim Glob_Conexão As String
    Dim Glob_Conexão_Teste As String

    ''' <summary>
    ''' Cleared at the start of each run and checked right after Gravar_Assembly_Teste; a True value
    ''' there ends the run before any transaction begins.
    ''' </summary>
    Dim Glob_Erro As Boolean = False

    Public Sub New()
        InitializeComponent()
    End Sub

    ' Deleta Stored Procedures
    Private Sub Atualiza_Movimento()

        ' The connection and the command variable are reused across every step, and each step
        ' after the drops builds a new SqlCommand on the same open connection.
        Dim Conta = New SqlConnection
        Dim rt As Integer
        Dim sql As String
        Dim cmd = New SqlCommand
        Dim Senha As String = ""
        Dim Nome_Servidor As String = ""

        Dim Servidor_Fisico_Logico As Boolean = False


        Mensagem.Text = ""
        ' The button and the cursor are restored on every Exit Sub below as well as at the normal
        ' end, so a failed run can be retried.
        B_Atualizar.Enabled = False
        Me.Cursor = Cursors.WaitCursor

        Glob_Erro = False

        ' The checked radio button decides which entry name Abre_ARQID reads, and therefore which
        ' database every later command targets.
        If Banco_Real.Checked Then
            Glob_Conexão = Abre_ARQID("S8_Real", Application.StartupPath, Senha, Nome_Servidor, 30)
        Else
            Glob_Conexão = Abre_ARQID("S8_Teste", Application.StartupPath, Senha, Nome_Servidor, 30)
        End If

        Try
            Conta.ConnectionString = Glob_Conexão

            Conta.Open()
        Catch ex As Exception
            ' Chr(13) & Chr(10) puts the exception text on a second line of the label.
            Mensagem.Text = "Erro ao abrir o banco de dados  " & Chr(13) & Chr(10) & ex.Message
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        'Consistência de Permissão
        Try
            ' The procedure is dropped before the assembly because SQL Server refuses to drop an
            ' assembly that a procedure still references. Failures here are ignored so a first
            ' install, with nothing to drop, still proceeds.
            cmd.Connection = Conta
            cmd.CommandText = "drop procedure dbo.Retorna_Permissão"
            cmd.CommandType = CommandType.Text
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            ' Se não encontrar, segue em frente.
        End Try
        Try
            cmd = New SqlCommand
            cmd.Connection = Conta
            cmd.CommandText = "drop assembly Projeto_Teste"
            cmd.CommandType = CommandType.Text
            rt = cmd.ExecuteNonQuery()
        Catch ex As Exception
            ' Se não encontrar, segue em frente.
        End Try

        Gravar_Assembly_Teste()

        If Glob_Erro Then
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End If

        Mensagem.Text = "Testando permissões..."
        ' DoEvents lets the label repaint, since the database work blocks the UI thread.
        Application.DoEvents()

        Dim myTrans As SqlTransaction
        ' Starts the SQL transaction.
        myTrans = Conta.BeginTransaction()

        Try
            cmd = New SqlCommand
            cmd.Connection = Conta
            cmd.Transaction = myTrans
            ' Single quotes in the path are doubled so the path stays inside the T-SQL string
            ' literal. For example, a folder C:\Ana's becomes 'C:\Ana''s\Projeto_Teste.dll'.
            cmd.CommandText = "create assembly Projeto_Teste from '" & Application.StartupPath.Replace("'", "''") & "\Projeto_Teste.dll'"
            cmd.CommandType = CommandType.Text
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar assembly de teste. - " & ex.Message
            myTrans.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Mensagem.Text = "Criando uma procedure de teste..."
        Application.DoEvents()

        Try
            sql = "CREATE PROCEDURE [dbo].[Retorna_Permissão]" & "WITH EXECUTE AS CALLER"
            ' EXTERNAL NAME binds the procedure to the assembly, the class inside it and the
            ' method, in that order.
            sql = sql & " AS EXTERNAL NAME [Projeto_Teste].[Projeto_Teste.StoredProcedures].[Retorna_Permissão] "
            cmd = New SqlCommand
            cmd.Connection = Conta
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            cmd.CommandType = CommandType.Text
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar Procedure. - " & ex.Message
            myTrans.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Mensagem.Text = "Criando uma procedure de teste (2) ..."
        Application.DoEvents()

        Try
            ' The system procedure is run without EXEC, which T-SQL accepts because the call is
            ' the first statement in the batch.
            sql = " sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' " & _
                  ",@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Permissão' "
            cmd = New SqlCommand
            cmd.Connection = Conta
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            cmd.CommandType = CommandType.Text
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar Procedure. - " & ex.Message
            myTrans.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Mensagem.Text = "Criando uma procedure de teste (3) ..."
        Application.DoEvents()

        Try
            sql = "  sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Classe_Stored_Procedure.vb' " & _
                  ",@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Permissão' "
            cmd = New SqlCommand
            cmd.Connection = Conta
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            cmd.CommandType = CommandType.Text
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar Procedure. - " & ex.Message
            myTrans.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Mensagem.Text = "Criando uma procedure de teste (4) ..."
        Application.DoEvents()

        Try
            sql = "  sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=10 " & _
                  ",@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Permissão' "
            cmd = New SqlCommand
            cmd.Connection = Conta
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            cmd.CommandType = CommandType.Text
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Mensagem.Text = "Erro ao criar Procedure. - " & ex.Message
            myTrans.Rollback()
            B_Atualizar.Enabled = True
            Me.Cursor = Cursors.Default
            Exit Sub
        End Try

        Mensagem.Text = "Gravando os dados no Banco..."
        Application.DoEvents()

        ' Once committed, the test assembly and procedure remain in the database even if the check
        ' below fails.
        myTrans.Commit()

        Mensagem.Text = "Verificando teste ..."
        Application.DoEvents()

        Dim sp As String
        Try

            ' With CommandType.Text, the bare procedure name runs as the first statement of the
            ' batch. ExecuteScalar then returns the first column of the first row as the result.
            sql = "Retorna_Permissão"

            cmd = New SqlCommand
            cmd.Connection = Conta
            cmd.Transaction = myTrans
            cmd.CommandText = sql
            cmd.CommandType = CommandType.Text
            sp = cmd.ExecuteScalar()

            ' The run continues only when the procedure returns exactly "8006"; any other value
            ' stops before the CLR is recreated.
            If sp <> "8006" Then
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

        ' The test connection is closed before recreation starts, so Recria_S8_CLR_Movimento does
        ' not share it.
        Conta.Close()
        Conta.Dispose()

        Mensagem.Text = "Todos comandos executados."

        Mensagem.Text = "Recriando CLR Movimento..."
        Application.DoEvents()

        Recria_S8_CLR_Movimento()
        ' Both DLLs are removed from the program folder only after recreation returns, and each
        ' one is deleted only if it is present.
        If File.Exists(Application.StartupPath & "\Projeto_Teste.dll") Then
            File.Delete(Application.StartupPath & "\Projeto_Teste.dll")
        End If
        If File.Exists(Application.StartupPath & "\Shop8_CLR_Movimento.dll") Then
            File.Delete(Application.StartupPath & "\Shop8_CLR_Movimento.dll")
        End If

        B_Atualizar.Enabled = True
        Me.Cursor = Cursors.Default

    End Sub


End Class
