''' <summary>
''' Checks the Desatualiza_CLR main window on its own. Each test opens a window through
''' Servidor_SQL.Abrir_Principal and closes it in a Finally, so a failed assert leaves no window
''' open. The first test fixes the caption, the control texts, Banco Real checked at start, Button1
''' hidden and Mensagem empty. The second sets a message and switches the radio buttons both ways,
''' expecting each switch to clear it. Controle searches nested controls by name and takes the first
''' match; it throws if there is none.
''' </summary>
Public Class JanelaTests

    Private Shared Function Controle(ByVal Janela As Form, ByVal Nome As String) As Control
        Return Janela.Controls.Find(Nome, True)(0)
    End Function

    <Fact>
    Public Sub Janela_Abre_Com_Seus_Controles()
        Dim Janela As Form = Servidor_SQL.Abrir_Principal(GetType(Desatualiza_CLR.Principal).Assembly)
        Try
            Assert.IsType(Of Desatualiza_CLR.Principal)(Janela)
            Assert.Equal("Funções do Banco de Dados - Versão 3", Janela.Text)
            Assert.Equal("Banco Real", Controle(Janela, "Banco_Real").Text)
            Assert.True(CType(Controle(Janela, "Banco_Real"), RadioButton).Checked)
            Assert.Equal("Banco Testes", Controle(Janela, "Banco_Testes").Text)
            Assert.Equal("Instala Funções no Banco de Dados Versão 3", Controle(Janela, "B_Atualizar").Text)
            Assert.True(Controle(Janela, "B_Atualizar").Visible)
            Assert.False(Controle(Janela, "Button1").Visible)
            Assert.True(Controle(Janela, "Mensagem").Visible)
            Assert.Equal("", Controle(Janela, "Mensagem").Text)
        Finally
            Janela.Close()
        End Try
    End Sub

    <Fact>
    Public Sub Escolher_O_Outro_Banco_Limpa_A_Mensagem()
        Dim Janela As Form = Servidor_SQL.Abrir_Principal(GetType(Desatualiza_CLR.Principal).Assembly)
        Try
            Controle(Janela, "Mensagem").Text = "CLR Atualizada."
            CType(Controle(Janela, "Banco_Testes"), RadioButton).Checked = True
            Assert.Equal("", Controle(Janela, "Mensagem").Text)

            Controle(Janela, "Mensagem").Text = "CLR Atualizada."
            CType(Controle(Janela, "Banco_Real"), RadioButton).Checked = True
            Assert.Equal("", Controle(Janela, "Mensagem").Text)
        Finally
            Janela.Close()
        End Try
    End Sub

End Class
