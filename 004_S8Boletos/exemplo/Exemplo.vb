''' <summary>
''' Exemplo de uso da biblioteca S8Boletos pela Classe_Gerar_Boletos.
'''   sem argumentos: lista os bancos e os tipos de cobrança de cada um;
'''   teste: Inserir_Boleto_Teste e mostra os cinco boletos;
'''   banco tipo campo=valor ...: gera um boleto. Campos: agencia, conta, cedente, carteira,
'''   convenio, modalidade, nosso, valor (ex. 123.45), vencimento (aaaa-mm-dd).
''' </summary>
Module Exemplo

    ''' <summary>
    ''' Returns 0 on success and 1 on any exception, writing only the exception's message to
    ''' standard error. A non-numeric bank, a bad date or an unknown field therefore all end with
    ''' exit code 1.
    ''' </summary>
    Function Main(ByVal Args() As String) As Integer
        Dim Gerar As New Classe_Gerar_Boletos
        Try
            If Args.Length = 0 Then
                For Each Banco As Enum_Combo In Gerar.Lista_Bancos
                    If Banco.Nome = "" Then Continue For
                    Console.WriteLine(Banco.Nome)
                    ' The bank is selected before Lista_Tipos is read, because the types listed
                    ' follow the selected bank. Types with an empty name are skipped.
                    Gerar.Banco_Selecionado = CType(Banco.Valor, Bancos)
                    For Each Tipo As Enum_Combo In Gerar.Lista_Tipos
                        If Tipo.Nome <> "" Then Console.WriteLine("    " & Tipo.Codigo & " = " & Tipo.Nome)
                    Next
                Next
            ElseIf Args(0) = "teste" Then
                Gerar.Inserir_Boleto_Teste()
                For Each Boleto As Classe_Boleto In Gerar.Lista_Boletos
                    Mostrar(Boleto)
                Next
            Else
                If Args.Length < 2 Then Throw New ArgumentException("Informe o banco e o tipo de cobrança.")
                Gerar.Banco_Selecionado = CType(CInt(Args(0)), Bancos)
                Gerar.Tipo_Selecionado = CInt(Args(1))
                Gerar.Dados_Cedente.Banco_Codigo = Gerar.Banco_Selecionado
                Gerar.Dados_Sacado.Sacado = "Sacado Exemplo"
                For Each Campo As String In Args.Skip(2)
                    ' For "valor=123.45", IndexOf gives 5, so the key is "valor" and Valor is
                    ' "123.45". Without "=", IndexOf is -1, Valor is the whole text and Math.Max
                    ' keeps the key length at 0. The key is then "", which falls into Case Else.
                    Dim Valor As String = Campo.Substring(Campo.IndexOf("=") + 1)
                    Select Case Campo.Substring(0, Math.Max(Campo.IndexOf("="), 0))
                        Case "agencia" : Gerar.Dados_Cedente.Agencia = Valor
                        Case "conta" : Gerar.Dados_Cedente.Conta = Valor
                        Case "cedente" : Gerar.Dados_Cedente.Cedente_Codigo = Valor
                        Case "carteira" : Gerar.Dados_Cedente.Carteira = Valor
                        Case "convenio" : Gerar.Dados_Cedente.Convenio = Valor
                        Case "modalidade" : Gerar.Dados_Cedente.Modalidade = Valor
                        Case "nosso" : Gerar.Dados_Boleto.Nosso_Numero = Valor
                        ' InvariantCulture makes "." the decimal separator whatever the machine's
                        ' culture.
                        Case "valor" : Gerar.Dados_Boleto.Valor_Documento = Decimal.Parse(Valor, CultureInfo.InvariantCulture)
                        Case "vencimento" : Gerar.Dados_Boleto.Data_Vencimento = Date.ParseExact(Valor, "yyyy-MM-dd", CultureInfo.InvariantCulture)
                        Case Else : Throw New ArgumentException("Campo desconhecido: " & Campo)
                    End Select
                Next
                Gerar.Adicionar_Boleto()
                ' Gerar is new and only one boleto was added, so it sits at index 0.
                Mostrar(Gerar.Lista_Boletos(0))
            End If
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
        Return 0
    End Function

    Sub Mostrar(ByVal Boleto As Classe_Boleto)
        Console.WriteLine("Banco:            " & Boleto.Cedente_Info.Banco_Codigo_Digito & " " & Boleto.Cedente_Info.Banco_Codigo.ToString)
        Console.WriteLine("Código de barras: " & Boleto.Codigo_Barras)
        Console.WriteLine("Linha digitável:  " & Boleto.Linha_Digitavel)
        Console.WriteLine("Nosso número:     " & Boleto.Boleto_Info.Nosso_Numero)
        ' Banco_Logo is Nothing when no logo matches the bank, as happens for Bancos.Vazio.
        Console.WriteLine("Logo do banco:    " & If(Boleto.Cedente_Info.Banco_Logo Is Nothing, "não encontrado", "encontrado"))
        Console.WriteLine()
    End Sub

End Module
