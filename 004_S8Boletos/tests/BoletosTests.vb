''' <summary>
''' Os valores esperados vêm das regras publicadas (FEBRABAN e layouts dos bancos), refeitos aqui
''' de forma independente: DAC do código de barras, dígitos da linha digitável, fator de vencimento.
''' </summary>
Public Class BoletosTests

    ' Módulo 10 FEBRABAN: pesos 2,1 a partir da direita, soma dos algarismos dos produtos.
    Private Shared Function M10(ByVal s As String) As Integer
        Dim total As Integer = 0
        For i As Integer = 0 To s.Length - 1
            ' Weights alternate 2,1 from the rightmost digit. For "01230067896" the products, with
            ' their digits summed, are 3,9,7,7,3,0,0,3,4,1,0, giving a total of 37.
            Dim p As Integer = Val(s(s.Length - 1 - i)) * If(i Mod 2 = 0, 2, 1)
            ' A product is at most 18, so p \ 10 + p Mod 10 adds its two digits; 16 gives 1 + 6 =
            ' 7.
            total += p \ 10 + p Mod 10
        Next
        ' With a total of 37 this gives (10 - 7) Mod 10 = 3. The outer Mod 10 turns a total ending
        ' in 0 into 0 rather than 10.
        Return (10 - total Mod 10) Mod 10
    End Function

    ' DAC do código de barras: módulo 11, pesos 2 a 9 da direita; 0, 10 e 11 viram 1.
    Private Shared Function Dac(ByVal s43 As String) As Integer
        Dim total As Integer = 0
        For i As Integer = 0 To s43.Length - 1
            ' i Mod 8 runs 0 to 7, so the weights cycle 2 through 9 and then start again at 2.
            total += Val(s43(s43.Length - 1 - i)) * (2 + i Mod 8)
        Next
        Dim d As Integer = 11 - total Mod 11
        ' total Mod 11 lies in 0 to 10, so d is 1 to 11; results 10 and 11 become 1.
        Return If(d = 0 OrElse d >= 10, 1, d)
    End Function

    ' Confere o código de barras e a linha digitável pelas regras, não pela saída do código.
    Private Shared Sub Conferir(ByVal b As Classe_Boleto, ByVal banco As String, ByVal fator As Integer, ByVal valor As String)
        ' Layout of the 44 digits: bank in 0-2, currency "9" in 3, DAC in 4, due-date factor in
        ' 5-8, value in cents in 9-18, and the 25-digit free field in 19-43.
        Dim cb As String = b.Codigo_Barras
        Assert.Equal(44, cb.Length)
        Assert.Equal(banco & "9", cb.Substring(0, 4))
        Assert.Equal(fator.ToString("0000") & valor, cb.Substring(5, 14))
        ' The DAC is computed over the other 43 digits, taken by removing position 4.
        Assert.Equal(Dac(cb.Remove(4, 1)).ToString, cb.Substring(4, 1))
        ' The first field is the bank, currency and first five free-field digits (9 digits); the
        ' second and third take the next 10 each. Each field gets a dot after its fifth digit and
        ' its own module 10 digit, followed by the DAC and then factor plus value.
        Dim c1 As String = cb.Substring(0, 4) & cb.Substring(19, 5), c2 As String = cb.Substring(24, 10), c3 As String = cb.Substring(34, 10)
        Dim esperada As String = c1.Insert(5, ".") & M10(c1) & " " & c2.Insert(5, ".") & M10(c2) & " " & _
            c3.Insert(5, ".") & M10(c3) & " " & cb.Substring(4, 1) & " " & cb.Substring(5, 14)
        Assert.Equal(esperada, b.Linha_Digitavel)
    End Sub

    <Fact>
    Public Sub Lista_Bancos_Com_Descricao_E_Logo()
        Dim g As New Classe_Gerar_Boletos
        Dim codigos As New List(Of String)
        For Each item As Enum_Combo In g.Lista_Bancos
            If item.Nome = "" Then Continue For
            ' The bank number padded to three digits, for example 1 becomes "001", must start the
            ' name, followed by " - ".
            Dim codigo As String = CInt(item.Valor).ToString("000")
            Assert.StartsWith(codigo & " - ", item.Nome)
            Assert.NotNull(New Classe_Boleto(CType(item.Valor, Bancos)).Cedente_Info.Banco_Logo)
            codigos.Add(codigo)
        Next
        ' The codes appear in enum order, and every member except Vazio has a listed entry and a
        ' logo.
        Assert.Equal("001 021 033 041 104 237 341 389 399 422 745 748 756", String.Join(" ", codigos))
        Assert.Null(New Classe_Boleto(Bancos.Vazio).Cedente_Info.Banco_Logo)
    End Sub

    <Fact>
    Public Sub Lista_Layout_Devolve_Layouts()
        Dim g As New Classe_Gerar_Boletos
        ' First throws if no item is named "v01: Boleto", so a missing layout fails here.
        Dim valor As Object = g.Lista_Layout.First(Function(i) i.Nome = "v01: Boleto").Valor
        Assert.IsType(Of Layouts)(valor)
        Assert.Equal("Boleto_v01", valor.ToString)
    End Sub

    <Fact>
    Public Sub Selecionar_Banco_E_Tipo_Ajusta_Campos()
        Dim g As New Classe_Gerar_Boletos
        g.Banco_Selecionado = Bancos.CAIXA_ECONOMICA_FEDERAL
        ' For Caixa, the first entry has code Nothing, the blank choice, followed by types 82, 8,
        ' 9, 14 and 24.
        Assert.Equal(New Object() {Nothing, 82, 8, 9, 14, 24}, g.Lista_Tipos.Select(Function(i) i.Codigo).ToArray())
        g.Tipo_Selecionado = 82
        Assert.Equal(15, CInt(g.Configuracao.tCedente))
        Assert.Equal(8, CInt(g.Configuracao.tNN))
        g.Banco_Selecionado = Bancos.BANCO_DO_BRASIL
        ' Changing the bank resets the selected type to 0.
        Assert.Equal(0, g.Tipo_Selecionado)
        g.Tipo_Selecionado = 3
        Assert.Equal(17, CInt(g.Configuracao.tNN))
        Assert.Equal(0, CInt(g.Configuracao.tCarteira))
    End Sub

    ' Campos livres montados à mão a partir do layout de cada banco (dígitos refeitos à parte);
    ' Banrisul: dados do exemplo publicado (agência 9999, código 8888888, nosso número 77777777),
    ' NC duplo refeito: módulo 10 dos 23 dígitos, depois módulo 11 (pesos 2 a 7) dos 24.
    <Theory>
    <InlineData(1, 5, "1234", "123456", "", "18", "1234567", "", "1234567890", "0000001234567123456789018")>
    <InlineData(1, 5, "1234", "123456", "", "18", "123456", "", "1234567890", "0000000123456123456789018")>
    <InlineData(21, 1, "", "12345678901", "", "1", "", "", "12345678", "1234567812345678901102162")>
    <InlineData(33, 101, "", "", "1234567", "101", "", "0", "123456789012", "9123456712345678901230101")>
    <InlineData(41, 1, "9999", "", "8888888", "", "", "", "77777777", "2199998888888777777774055")>
    <InlineData(104, 14, "1234", "", "123456", "1", "", "", "123456789012345", "1234560123145647890123450")>
    <InlineData(237, 1, "12345", "12345678", "1234567", "09", "", "", "12345678901", "1234091234567890112345670")>
    <InlineData(341, 3, "0057", "12345", "", "109", "", "", "12345678", "1091234567800057123457000")>
    <InlineData(389, 1, "1234", "", "123456789", "", "", "", "1234567890", "1234123456789061234567890")>
    <InlineData(399, 1, "", "", "1234567", "", "", "", "1234567890123", "1234567123456789012313142")>
    <InlineData(422, 4, "", "", "123456", "4", "", "", "12345678901234567", "7123456123456789012345674")>
    <InlineData(745, 1, "", "", "123456789", "112", "", "", "12345678902", "3112123456789123456789028")>
    <InlineData(748, 11, "012345", "12345", "", "", "", "", "12345", "1124212345001234512345104")>
    <InlineData(756, 101, "4133", "", "1234567", "", "", "", "1234567", "1413301123456712345672001")>
    Public Sub Adicionar_Boleto_Monta_Codigo_E_Linha(ByVal banco As Integer, ByVal tipo As Integer, ByVal agencia As String, ByVal conta As String, ByVal cedente As String,
                                                    ByVal carteira As String, ByVal convenio As String, ByVal modalidade As String, ByVal nosso As String, ByVal livre As String)
        Dim g As New Classe_Gerar_Boletos
        g.Banco_Selecionado = CType(banco, Bancos)
        g.Tipo_Selecionado = tipo
        ' The cedente fields are filled only after Limpar_Cedente, so that call cannot wipe them.
        g.Limpar_Cedente()
        With g.Dados_Cedente
            .Agencia = agencia : .Conta = conta : .Cedente_Codigo = cedente
            .Carteira = carteira : .Convenio = convenio : .Modalidade = modalidade
        End With
        g.Dados_Boleto.Nosso_Numero = nosso
        g.Dados_Boleto.Valor_Documento = 123.45D
        g.Dados_Boleto.Data_Vencimento = New Date(2024, 5, 10)
        g.Dados_Boleto.Data_Documento = New Date(2024, 5, 10)
        g.Adicionar_Boleto()

        Dim b As Classe_Boleto = Assert.Single(g.Lista_Boletos)
        ' Due date 10/05/2024 is 9712 days after 07/10/1997, so the factor is "9712". A value of
        ' 123.45 becomes 12345 cents, padded to 10 digits.
        Conferir(b, banco.ToString("000"), (New Date(2024, 5, 10) - New Date(1997, 10, 7)).Days, "0000012345")
        ' livre is the expected 25-digit free field, positions 19 to 43 of the barcode.
        Assert.Equal(livre, b.Codigo_Barras.Substring(19))
    End Sub

    <Fact>
    Public Sub Inserir_Boleto_Teste_Gera_Cinco_Boletos()
        Dim cultura As CultureInfo = Thread.CurrentThread.CurrentCulture
        ' The test runs under pt-BR, and the Finally restores the thread's previous culture for
        ' the tests that follow.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("pt-BR")
        Try
            Dim g As New Classe_Gerar_Boletos
            g.Inserir_Boleto_Teste()
            Assert.Equal(New String() {"756", "399", "033", "341", "422"}, g.Lista_Boletos.Select(Function(b) CInt(b.Cedente_Info.Banco_Codigo).ToString("000")).ToArray())
            For Each b As Classe_Boleto In g.Lista_Boletos
                ' Vencimento 09/10/2007: 3654 dias depois de 07/10/1997; valor do documento 1,00.
                Conferir(b, CInt(b.Cedente_Info.Banco_Codigo).ToString("000"), 3654, "0000000100")
            Next
        Finally
            Thread.CurrentThread.CurrentCulture = cultura
        End Try
    End Sub

    <Theory>
    <InlineData(1, 6, "", "", "Configuração inválida para esse banco.")>
    <InlineData(1, 1, "18", "12345", "O convênio deve possuir até 4 dígitos.")>
    <InlineData(1, 3, "18", "123456", "A configuração escolhida é apenas para a carteira '16'.")>
    <InlineData(21, 8, "1", "", "Configuração inválida para esse banco.")>
    <InlineData(33, 101, "102", "", "Configuração da conta aceita apenas Carteira 101.")>
    <InlineData(33, 1, "101", "", "Configuração inválida para esse banco.")>
    <InlineData(41, 2, "", "", "Configuração inválida para esse banco.")>
    <InlineData(104, 1, "", "", "Configuração inválida para esse banco.")>
    <InlineData(104, 9, "8", "", "Carteira de cobrança inválida, suporta carteira SICOB '9'.")>
    <InlineData(237, 2, "09", "", "Configuração inválida para esse banco.")>
    <InlineData(341, 4, "109", "", "Configuração inválida para esse banco.")>
    <InlineData(341, 1, "109", "", "Carteira de cobrança inválida, suporta carteiras '107', '122', '142', '143', '196', '198'.")>
    <InlineData(389, 2, "", "", "Configuração inválida para esse banco.")>
    <InlineData(399, 3, "", "", "Configuração inválida para esse banco.")>
    <InlineData(422, 3, "2", "", "Configuração inválida para esse banco.")>
    <InlineData(422, 1, "4", "", "Carteira de cobrança inválida, suporta carteiras '1' emitida pelo banco ou '2' emitida pelo cedente.")>
    <InlineData(745, 2, "", "", "Configuração inválida para esse banco.")>
    <InlineData(748, 14, "", "", "Configuração inválida para esse banco.")>
    <InlineData(756, 104, "", "", "Configuração inválida para esse banco.")>
    <InlineData(341, 0, "", "", "Banco não configurado.")>
    <InlineData(0, 1, "", "", "Banco inválido ou não implementado.")>
    Public Sub Configuracao_Invalida_E_Recusada(ByVal banco As Integer, ByVal tipo As Integer, ByVal carteira As String, ByVal convenio As String, ByVal mensagem As String)
        Dim g As New Classe_Gerar_Boletos
        g.Banco_Selecionado = CType(banco, Bancos)
        g.Tipo_Selecionado = tipo
        g.Limpar_Cedente()
        With g.Dados_Cedente
            .Agencia = "1234" : .Conta = "12345" : .Carteira = carteira : .Convenio = convenio
        End With
        g.Dados_Boleto.Nosso_Numero = "1"
        g.Dados_Boleto.Data_Vencimento = New Date(2024, 5, 10)
        ' ThrowsAny accepts any exception type, so only the message is compared; the empty list
        ' then shows a rejected boleto is never added.
        Assert.Equal(mensagem, Assert.ThrowsAny(Of Exception)(Sub() g.Adicionar_Boleto()).Message)
        Assert.Empty(g.Lista_Boletos)
    End Sub

    ' Exemplos: "01230067896" tem DV 3 (módulo 10 FEBRABAN); dígitos dos bancos 001-9, 237-2,
    ' 341-7, 104-0, 399-9; os demais refeitos à mão com os pesos indicados.
    <Theory>
    <InlineData("10", "01230067896", 0, 3)>
    <InlineData("10", "", 0, -1)>
    <InlineData("Especial", "001", 9, 9)>
    <InlineData("Especial", "237", 9, 2)>
    <InlineData("Especial", "341", 9, 7)>
    <InlineData("Especial", "104", 9, 0)>
    <InlineData("Especial", "399", 9, 9)>
    <InlineData("Especial", "5", 9, 1)>
    <InlineData("Padrao", "6", 9, 1)>
    <InlineData("Padrao", "123", 9, 6)>
    <InlineData("InverteZeroUm", "6", 9, 0)>
    <InlineData("InverteZeroUm", "0", 9, 1)>
    <InlineData("Negativo", "6", 7, -1)>
    <InlineData("Negativo", "4", 7, 3)>
    <InlineData("BaseFixa", "12", 21, 7)>
    <InlineData("BaseFixa", "413300012345671234567", 3197, 2)>
    Public Sub Modulos(ByVal tipo As String, ByVal sequencia As String, ByVal base As Integer, ByVal esperado As Integer)
        Dim r As Integer
        Select Case tipo
            ' Negativo ignores base and BaseFixa takes base as text. Padrao "123" with base 9
            ' weighs 3,2,1 by 2,3,4 to get 16; 16 Mod 11 is 5, and 11 - 5 gives 6.
            Case "10" : r = Modulo10(sequencia)
            Case "Especial" : r = Modulo11Especial(sequencia, base)
            Case "Padrao" : r = Modulo11Padrao(sequencia, base)
            Case "InverteZeroUm" : r = Modulo11InverteZeroUm(sequencia, base)
            Case "Negativo" : r = Modulo11Negativo(sequencia)
            Case "BaseFixa" : r = Modulo11_BaseFixa(sequencia, base.ToString)
        End Select
        Assert.Equal(esperado, r)
    End Sub

    ' Banco do Brasil: resto com pesos 9 a 2 da direita; resto 10 é "X".
    <Theory>
    <InlineData("1", "9")>
    <InlineData("6", "X")>
    <InlineData("12341234567", "1")>
    Public Sub Modulo11_BB(ByVal sequencia As String, ByVal esperado As String)
        ' "1" weighs 1 by 9 and leaves remainder 9, giving "9"; "6" weighs 6 by 9 to get 54, and
        ' 54 Mod 11 is 10, giving "X".
        Assert.Equal(esperado, Modulo11Especial_BB(sequencia, 9))
    End Sub

    <Theory>
    <InlineData(2000, 7, 3, 1000)>
    <InlineData(1997, 10, 8, 1)>
    <InlineData(2025, 2, 21, 9999)>
    <InlineData(1997, 10, 6, -1)>
    <InlineData(2025, 2, 22, -1)>
    Public Sub Fator_De_Vencimento(ByVal ano As Integer, ByVal mes As Integer, ByVal dia As Integer, ByVal esperado As Integer)
        ' The factor counts days from 07/10/1997, so 08/10/1997 is 1 and 03/07/2000 is 1000. The
        ' rows with -1 fall outside the range 1 to 9999 and must throw.
        If esperado < 0 Then
            Assert.Equal("Data de vencimento inválida", Assert.ThrowsAny(Of Exception)(Function() CalcFatVenc(New Date(ano, mes, dia))).Message)
        Else
            Assert.Equal(esperado, CalcFatVenc(New Date(ano, mes, dia)))
        End If
    End Sub

    <Fact>
    Public Sub Soma_E_Formata_Com_Zeros()
        Assert.Equal("1000", Soma("999", "1"))
        ' The "-" is dropped and left zeros pad to 5 digits. A longer input keeps its rightmost 5
        ' digits, and True pads with zeros on the right instead.
        Assert.Equal("00123", Formata_Com_Zeros("1-23", 5))
        Assert.Equal("34567", Formata_Com_Zeros("1234567", 5))
        Assert.Equal("12300", Formata_Com_Zeros("123", 5, True))
    End Sub

End Class
