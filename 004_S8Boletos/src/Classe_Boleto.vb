''' <summary>
''' Classe Principal que possui as informações do Cedente, Sacado e do próprio Boleto
''' </summary>
''' <remarks></remarks>
Public NotInheritable Class Classe_Boleto
    Implements System.ComponentModel.INotifyPropertyChanged

    ''' <summary>
    ''' Holds the Cedente_Info, Sacado_Info and Boleto_Info objects. The constructors never leave
    ''' them Nothing. onMontaCampoLivre writes back into the Cedente and Boleto objects: it sets
    ''' Nosso_Numero, Carteira_Exibicao, Agencia_Conta and, for one bank, Numero_Documento. Callers
    ''' that hold the same instances will see those rewritten values.
    ''' </summary>
    Private _Cedente_Info As Classe_Boleto_Info_Cedente
    Public ReadOnly Property Cedente_Info() As Classe_Boleto_Info_Cedente
        Get
            Return _Cedente_Info
        End Get
    End Property

    Private _Sacado_Info As Classe_Boleto_Info_Sacado
    Public ReadOnly Property Sacado_Info() As Classe_Boleto_Info_Sacado
        Get
            Return _Sacado_Info
        End Get
    End Property

    Private _Boleto_Info As Classe_Boleto_Info_Boleto
    Public ReadOnly Property Boleto_Info() As Classe_Boleto_Info_Boleto
        Get
            Return _Boleto_Info
        End Get
    End Property

    ''' <summary>
    ''' Stays Nothing until Calcular_Codigo_de_Barras succeeds at least as far as the 44-digit
    ''' assembly. Nothing else in the class writes it.
    ''' </summary>
    Private _Codigo_Barras As String
    Public ReadOnly Property Codigo_Barras() As String
        Get
            Return _Codigo_Barras
        End Get
    End Property

    ''' <summary>
    ''' Set only at the end of Calcular_Codigo_de_Barras, after the barcode has passed its 44-digit
    ''' length check.
    ''' </summary>
    Private _Linha_Digitavel As String
    Public ReadOnly Property Linha_Digitavel() As String
        Get
            Return _Linha_Digitavel
        End Get
    End Property

    ''' <summary>
    ''' Written only by Informar_Asbace, and only the BANESTES branch of onMontaCampoLivre calls it.
    ''' A key stored by an earlier calculation therefore stays in place when the same object is
    ''' later calculated for another bank.
    ''' </summary>
    Private _Chave_Asbace As String
    Public ReadOnly Property Chave_Asbace() As String
        Get
            ' VB's string equality treats Nothing as equal to "", so an object that never went
            ' through the BANESTES branch also returns an empty string here, not the prefixed
            ' label.
            If _Chave_Asbace = "" Then
                Return ""
            Else
                Return "Chave ASBACE: " & _Chave_Asbace
            End If
        End Get
    End Property

    ''' <summary>
    ''' Any of the three arguments may be Nothing; each missing one is replaced by a fresh default
    ''' instance, so the read-only properties never return Nothing.
    ''' </summary>
    Public Sub New(ByVal Cedente_Info As Classe_Boleto_Info_Cedente, ByVal Sacado_Info As Classe_Boleto_Info_Sacado, ByVal Boleto_Info As Classe_Boleto_Info_Boleto)
        Me._Cedente_Info = Cedente_Info
        Me._Sacado_Info = Sacado_Info
        Me._Boleto_Info = Boleto_Info

        If Me._Cedente_Info Is Nothing Then Me._Cedente_Info = New Classe_Boleto_Info_Cedente
        If Me._Sacado_Info Is Nothing Then Me._Sacado_Info = New Classe_Boleto_Info_Sacado
        If Me._Boleto_Info Is Nothing Then Me._Boleto_Info = New Classe_Boleto_Info_Boleto
    End Sub

    ''' <summary>
    ''' Delegates to the three-argument constructor with new empty info objects and then records the
    ''' bank on the cedente. Banco_Tipo is left at whatever the new cedente object holds, and
    ''' onMontaCampoLivre rejects a value of zero or less.
    ''' </summary>
    Public Sub New(ByVal Banco As Bancos)
        Me.New(New Classe_Boleto_Info_Cedente, New Classe_Boleto_Info_Sacado, New Classe_Boleto_Info_Boleto)
        Me._Cedente_Info.Banco_Codigo = Banco
    End Sub

    ''' <summary>
    ''' Only builds a Classe_Boleto_Campos_Config for the given bank; it needs no Classe_Boleto
    ''' instance and touches no state.
    ''' </summary>
    Public Shared Function Retornar_Configuracao_Campos(ByVal Banco As Bancos) As Classe_Boleto_Campos_Config
        Dim s As New Classe_Boleto_Campos_Config(Banco)
        Return s
    End Function

    ''' <summary>
    ''' Calcula o Código de Barras e Linha Digitavel de acordo com as informações cadastradas
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Calcular_Codigo_de_Barras()
        ' The campo livre is built first because the barcode's check digit covers it. It must come
        ' back as exactly 25 numeric characters after trimming, and each of the three checks below
        ' throws with a message describing which rule failed.
        Dim strRetorno As String = Me.onMontaCampoLivre ' Variável de retorno com o código de barras
        If strRetorno Is Nothing Then Throw New Exception("O Campo Livre precisa retornar 25 posições numéricas. Atualmente retornou nulo.")

        strRetorno = strRetorno.Trim
        If IsNumeric(strRetorno) = False Then Throw New Exception("O Campo Livre precisa retornar 25 posições numéricas. Atualmente retornou caracteres não numéricos.")
        If strRetorno.Length <> 25 Then Throw New Exception("O Campo Livre precisa retornar 25 posições numéricas. Atualmente retornou " & strRetorno.Length & " posições.")

        ' Cria variáveis de retorno
        Dim strLD1 As String 'Variável que contém o primeiro bloco de números da linha digitável
        Dim strLD2 As String 'Variável que contém o segundo bloco de números da linha digitável
        Dim strLD3 As String 'Variável que contém o terceiro bloco de números da linha digitável
        Dim strLD4 As String 'Variável que contém o quarto bloco de números da linha digitável (módulo 11)
        Dim strLD5 As String 'Variável que contém o quinto bloco de números da linha digitável
        Dim strDAC As String 'Variável que armazena o DAC1 que é do Código de Barras
        Dim decValor As Decimal 'Variável Decimal que conterá o valor do documento

        ' Cria Variáveis de apoio
        Dim strNome As String 'Variável de Apoio Geral
        Dim intNome As Integer 'Variável de Apoio Geral Integer
        Dim intBanco As Integer 'Variável de Apoio que contém o código de 3 dígitos do banco sem DAC
        Dim intMoeda As Integer 'Variável de apoio que contém o código de moeda do documento

        Dim intFatorVencimento As Integer 'Variável de apoio que contém o fator de vencimento do documento
        Dim strFatorVencimento As String 'Variável de apoio que contém o fator de vencimento formatado com 4 dígitos
        Dim strCampoValor As String 'Variável de apoio que contém o valor formatado com 10 dígitos
        Dim strCampoLivre As String 'Variável de apoio que contém o campo livre formatado com 25 dígitos
        ' strNome collects the fixed part of the barcode in order: bank code (width 3), currency
        ' (width 1), due-date factor (width 4) and value (width 10). With those widths it is 18
        ' characters long before the campo livre is appended.
        intBanco = CInt(Cedente_Info.Banco_Codigo)
        strNome = Formata_Com_Zeros(intBanco.ToString, 3, False) ' Atribui à variável de apoio o código do banco com 3 dígitos
        intMoeda = CInt(Boleto_Info.Moeda)
        strNome &= Formata_Com_Zeros(intMoeda.ToString, 1, False) ' Atribui à variável de apoio o código da moeda com 1 dígito
        intFatorVencimento = CalcFatVenc(Boleto_Info.Data_Vencimento) ' Calcula Fator de Vencimento do documento e armazena na variável inteira
        strFatorVencimento = Formata_Com_Zeros(intFatorVencimento.ToString, 4, False) ' Armazena na variável de apoio strfator o Fator de Vencimento formatado com 4 dígitos
        strNome &= strFatorVencimento ' Atribui à variável de apoio o Fator de Vencimento com 4 dígitos

        ' Multiplies by 100 and drops any fraction, so a value of 123.456 becomes 12345 (cents
        ' beyond two places are cut, not rounded) before being written at width 10.
        decValor = System.Math.Truncate(Boleto_Info.Valor_Documento * 100) ' Remove a vírgula do Valor do Documento e armazena em uma variável Decimal
        strCampoValor = Formata_Com_Zeros(decValor.ToString, 10, False) ' Formata a variável strCampoValor com 10 dígitos
        strNome &= strCampoValor ' Concatena a variável de apoio com o valor
        strCampoLivre = strRetorno ' Armazena o campo livre na variável strCampoLivre
        ' The mod-11 check digit is taken over the 43 digits of strNome plus the campo livre, in
        ' that order, before the digit itself is inserted.
        intNome = Modulo11Padrao(strNome & strCampoLivre, 9) ' Calcula o DAC do Código de Barras

        strDAC = intNome.ToString ' Armazena o DAC do Código de Barras

        ' Inserts the check digit after the first four characters (bank and currency), giving 4 +
        ' 1 + 14 + 25 = 44 positions. The check digit therefore sits at index 4 and the due-date
        ' factor plus value occupy indexes 5 to 18.
        _Codigo_Barras = strNome.Substring(0, 4) & strDAC & strNome.Substring(4, 14) & strCampoLivre ' Este é o Código de Barras
        ' The change notification is raised before the length check below. A listener can
        ' therefore see a barcode of the wrong length just before the exception is thrown.
        Envia_Propriedade_Alterada("Codigo_Barras")

        If _Codigo_Barras.Length <> 44 Then Throw New Exception("O Código de Barras deve ter 44 números! O valor informado '" & _Codigo_Barras & "' tem " & _Codigo_Barras.Length.ToString & " números.")

        ' Monta Linha Digitável
        strLD1 = _Codigo_Barras.Substring(0, 4) & _Codigo_Barras.Substring(19, 5) ' Primeira parte da Linha Digitável (Bloco 1 da Linha Digitável)
        ' strLD1 holds nine digits: barcode indexes 0–3 (bank and currency) and 19–23 (the first
        ' five campo livre digits). The appended mod-10 digit makes ten, which are then split 5 +
        ' 5 with a dot.
        strLD1 &= Modulo10(strLD1) ' Dígito verificador (Bloco 1 da Linha Digitável)
        strLD1 = strLD1.Substring(0, 5) & "." & strLD1.Substring(5, 5) ' Padroniza a primeira parte da linha digitável (Bloco 1 da Linha Digitável)
        ' Blocks 2 and 3 take campo livre positions 24–33 and 34–43. Each gains a mod-10 digit,
        ' making 11 characters, and is split 5 + 6 with a dot.
        strLD2 = _Codigo_Barras.Substring(24, 10)  ' Montando campo 2 (Bloco 2)
        strLD2 &= Modulo10(strLD2) ' Dígito verificador do Campo 2 (Bloco 2)
        strLD2 = strLD2.Substring(0, 5) & "." & strLD2.Substring(5, 6) ' Padroniza
        strLD3 = _Codigo_Barras.Substring(34, 10) ' Montando a 3ª Parte (Bloco 3)
        strLD3 &= Modulo10(strLD3) ' Dígito verificador do Campo 3 (Bloco 3)
        strLD3 = strLD3.Substring(0, 5) & "." & strLD3.Substring(5, 6) ' Padroniza o 3º campo (Bloco 3)
        ' Block 4 is the single barcode check digit at index 4, shown on its own without any extra
        ' verification digit.
        strLD4 = _Codigo_Barras.Substring(4, 1) ' Nosso campo 4 (Bloco 4)
        ' Block 5 is the 14 digits at indexes 5–18, that is the due-date factor followed by the
        ' value field.
        strLD5 = _Codigo_Barras.Substring(5, 14)
        ' The five blocks are joined with single spaces; blocks 1–3 already carry their internal
        ' dots.
        _Linha_Digitavel = strLD1 & " " & strLD2 & " " & strLD3 & " " & strLD4 & " " & strLD5 ' Atribui à variável de retorno a Linha Digitável
        Envia_Propriedade_Alterada("Linha_Digitavel")

    End Sub

    ''' <summary>
    ''' Stores the key and notifies listeners of Chave_Asbace. The getter adds the "Chave ASBACE: "
    ''' prefix on read, so the raw digits are what is stored here.
    ''' </summary>
    Private Sub Informar_Asbace(ByVal Codigo As String)
        _Chave_Asbace = Codigo
        Envia_Propriedade_Alterada("Chave_Asbace")
    End Sub

    ''' <summary>
    ''' Função que Retorna o Campo Livre Formatado de Acordo com o Tipo de Banco, Conta, Carteira...
    ''' </summary>
    ''' <remarks></remarks>
    Public Function onMontaCampoLivre() As String

        ' Builds the 25-position campo livre for the bank in Cedente_Info.Banco_Codigo, with
        ' Banco_Tipo choosing the layout within that bank. Each branch pads the inputs with
        ' Formata_Com_Zeros and computes that bank's check digits. As side effects it rewrites
        ' display fields on the cedente and boleto objects. Calcular_Codigo_de_Barras relies on
        ' the result being 25 numeric characters. Because Nosso_Numero is overwritten with its
        ' formatted form, a second call starts from that rewritten value.
        Dim strAux As String 'variável de apoio que ajuda a montar o campo livre
        Dim strChave As String 'variável de apoio
        Dim strDV As String 'Variável que armazena o Dígito Verificado
        Dim strDV1 As String 'Variável que armazena o Dígito Verificador 1
        Dim strDV2 As String 'Variável que armazena o Dígito Verificador 2
        Dim intDV1 As Integer 'Variável de apoio que armazena o primeiro Dígito Verificador
        Dim intNome As Integer 'Variável de apoio geral
        Dim strNome1 As String 'Variável de apoio geral
        Dim strNome2 As String 'Variável de apoio geral
        Dim strNome3 As String 'Variável de apoio geral
        Dim intEspecieSantander As UInt16 'Variável que representa o tipo de moeda utilizada no documento

        Dim dtmDate1 As Date 'Variável de apoio que pega a data
        Dim dtmDate2 As Date 'Variável de apoio que pega a data
        Dim intFator As Integer 'Variável de apoio que pega o fator
        Dim intJulianDate As Integer 'Variável Juliana data
        Dim strOc As String 'Variável que ajuda a montar o campo livre
        Dim tsTimeSpan As TimeSpan

        'Variáveis do Banco Sicred
        Dim intByte As Integer 'Variável que verifica os Bytes
        Dim strOSBC As String 'Variável de apoio que pega a Variável Agência, Beneficiário e Conta

        'Variáveis do Banco Bradesco
        Dim strCampoLivreBradesco As String 'Variável de apoio que pega o Campo Livre Bradesco
        Dim strCodigoCarteira As String 'Variável de apoio que pega o Código da Carteira

        'Variáveis do Itaú
        Dim encontrouItau As Boolean 'Variável que indica se a carteira do Itaú foi encontrada
        Dim strCarteiraItau1 As String 'Variável de apoio que encontra a carteira 1 do Itaú
        Dim strCarteiraItau2 As String 'Variável de apoio que retorna a carteira 2 do Itaú
        Dim strNomeCarteira2 As String 'Variável de apoio que envia o nome do segundo tipo de carteira


        ''''''''''''''''''
        strChave = Cedente_Info.Agencia
        ' The cedente code is preferred. When it is empty or Nothing, the account number is used
        ' instead, so every branch below treats strDV as "the code or account".
        strDV = Cedente_Info.Cedente_Codigo
        If strDV = "" Then strDV = Cedente_Info.Conta
        strCodigoCarteira = Cedente_Info.Carteira
        Dim strModalidade2 As String = Cedente_Info.Modalidade
        Dim strConvenio As String = Cedente_Info.Convenio
        ' Local copies are used because several branches pad or prefix these values before writing
        ' a differently formatted version back into Boleto_Info.
        Dim strNossoNumero As String = Boleto_Info.Nosso_Numero

        ' Agency at width 6 followed by the first five characters of Conta. Only the SICREDI
        ' branch uses this value, as part of the input to its nosso número check digit.
        strOSBC = Formata_Com_Zeros(Cedente_Info.Agencia, 6, False) & Left(Cedente_Info.Conta, 5)
        strOc = ""
        strDV2 = ""

        ' This check runs before the bank switch, so every branch can assume Banco_Tipo is
        ' positive. Most branches then narrow it to their own accepted values.
        If Cedente_Info.Banco_Tipo <= 0 Then Throw New Exception("Banco não configurado.")


        ' Every branch that does not throw leaves its campo livre in strAux, which is returned at
        ' the end. Itaú is the exception: it returns directly from inside its branch.
        Select Case Cedente_Info.Banco_Codigo
            Case Bancos.BANCO_DO_BRASIL
                ' Banco do Brasil pads the agency to 4 positions, the code or account to 8 and the
                ' wallet to 2. These widths are shared by types 1, 2 and 5; types 3 and 4 use only
                ' the wallet.
                strChave = Formata_Com_Zeros(strChave, 4, False)
                strDV = Formata_Com_Zeros(strDV, 8, False)
                strCodigoCarteira = Formata_Com_Zeros(strCodigoCarteira, 2, False)
                Cedente_Info.Carteira_Exibicao = strCodigoCarteira

                ' Type 1 prefixes the 4-position convênio to the 7-position nosso número, giving
                ' 11. Adding agency (4), code (8) and wallet (2) makes 11 + 4 + 8 + 2 = 25.
                If Cedente_Info.Banco_Tipo = 1 Then
                    If strConvenio.Length > 4 Then Throw New Exception("O convênio deve possuir até 4 dígitos.")
                    If strNossoNumero.Length > 7 Then Throw New Exception("O nosso número deve possuir até 7 dígitos.")

                    strConvenio = Formata_Com_Zeros(strConvenio, 4, False)
                    strNossoNumero = strConvenio & Formata_Com_Zeros(strNossoNumero, 7, False)

                    ' The displayed nosso número is the 11-digit value, a dash, and its
                    ' Modulo11Especial_BB check digit. The campo livre uses the value without that
                    ' digit.
                    Boleto_Info.Nosso_Numero = strNossoNumero & "-" & Modulo11Especial_BB(strNossoNumero, 9)

                    strAux = strNossoNumero & strChave & strDV & strCodigoCarteira
                ElseIf Cedente_Info.Banco_Tipo < 5 Then
                    If strConvenio.Length < 5 Or strConvenio.Length > 6 Then Throw New Exception("O convênio deve possuir 5 ou 6 dígitos.")

                    strConvenio = Formata_Com_Zeros(strConvenio, 6, False)

                    If Cedente_Info.Banco_Tipo = 2 Then
                        If strNossoNumero.Length > 5 Then Throw New Exception("O nosso número deve possuir até 5 dígitos.")

                        ' Type 2 builds 6 convênio + 5 nosso número = 11 positions. It then uses
                        ' the same 11 + 4 + 8 + 2 layout as type 1.
                        strNossoNumero = strConvenio & Formata_Com_Zeros(strNossoNumero, 5, False)

                        strAux = strNossoNumero & strChave & strDV & strCodigoCarteira

                        Boleto_Info.Nosso_Numero = strNossoNumero & "-" & Modulo11Especial_BB(strNossoNumero, 9)
                    Else
                        ' Types 3 and 4 differ only in the wallet they accept ("16" or "18",
                        ' compared after padding to 2). Both use a 17-position nosso número.
                        If strNossoNumero.Length > 17 Then Throw New Exception("O nosso número deve possuir até 17 dígitos.")
                        If (Cedente_Info.Banco_Tipo = 3 And Not (strCodigoCarteira = "16")) Then Throw New Exception("A configuração escolhida é apenas para a carteira '16'.")
                        If (Cedente_Info.Banco_Tipo = 4 And Not (strCodigoCarteira = "18")) Then Throw New Exception("A configuração escolhida é apenas para a carteira '18'.")

                        If strModalidade2.Length > 2 Then Throw New Exception("A modalidade deve possuir até 2 dígitos, modalidade usual '21'.")

                        strModalidade2 = Formata_Com_Zeros(strModalidade2, 2, False)
                        strNossoNumero = Formata_Com_Zeros(strNossoNumero, 17, False)

                        ' The campo livre is convênio (6) + nosso número (17) + modalidade (2) =
                        ' 25. Agency and account are not part of it, and Boleto_Info.Nosso_Numero
                        ' is left as given.
                        strAux = strConvenio & strNossoNumero & strModalidade2

                        ' For example, wallet "18" with modalidade "21" is displayed as "18/021".
                        Cedente_Info.Carteira_Exibicao = strCodigoCarteira & "/0" & strModalidade2

                    End If

                Else
                    ' Type 5 pads the convênio to 7 and the nosso número to 10. The displayed
                    ' nosso número is the two joined with no check digit.
                    If Cedente_Info.Banco_Tipo = 5 Then
                        If strConvenio.Length > 7 Then Throw New Exception("O convênio deve possuir até 7 dígitos.")
                        If strNossoNumero.Length > 10 Then Throw New Exception("O nosso número deve possuir até 10 dígitos.")

                        strConvenio = Formata_Com_Zeros(strConvenio, 7, False)
                        strNossoNumero = Formata_Com_Zeros(strNossoNumero, 10, False)

                        Boleto_Info.Nosso_Numero = strConvenio & strNossoNumero

                        '000000nnnnnnnnnnccceee
                        strAux = "000000" & strConvenio & strNossoNumero & strCodigoCarteira
                    Else
                        Throw New Exception("Configuração inválida para esse banco.")
                    End If

                End If

            Case Bancos.BANESTES

                ' BANESTES pads the nosso número to 8 and the code or account to 11. Types above 7
                ' are rejected, so Banco_Tipo here is a single digit from 1 to 7.
                strNossoNumero = Formata_Com_Zeros(strNossoNumero, 8, False)
                strDV = Formata_Com_Zeros(strDV, 11, False)
                strCodigoCarteira = Formata_Com_Zeros(strCodigoCarteira, 2, False)

                If Cedente_Info.Banco_Tipo > 7 Then Throw New Exception("Configuração inválida para esse banco.")
                If IsNumeric(strCodigoCarteira) = False Then Throw New Exception("Carteira de cobrança inválida, suporta apenas carteiras numéricas até dois dígitos.")

                ' 8 + 11 + one digit from Val(Banco_Tipo) + "021" = 23 positions. The two check
                ' digits appended below bring it to 25.
                strAux = strNossoNumero & strDV & Val(Cedente_Info.Banco_Tipo) & "021"
                intNome = Modulo10(strAux)
                intDV1 = Modulo11Negativo(strAux & intNome.ToString)
                ' Modulo11Negativo returning -1 means the mod-10 digit is bumped by one, wrapping
                ' 9 to 0, and the mod-11 digit is recomputed over the adjusted 24 digits. The
                ' recomputation is not checked a second time.
                If intDV1 = -1 Then
                    intNome += 1
                    If intNome = 10 Then intNome = 0
                    intDV1 = Modulo11Negativo(strAux & intNome.ToString)
                End If
                strAux &= intNome.ToString & intDV1.ToString
                ' The nosso número gets its own two digits: a Modulo11Especial digit over the 8
                ' digits, then another over those 8 plus the first digit. It is displayed as
                ' nnnnnnnn-dd.
                intNome = Modulo11Especial(strNossoNumero, 9)
                intDV1 = Modulo11Especial(strNossoNumero & intNome.ToString, 10)
                Boleto_Info.Nosso_Numero = strNossoNumero & "-" & intNome.ToString & intDV1.ToString

                ' The same 25-digit string is both the returned campo livre and the ASBACE key
                ' exposed through Chave_Asbace.
                Informar_Asbace(strAux)


            Case Bancos.SANTANDER_BANESPA

                ' Santander pads the code or account to 7 and the nosso número to 12. Only types
                ' 101, 102 and 201 are accepted, and each must match the same raw wallet text.
                strDV = Formata_Com_Zeros(strDV, 7, False)
                strNossoNumero = Formata_Com_Zeros(strNossoNumero, 12, False)

                If Cedente_Info.Banco_Tipo = 101 Or Cedente_Info.Banco_Tipo = 102 Or Cedente_Info.Banco_Tipo = 201 Then
                    If Cedente_Info.Banco_Tipo = 101 Then
                        If Not (strCodigoCarteira = "101") Then Throw New Exception("Configuração da conta aceita apenas Carteira 101.")
                    End If

                    If Cedente_Info.Banco_Tipo = 102 Then
                        If Not (strCodigoCarteira = "102") Then Throw New Exception("Configuração da conta aceita apenas Carteira 102.")
                    End If

                    If Cedente_Info.Banco_Tipo = 201 Then
                        If Not (strCodigoCarteira = "201") Then Throw New Exception("Configuração da conta aceita apenas Carteira 201.")
                    End If

                    ' The Modulo11Especial digit is appended, making the nosso número 13
                    ' positions. That 13-position value is also what is displayed.
                    intNome = Modulo11Especial(strNossoNumero, 9)
                    strDV2 = intNome.ToString

                    strNossoNumero &= strDV2

                    strModalidade2 = Formata_Com_Zeros(strModalidade2, 1, False)
                    strCodigoCarteira = Formata_Com_Zeros(strCodigoCarteira, 3, False)

                    ' "9" + code (7) + nosso número with digit (13) + modalidade (1) + wallet (3)
                    ' = 25.
                    strAux = "9" & strDV & strNossoNumero & strModalidade2 & strCodigoCarteira

                    Boleto_Info.Nosso_Numero = strNossoNumero

                    ' Uses the agency as entered, without padding, and the code padded to 7.
                    Cedente_Info.Agencia_Conta = strChave & "/" & strDV

                    If Cedente_Info.Banco_Tipo = 102 Then
                        Cedente_Info.Carteira_Exibicao = "CSR"
                    ElseIf Cedente_Info.Banco_Tipo = 101 Then
                        Cedente_Info.Carteira_Exibicao = "ECR"
                    ElseIf Cedente_Info.Banco_Tipo = 201 Then
                        Cedente_Info.Carteira_Exibicao = "RCR"
                    Else
                        Cedente_Info.Carteira_Exibicao = Cedente_Info.Carteira
                    End If

                Else
                    Throw New Exception("Configuração inválida para esse banco.")
                End If

            Case Bancos.BARINSUL

                ' BARINSUL accepts only type 1, since zero and below were already rejected. It
                ' pads the agency to 4, the code to 7 and the nosso número to 8.
                If Cedente_Info.Banco_Tipo > 1 Then Throw New Exception("Configuração inválida para esse banco.")

                strChave = Formata_Com_Zeros(strChave, 4, False)
                strDV = Formata_Com_Zeros(strDV, 7, False)
                strNossoNumero = Formata_Com_Zeros(strNossoNumero, 8, False)
                intEspecieSantander = 2


                ' 1 + 1 + 4 + 7 + 8 + 2 = 23 positions. The mod-10 digit and the mod-11 digit
                ' appended next bring the total to 25.
                strAux = intEspecieSantander.ToString & "1" & strChave & strDV & strNossoNumero & "40"

                intNome = Modulo10(strAux)

                ' The mod 11 digit is taken over the 23 digits followed by the mod 10 digit just
                ' computed, as for the nosso número below.
                strDV1 = intNome.ToString & Modulo11Padrao(strAux & intNome.ToString, 7).ToString

                strAux &= strDV1

                ' The displayed nosso número carries the same two-digit scheme: a mod-10 digit,
                ' then a mod-11 digit over the 8 digits plus that mod-10 digit.
                strNome1 = Modulo10(strNossoNumero).ToString
                strNome1 &= Modulo11Padrao(strNossoNumero & strNome1, 7)

                Boleto_Info.Nosso_Numero = strNossoNumero & "-" & strNome1

            Case Bancos.CAIXA_ECONOMICA_FEDERAL

                ' CAIXA accepts types 8, 9, 82, 14 and 24 only. The wallet is padded to 2 before
                ' the type-specific comparisons below.
                If Not (Cedente_Info.Banco_Tipo = 8) And Not (Cedente_Info.Banco_Tipo = 9) And Not (Cedente_Info.Banco_Tipo = 82) _
                    And Not (Cedente_Info.Banco_Tipo = 14) And Not (Cedente_Info.Banco_Tipo = 24) Then Throw New Exception("Configuração inválida para esse banco.")

                strCodigoCarteira = Formata_Com_Zeros(strCodigoCarteira, 2, False)

                If Cedente_Info.Banco_Tipo = 82 Or Cedente_Info.Banco_Tipo = 9 Then
                    'SICOB
                    strDV = Formata_Com_Zeros(strDV, 15, False)

                    If Cedente_Info.Banco_Tipo = 9 Then
                        If Not (strCodigoCarteira = "09") Then Throw New Exception("Carteira de cobrança inválida, suporta carteira SICOB '9'.")
                        Cedente_Info.Carteira_Exibicao = "RG"
                        ' Type 9 builds "9" + 9 positions and type 82 builds "82" + 8. Both give a
                        ' 10-position nosso número, which joined with the 15-position code makes
                        ' the 25-position campo livre.
                        strNossoNumero = "9" & Formata_Com_Zeros(strNossoNumero, 9, False)
                    Else
                        If Not (strCodigoCarteira = "82") Then Throw New Exception("Carteira de cobrança inválida, suporta carteira SICOB '82'.")
                        Cedente_Info.Carteira_Exibicao = "SR"
                        strNossoNumero = "82" & Formata_Com_Zeros(strNossoNumero, 8, False)
                    End If

                    Boleto_Info.Nosso_Numero = strNossoNumero & "-" & Modulo11Especial(strNossoNumero, 9).ToString

                    strAux = strNossoNumero & strDV
                    ' After the campo livre is built, the code gains its Modulo11Padrao digit and
                    ' becomes 16 positions. It is then shown as 4.3.8-1, e.g. 0123.456.78901234-5.
                    strDV &= Modulo11Padrao(strDV, 9).ToString

                    Cedente_Info.Agencia_Conta = strDV.Substring(0, 4) & "." & strDV.Substring(4, 3) & "." & strDV.Substring(7, 8) & "-" & strDV.Substring(15, 1)

                ElseIf Cedente_Info.Banco_Tipo = 8 Then
                    If Not (strCodigoCarteira = "08") Then Throw New Exception("Carteira de cobrança inválida, suporta carteira SICOB '8'.")

                    strDV = Formata_Com_Zeros(strDV, 5, False)
                    strChave = Formata_Com_Zeros(strChave, 4, False)
                    strNossoNumero = Formata_Com_Zeros(strNossoNumero, 14, False)

                    ' Type 8 joins code (5) + agency (4) + "87" + nosso número (14) = 25. The
                    ' displayed nosso número then prefixes "8" to the 14 digits.
                    strAux = strDV & strChave & "87" & strNossoNumero

                    strNossoNumero = "8" & strNossoNumero

                    Boleto_Info.Nosso_Numero = strNossoNumero & "-" & Modulo11Especial(strNossoNumero, 9).ToString

                    Cedente_Info.Carteira_Exibicao = "SR"
                    strNome1 = strChave & ".870.000" & strDV
                    strNome2 = strNome1.Replace(".", "")
                    ' The dots are stripped before the check digit is computed, so the digit
                    ' covers 4 + 3 + 3 + 5 = 15 digits, while the display keeps the dotted form.
                    Cedente_Info.Agencia_Conta = strNome1 & "-" & Modulo11Padrao(strNome2, 9)

                ElseIf Cedente_Info.Banco_Tipo = 14 Or Cedente_Info.Banco_Tipo = 24 Then
                    'SIGCB
                    strCodigoCarteira = Formata_Com_Zeros(strCodigoCarteira, 1, False)

                    If Cedente_Info.Banco_Tipo = 14 Then
                        If Not (strCodigoCarteira = "1") Then Throw New Exception("Carteira de cobrança inválida, suporta carteira SIGCB Registrada '1'.")
                        Cedente_Info.Carteira_Exibicao = "RG"
                    Else
                        If Not (strCodigoCarteira = "2") Then Throw New Exception("Carteira de cobrança inválida, suporta carteira SIGCB Sem Registro '2'.")
                        Cedente_Info.Carteira_Exibicao = "SR"
                    End If

                    ' The SIGCB nosso número is the 1-position wallet, the literal "4" and 15
                    ' padded digits, 17 positions in all. Types 14 and 24 require wallet "1" and
                    ' "2" respectively.
                    strNossoNumero = strCodigoCarteira & "4" & Formata_Com_Zeros(strNossoNumero, 15, False)
                    strDV = Formata_Com_Zeros(strDV, 6, False)
                    strChave = Formata_Com_Zeros(strChave, 4, True)

                    ' Substring(0, 2) and Substring(2) together rebuild the whole string, so the
                    ' display is simply the 17 digits, a dash and their Modulo11Especial digit.
                    Boleto_Info.Nosso_Numero = strNossoNumero.Substring(0, 2) & strNossoNumero.Substring(2) & "-" & Modulo11Especial(strNossoNumero, 9).ToString

                    ' The 17-position nosso número is spread out around its leading characters:
                    ' code (6) + its digit (1), then positions 2–4, position 0, positions 5–7,
                    ' position 1 and positions 8–16. This totals 24, and the final
                    ' Modulo11Especial digit over those 24 makes 25.
                    strAux = strDV & Modulo11Especial(strDV, 9) & strNossoNumero.Substring(2, 3) & strNossoNumero.Substring(0, 1) & strNossoNumero.Substring(5, 3) & strNossoNumero.Substring(1, 1) & strNossoNumero.Substring(8, 9)
                    strAux &= Modulo11Especial(strAux, 9)

                    Cedente_Info.Agencia_Conta = strChave & "/" & strDV & "-" & Modulo11Especial(strDV, 9)


                Else
                    Throw New Exception("Carteira inválida (suporta SIGCB carteira '1' para Registrada ou '2' para Sem Registro, SICOB carteira '82', '9', '8').")

                End If

            Case Bancos.BRADESCO

                ' Bradesco accepts only type 1.
                If Cedente_Info.Banco_Tipo > 1 Then Throw New Exception("Configuração inválida para esse banco.")

                ' Treats the last character of Agencia and of Conta as each one's digit, placed
                ' after a dash. An empty Agencia or Conta makes Left receive a length of -1, which
                ' throws ArgumentException.
                Cedente_Info.Agencia_Conta = Formata_Com_Zeros(Left(strChave, strChave.Length - 1), 4, False) & "-" & Formata_Com_Zeros(strChave, 1, False) & "/" & Formata_Com_Zeros("0000000" & Left(Cedente_Info.Conta, Cedente_Info.Conta.Length - 1), 7, False) & "-" & Formata_Com_Zeros(Cedente_Info.Conta, 1, False)

                strChave = Formata_Com_Zeros(strChave, 4, True)
                strCodigoCarteira = Formata_Com_Zeros(strCodigoCarteira, 2, False)
                strNossoNumero = Formata_Com_Zeros(strNossoNumero, 11, False)
                strDV = Formata_Com_Zeros(strDV, 7, False)

                ' Agency (4) + wallet (2) + nosso número (11) + code (7) + "0" = 25.
                strAux = strChave & strCodigoCarteira & strNossoNumero & strDV & "0"

                ' The nosso número check digit covers wallet plus nosso número. A result of 10 is
                ' shown as the letter "P", and the display takes the form wallet/nosso
                ' número-digit.
                strCampoLivreBradesco = Modulo11Total(strCodigoCarteira & strNossoNumero, 7, False, 0, 10, 1, False).ToString
                If strCampoLivreBradesco = "10" Then strCampoLivreBradesco = "P"

                Boleto_Info.Nosso_Numero = strCodigoCarteira & "/" & strNossoNumero & "-" & strCampoLivreBradesco

            Case Bancos.ITAU

                ' Itaú accepts types 1 to 3. Type 1 requires one of the six listed wallets, type 2
                ' one of five, and type 3 accepts any wallet.
                If Cedente_Info.Banco_Tipo > 3 Then Throw New Exception("Configuração inválida para esse banco.")

                strChave = Formata_Com_Zeros(strChave, 4, False)
                strDV = Formata_Com_Zeros(strDV, 5, False)
                strCodigoCarteira = Formata_Com_Zeros(strCodigoCarteira, 3, False)


                Cedente_Info.Agencia_Conta = strChave & "/" & Cedente_Info.Conta.Replace("/", "-")

                encontrouItau = False

                If Cedente_Info.Banco_Tipo = 1 Then

                    For Each strCarteiraItau1 In New String() {"107", "122", "142", "143", "196", "198"}
                        If strCarteiraItau1 = strCodigoCarteira Then
                            encontrouItau = True
                            Exit For
                        End If
                    Next

                    If Not encontrouItau Then Throw New Exception("Carteira de cobrança inválida, suporta carteiras '107', '122', '142', '143', '196', '198'.")

                    If strNossoNumero.Length > 15 Then Throw New Exception("O Nosso número deve conter até 15 dígitos.")

                    strNossoNumero = Formata_Com_Zeros(strNossoNumero, 15, False)

                    ' Type 1 builds wallet (3) + nosso número (15) + code (5) = 23, then appends a
                    ' mod-10 digit and "0" to reach 25. It returns at once, leaving
                    ' Boleto_Info.Nosso_Numero unchanged.
                    strAux = strCodigoCarteira & strNossoNumero & strDV
                    strAux &= Modulo10(strAux) & "0"

                    Return strAux

                ElseIf Cedente_Info.Banco_Tipo = 2 Then
                    For Each strCarteiraItau2 In New String() {"126", "131", "146", "150", "168"}
                        If strCarteiraItau2 = strCodigoCarteira Then
                            encontrouItau = True
                            Exit For
                        End If
                    Next
                    If Not encontrouItau Then Throw New Exception("Carteira de cobrança inválida, suporta carteiras '126', '131', '146', '150', '168'.")
                End If

                ' Types 2 and 3 limit the nosso número to 8 positions. Its mod-10 digit covers
                ' only wallet and nosso número for type 2, and also agency and code for type 3.
                If strNossoNumero.Length > 8 Then Throw New Exception("O Nosso número deve conter até 8 dígitos.")
                strNossoNumero = Formata_Com_Zeros(strNossoNumero, 8, False)

                If Cedente_Info.Banco_Tipo = 2 Then
                    strNomeCarteira2 = Modulo10(strCodigoCarteira & strNossoNumero).ToString
                Else
                    strNomeCarteira2 = Modulo10(strChave & strDV & strCodigoCarteira & strNossoNumero).ToString
                End If


                ' Wallet (3) + nosso número (8) + its digit (1) + agency (4) + code (5) + an
                ' agency/code mod-10 digit (1) + "000" = 25.
                strAux = strCodigoCarteira & strNossoNumero & strNomeCarteira2 & strChave & _
                             strDV & Modulo10(strChave & strDV).ToString & "000"

                Boleto_Info.Nosso_Numero = strCodigoCarteira & "/" & strNossoNumero & "-" & strNomeCarteira2

                Return strAux

            Case Bancos.MERCANTIL

                ' Mercantil accepts types 1, 3 and 201. The wallet digit comes from Banco_Tipo
                ' minus one, so type 1 gives "0".
                If Not (Cedente_Info.Banco_Tipo = 1) And Not (Cedente_Info.Banco_Tipo = 3) And Not (Cedente_Info.Banco_Tipo = 201) Then Throw New Exception("Configuração inválida para esse banco.")

                strChave = Formata_Com_Zeros(strChave, 4, False)
                strDV = Formata_Com_Zeros(strDV, 9, False)
                strNossoNumero = Formata_Com_Zeros(strNossoNumero, 10, False)
                strCodigoCarteira = Formata_Com_Zeros(CStr(Cedente_Info.Banco_Tipo - 1), 1, False)

                ' The Modulo11Especial digit is taken over agency plus nosso número. The digit
                ' goes into Numero_Documento, not into Nosso_Numero, which keeps only the 10
                ' padded digits.
                strNome1 = Modulo11Especial(strChave & strNossoNumero, 7).ToString

                Boleto_Info.Numero_Documento = strNossoNumero & "-" & strNome1


                Boleto_Info.Nosso_Numero = strNossoNumero

                ' Agency (4) + nosso número (10) + digit (1) + code (9) + wallet (1) = 25.
                strAux = strChave & strNossoNumero & strNome1 & strDV & strCodigoCarteira

            Case Bancos.HSBC

                ' HSBC accepts types 1 (displayed as CNR) and 2 (displayed as CSB). Both pad the
                ' agency to 4 and the code to 7.
                If Cedente_Info.Banco_Tipo > 2 Then Throw New Exception("Configuração inválida para esse banco.")

                strChave = Formata_Com_Zeros(strChave, 4, False)
                strDV = Formata_Com_Zeros(strDV, 7, False)

                ' >> CNR - Cobrança Normal
                If Cedente_Info.Banco_Tipo = 1 Then
                    Dim strSTNumero As String
                    Dim strNumeroVencimento As String
                    Dim strNumeroJuliano As String

                    strSTNumero = "0"
                    strNumeroJuliano = "0000"
                    strNumeroVencimento = "000000"


                    strNossoNumero = Formata_Com_Zeros(strNossoNumero, 13, False)
                    ' The CNR nosso número grows in steps. First it is 13 digits plus a
                    ' Modulo11Total digit. Then comes "5" when there is no due date, or "4" when
                    ' there is one. Finally another Modulo11Total digit is added over the Soma
                    ' result, giving 16 positions.
                    strNossoNumero &= Modulo11Total(strNossoNumero, 9, True, 0, 1, 0, True).ToString

                    ' A null due date or Date.MinValue both count as "no due date". In that case
                    ' the date fields keep their initial zero strings: "000000" for the date and
                    ' "0000" for the Julian field.
                    If Boleto_Info.Data_Vencimento.HasValue = False OrElse Boleto_Info.Data_Vencimento.Value = Date.MinValue Then
                        strNossoNumero = strNossoNumero & "5"
                    Else
                        dtmDate1 = Boleto_Info.Data_Vencimento.Value
                        strNumeroVencimento = Formata_Com_Zeros(dtmDate1.Day.ToString, 2, False) & Formata_Com_Zeros(dtmDate1.Month.ToString, 2, False) & Formata_Com_Zeros(dtmDate1.Year.ToString, 2, False)

                        dtmDate2 = New DateTime(dtmDate1.Year, 1, 1)
                        tsTimeSpan = dtmDate1.Subtract(dtmDate2)

                        ' Day of year counted from 1: for 1 February the span from 1 January is 31
                        ' days, so the day is 32 and is written at width 3 as "032", followed by
                        ' the year at width 1.
                        intJulianDate = CInt(tsTimeSpan.TotalDays) + 1
                        strNumeroJuliano = Formata_Com_Zeros(intJulianDate.ToString, 3, False) & Formata_Com_Zeros(dtmDate1.Year.ToString, 1, False)

                        strNossoNumero = strNossoNumero & "4"
                    End If

                    ' Soma is applied first to the nosso número and the code, then to that result
                    ' and the date string. The last check digit covers the combined value.
                    strSTNumero = Soma(strNossoNumero, strDV)
                    strSTNumero = Soma(strNumeroVencimento, strSTNumero)

                    strNossoNumero = strNossoNumero & Modulo11Total(strSTNumero, 9, True, 0, 1, 0, True).ToString

                    ' Code (7) + first 13 nosso número digits + Julian field (4) + "2" = 25. The
                    ' check digits and the "4"/"5" marker are not part of it.
                    strAux = strDV & Mid(strNossoNumero, 1, 13) & strNumeroJuliano & "2"

                    Cedente_Info.Carteira_Exibicao = "CNR"
                Else

                    strNossoNumero = Formata_Com_Zeros(strNossoNumero, 10, False)
                    ' CSB builds 10 digits plus a Modulo11Especial digit, making 11. Adding agency
                    ' (4), code (7) and "001" gives 25.
                    strNossoNumero &= Modulo11Especial(strNossoNumero, 7).ToString

                    strAux = strNossoNumero & strChave & strDV & "001"
                    Cedente_Info.Carteira_Exibicao = "CSB"
                End If

                Boleto_Info.Nosso_Numero = strNossoNumero


            Case Bancos.SAFRA

                ' Safra accepts types 1, 2 and 4. Types 1 and 2 accept wallet "1" or "2", and type
                ' 4 only wallet "4".
                If Not (Cedente_Info.Banco_Tipo = 1) And Not (Cedente_Info.Banco_Tipo = 2) And Not (Cedente_Info.Banco_Tipo = 4) Then Throw New Exception("Configuração inválida para esse banco.")

                strCodigoCarteira = Formata_Com_Zeros(strCodigoCarteira, 1, False)

                If Cedente_Info.Banco_Tipo = 1 Or Cedente_Info.Banco_Tipo = 2 Then

                    If Not (strCodigoCarteira = "1") And Not (strCodigoCarteira = "2") Then Throw New Exception("Carteira de cobrança inválida, suporta carteiras '1' emitida pelo banco ou '2' emitida pelo cedente.")

                    strChave = Formata_Com_Zeros(strChave, 5, False)
                    strDV = Formata_Com_Zeros(strDV, 9, False)
                    strNossoNumero = Formata_Com_Zeros(strNossoNumero, 8, False)
                    intNome = Modulo11InverteZeroUm(strNossoNumero, 9)

                    Boleto_Info.Nosso_Numero = strNossoNumero & "-" & intNome

                    ' "7" + agency (5) + code (9) + nosso número (8) + its digit (1) + wallet (1)
                    ' = 25.
                    strAux = "7" & strChave & strDV & strNossoNumero & intNome & strCodigoCarteira

                Else

                    If Not (strCodigoCarteira = "4") Then Throw New Exception("Carteira de cobrança inválida, suporta carteira '4' emitida pelo cedente.")

                    strDV = Formata_Com_Zeros(strDV, 6, False)
                    strNossoNumero = Formata_Com_Zeros(strNossoNumero, 17, False)

                    ' Type 4 builds "7" + code (6) + nosso número (17) + wallet (1) = 25. No check
                    ' digit is added to the nosso número.
                    strAux = "7" & strDV & strNossoNumero & strCodigoCarteira

                    Boleto_Info.Nosso_Numero = strNossoNumero

                End If

            ' Citibank accepts only type 1. The nosso número gets a Modulo11Padrao digit, shown
            ' after a dot and included in the campo livre.
            Case Bancos.CITIBANK
                If Cedente_Info.Banco_Tipo > 1 Then Throw New Exception("Configuração inválida para esse banco.")

                strCodigoCarteira = Formata_Com_Zeros(strCodigoCarteira, 3, False)
                strDV = Formata_Com_Zeros(strDV, 9, False)
                strNossoNumero = Formata_Com_Zeros(strNossoNumero, 11, False)

                intNome = Modulo11Padrao(strNossoNumero, 9)

                strNome3 = intNome.ToString

                Boleto_Info.Nosso_Numero = strNossoNumero & "." & strNome3

                strNossoNumero &= strNome3

                ' "3" + wallet (3) + code (9) + nosso número with digit (12) = 25.
                strAux = "3" & strCodigoCarteira & strDV & strNossoNumero

            Case Bancos.SICREDI

                ' SICREDI types take the form XY with X in {1, 3} and Y in {1, 2, 3}. X becomes
                ' the first campo livre digit and Y the second.
                If Not (Cedente_Info.Banco_Tipo = 11) And Not (Cedente_Info.Banco_Tipo = 12) And Not (Cedente_Info.Banco_Tipo = 13) _
                    And Not (Cedente_Info.Banco_Tipo = 31) And Not (Cedente_Info.Banco_Tipo = 32) And Not (Cedente_Info.Banco_Tipo = 33) Then Throw New Exception("Configuração inválida para esse banco.")

                If Cedente_Info.Banco_Tipo = 11 Or Cedente_Info.Banco_Tipo = 12 Or Cedente_Info.Banco_Tipo = 13 Then
                    strOc = "1"
                Else
                    strOc = "3"
                End If

                If Cedente_Info.Banco_Tipo = 11 Or Cedente_Info.Banco_Tipo = 31 Then
                    strDV2 = "1"
                ElseIf Cedente_Info.Banco_Tipo = 12 Or Cedente_Info.Banco_Tipo = 32 Then
                    strDV2 = "2"
                ElseIf Cedente_Info.Banco_Tipo = 13 Or Cedente_Info.Banco_Tipo = 33 Then
                    strDV2 = "3"
                End If

                Cedente_Info.Agencia_Conta = strChave & "." & strDV

                intNome = Cedente_Info.Banco_Tipo
                strCodigoCarteira = Formata_Com_Zeros(intNome.ToString, 1, False)
                strChave = Formata_Com_Zeros(strChave, 6, False)
                strModalidade2 = Formata_Com_Zeros(strModalidade2, 2, False)
                strDV = Formata_Com_Zeros(strDV, 5, False)

                ' Becomes 1 when the document has a positive value and 0 otherwise. This digit
                ' sits just before the fixed "0" in the campo livre.
                intFator = CInt(IIf(Boleto_Info.Valor_Documento > 0, 1, 0))

                intByte = 2

                ' The check digit's input starts with the padded agency and account prefix, then
                ' the two-digit year of Data_Documento, the fixed "2" and the 5-position nosso
                ' número. The stored nosso número keeps only the last three of these parts.
                strNome1 = strOSBC & Format(Boleto_Info.Data_Documento, "yy") & intByte & Formata_Com_Zeros(strNossoNumero, 5, False)

                strNossoNumero = Format(Boleto_Info.Data_Documento, "yy") & intByte & Formata_Com_Zeros(strNossoNumero, 5, False)

                strNossoNumero &= Modulo11Especial(strNome1, 9).ToString

                ' Type digits (2) + nosso número with digit (9) + agency (6) + code (5) + value
                ' flag (1) + "0" = 24. The Modulo11Especial digit appended next makes 25.
                strAux = strOc & strDV2 & strNossoNumero & strChave & strDV & intFator & "0"

                strAux &= Modulo11Especial(strAux, 9).ToString

                ' Splits the 9 digits as yy/bnnnnn-d: year, the fixed digit with the five-position
                ' number, then the check digit.
                Boleto_Info.Nosso_Numero = strNossoNumero.Substring(0, 2) & "/" & strNossoNumero.Substring(2, 1) & strNossoNumero.Substring(3, 5) & "-" & strNossoNumero.Substring(8, 1)

            Case Bancos.SICOOB_BANCOOB

                ' Sicoob accepts types 101, 102 and 303. Each type fixes the wallet digit and the
                ' two-position modalidade, replacing whatever the cedente holds.
                If Not (Cedente_Info.Banco_Tipo = 101) And Not (Cedente_Info.Banco_Tipo = 102) And Not (Cedente_Info.Banco_Tipo = 303) Then Throw New Exception("Configuração inválida para esse banco.")

                ' >> Carteira Bancoob 101
                ' >> Carteira Bancoob 102
                ' >> Carteira Bancoob 303

                Select Case Cedente_Info.Banco_Tipo
                    Case 101
                        strCodigoCarteira = "1"
                        strModalidade2 = "01"
                    Case 102
                        strCodigoCarteira = "1"
                        strModalidade2 = "02"
                    Case 303
                        strCodigoCarteira = "3"
                        strModalidade2 = "03"
                End Select


                strChave = Formata_Com_Zeros(strChave, 4, False)
                strDV = Formata_Com_Zeros(strDV, 7, False)
                strNossoNumero = Formata_Com_Zeros(strNossoNumero, 7, False)

                ' The check digit covers agency (4), the code re-padded to width 10 and the nosso
                ' número (7), with "3197" passed to Modulo11_BaseFixa as its base.
                Dim intCalculo As Integer = Modulo11_BaseFixa(strChave & Formata_Com_Zeros(strDV, 10, False) & strNossoNumero, "3197")
                Dim strOrdem As String = "001"

                ' Wallet (1) + agency (4) + modalidade (2) + code (7) + nosso número (7) + check
                ' digit + "001". This is 25 when the check digit is a single character.
                strAux = strCodigoCarteira & strChave & strModalidade2 & strDV & strNossoNumero & intCalculo & strOrdem

                Boleto_Info.Nosso_Numero = strNossoNumero & "-" & intCalculo

            Case Else
                ' Any bank code without a branch above ends here, so no value is returned for
                ' unsupported banks.
                Throw New Exception("Banco inválido ou não implementado.")
        End Select

        ' Reached by every successful branch except Itaú, which returns earlier. The length and
        ' numeric checks are left to Calcular_Codigo_de_Barras.
        Return strAux

    End Function

    ''' <summary>
    ''' Avisa que o Objeto foi modificado e que vai precisar chamar o método Calcular_Codigo_de_Barras
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Envia_Propriedade_Alterada(ByVal Propriedade As String)
        ' Raises PropertyChanged with the given name and does nothing visible when there are no
        ' handlers. It is public, so callers can also raise notifications for names the class
        ' itself never uses.
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(Propriedade))
    End Sub

    ''' <summary>
    ''' Implements INotifyPropertyChanged. Inside the class it is raised for Codigo_Barras,
    ''' Linha_Digitavel and Chave_Asbace.
    ''' </summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

End Class
