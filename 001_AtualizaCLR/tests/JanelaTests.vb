Public Class JanelaTests

    ' A janela Principal como o My.Application do programa a cria (OnCreateMainForm), aberta.
    Private Shared Function Abrir_Principal() As Form
        Dim Tipo As Type = GetType(Atualiza_CLR.Principal).Assembly.GetType("Atualiza_CLR.My.MyApplication")
        Dim Aplicacao As Object = Activator.CreateInstance(Tipo, True)
        Tipo.GetMethod("OnCreateMainForm", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Aplicacao, Nothing)
        Dim Janela As Form = Tipo.GetProperty("MainForm", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(Aplicacao, Nothing)
        Janela.Show()
        Application.DoEvents()
        Return Janela
    End Function

    Private Shared Function Controle(ByVal Janela As Form, ByVal Nome As String) As Control
        Return Janela.Controls.Find(Nome, True)(0)
    End Function

    <Fact>
    Public Sub Janela_Abre_Com_Seus_Controles()
        Dim Janela As Form = Abrir_Principal()
        Try
            Assert.IsType(Of Atualiza_CLR.Principal)(Janela)
            Assert.True(Janela.Visible)
            Assert.Equal("Atualiza Funções do Banco de Dados - Versão 5", Janela.Text)
            Assert.Equal("Banco Real", Controle(Janela, "Banco_Real").Text)
            Assert.True(CType(Controle(Janela, "Banco_Real"), RadioButton).Checked)
            Assert.Equal("Banco Testes", Controle(Janela, "Banco_Testes").Text)
            Assert.Equal("Atualizar Funções no Banco de Dados", Controle(Janela, "B_Atualizar").Text)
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
        Dim Janela As Form = Abrir_Principal()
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
