<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Principal
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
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
        Dim Appearance11 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
        Dim Appearance12 As Infragistics.Win.Appearance = New Infragistics.Win.Appearance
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
        Me.Mensagem.Location = New System.Drawing.Point(12, 119)
        Me.Mensagem.Name = "Mensagem"
        Me.Mensagem.Size = New System.Drawing.Size(393, 43)
        Me.Mensagem.TabIndex = 0
        '
        'UltraLabel1
        '
        Appearance11.BackColor = System.Drawing.Color.FromArgb(CType(CType(192, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer))
        Appearance11.TextHAlignAsString = "Center"
        Appearance11.TextVAlignAsString = "Middle"
        Me.UltraLabel1.Appearance = Appearance11
        Me.UltraLabel1.BorderStyleInner = Infragistics.Win.UIElementBorderStyle.InsetSoft
        Me.UltraLabel1.Location = New System.Drawing.Point(411, 119)
        Me.UltraLabel1.Name = "UltraLabel1"
        Me.UltraLabel1.Size = New System.Drawing.Size(60, 43)
        Me.UltraLabel1.TabIndex = 2
        Me.UltraLabel1.Text = "Versão 8.2.05"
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
        Me.B_Atualizar.Location = New System.Drawing.Point(217, 54)
        Me.B_Atualizar.Name = "B_Atualizar"
        Me.B_Atualizar.Size = New System.Drawing.Size(208, 28)
        Me.B_Atualizar.TabIndex = 5
        Me.B_Atualizar.Text = "Atualizar Funções no Banco de Dados"
        Me.B_Atualizar.UseVisualStyleBackColor = True
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(411, 90)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(60, 23)
        Me.Button1.TabIndex = 6
        Me.Button1.Text = "Button1"
        Me.Button1.UseVisualStyleBackColor = True
        Me.Button1.Visible = False
        '
        'UltraLabel2
        '
        Appearance12.ForeColor = System.Drawing.Color.Red
        Appearance12.TextHAlignAsString = "Center"
        Appearance12.TextVAlignAsString = "Middle"
        Me.UltraLabel2.Appearance = Appearance12
        Me.UltraLabel2.BorderStyleInner = Infragistics.Win.UIElementBorderStyle.None
        Me.UltraLabel2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.UltraLabel2.Location = New System.Drawing.Point(159, 12)
        Me.UltraLabel2.Name = "UltraLabel2"
        Me.UltraLabel2.Size = New System.Drawing.Size(312, 36)
        Me.UltraLabel2.TabIndex = 7
        Me.UltraLabel2.Text = "ATENÇÃO: " & Global.Microsoft.VisualBasic.ChrW(13) & Global.Microsoft.VisualBasic.ChrW(10) & "Este programa deve ser executado no " & _
            "servidor"
        '
        'Principal
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(483, 171)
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
        Me.Text = "Atualiza Funções do Banco de Dados - Versão 5"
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
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents UltraLabel2 As Infragistics.Win.Misc.UltraLabel

End Class
