''' <summary>
''' Holds the state behind a boleto-generation screen: the chosen bank, its field configuration, the
''' collection type and layout, and the slip, Cedente and Sacado data being edited. It raises
''' PropertyChanged so that bound controls refresh. Selecting a bank builds a new configuration,
''' which changes the type list and resets the selected type to 0, so the bank has to be set before
''' the type. Adicionar_Boleto stamps the current type on the Cedente, combines the three data
''' objects into a Classe_Boleto, computes its barcode and appends it to the list.
''' Inserir_Boleto_Teste fills in sample data and runs that same sequence once for each of several
''' banks.
''' </summary>
Public Class Classe_Gerar_Boletos
    Implements System.ComponentModel.INotifyPropertyChanged

    Private _Banco_Selecionado As Bancos
    Private _Configuracao As Classe_Boleto_Campos_Config
    ''' <summary>
    ''' Passed to the configuration whenever it is set, and copied to the Cedente's Banco_Tipo when
    ''' a boleto is added.
    ''' </summary>
    Private _Tipo_Selecionado As Int32
    ''' <summary>
    ''' Starts as Vazio; changed only through the setter or by Inserir_Boleto_Teste.
    ''' </summary>
    Private _Layout_Selecionado As Layouts = Layouts.Vazio
    ''' <summary>
    ''' Adicionar_Boleto appends to it, and the getter hands out this same instance, so callers can
    ''' change its contents directly.
    ''' </summary>
    Private _Lista_Boletos As New List(Of Classe_Boleto)
    ''' <summary>
    ''' These three objects are replaced, not cleared, by the Limpar_ methods, so references taken
    ''' earlier through the getters keep pointing at the old objects.
    ''' </summary>
    Private _Dados_Boleto As New Classe_Boleto_Info_Boleto
    Private _Dados_Cedente As New Classe_Boleto_Info_Cedente
    Private _Dados_Sacado As New Classe_Boleto_Info_Sacado

    Public ReadOnly Property Lista_Bancos() As Lista_Combo
        Get
            ' Built again from the Bancos enumeration on each read.
            Return Gera_Lista_Enumerador(GetType(Bancos))
        End Get
    End Property


    Public Property Banco_Selecionado() As Bancos
        Get
            Return _Banco_Selecionado
        End Get
        Set(ByVal value As Bancos)
            _Banco_Selecionado = value
            ' Going through the property raises "Configuracao" before "Banco_Selecionado" is
            ' announced.
            Me.Configuracao = New Classe_Boleto_Campos_Config(value)

            Me.Envia_Propriedade_Alterada("Banco_Selecionado")
            ' Lista_Tipos has no backing field, so this notification makes bound lists read it
            ' again from the new configuration.
            Me.Envia_Propriedade_Alterada("Lista_Tipos")

            ' Set through the property, not the field, so the new configuration also receives type
            ' 0 and a notification is raised; any type chosen before the bank changes is lost.
            Me.Tipo_Selecionado = 0
        End Set
    End Property

    Public ReadOnly Property Lista_Layout() As Lista_Combo
        Get
            Return Gera_Lista_Enumerador(GetType(Layouts))
        End Get
    End Property

    Public Property Layout_Selecionado() As Layouts
        Get
            Return _Layout_Selecionado
        End Get
        Set(ByVal value As Layouts)
            _Layout_Selecionado = value
        End Set
    End Property

    Public Property Configuracao() As Classe_Boleto_Campos_Config
        Get
            Return _Configuracao
        End Get
        Set(ByVal value As Classe_Boleto_Campos_Config)
            _Configuracao = value
            Me.Envia_Propriedade_Alterada("Configuracao")
        End Set
    End Property

    Public ReadOnly Property Lista_Tipos() As Lista_Combo
        Get
            ' Returns an empty list when no bank has been chosen yet (configuration is Nothing) or
            ' when the bank has no types.
            If Me._Configuracao Is Nothing OrElse Me._Configuracao.Lista_Tipos.Count = 0 Then
                Return New Lista_Combo
            End If

            Dim Lista As New Lista_Combo

            Dim Enum_Combo As Enum_Combo
            Dim Enum_Contas As System.Collections.Generic.KeyValuePair(Of Integer, String)

            ' Adds a blank first entry with no Codigo set, so a list can show no selection; for
            ' example, a bank with two types yields three entries.
            Enum_Combo = New Enum_Combo
            Enum_Combo.Nome = ""
            Lista.Add(Enum_Combo)

            For Each Enum_Contas In _Configuracao.Lista_Tipos
                Enum_Combo = New Enum_Combo
                Enum_Combo.Codigo = Enum_Contas.Key
                Enum_Combo.Nome = Enum_Contas.Value
                ' Valor keeps the whole key/value pair, not just the key.
                Enum_Combo.Valor = Enum_Contas

                Lista.Add(Enum_Combo)
            Next

            Return Lista
        End Get
    End Property

    Public Property Tipo_Selecionado() As Int32
        Get
            Return _Tipo_Selecionado
        End Get
        Set(ByVal value As Int32)
            _Tipo_Selecionado = value

            ' Requires a bank to have been selected first, because Configuracao is created only in
            ' the Banco_Selecionado setter and is Nothing before that.
            Me.Configuracao.Mudar_Tipo_Selecionado(value)
            Me.Envia_Propriedade_Alterada("Tipo_Selecionado")
        End Set
    End Property

    Public ReadOnly Property Lista_Boletos() As List(Of Classe_Boleto)
        Get
            Return _Lista_Boletos
        End Get
    End Property

    Public ReadOnly Property Dados_Boleto() As Classe_Boleto_Info_Boleto
        Get
            Return _Dados_Boleto
        End Get
    End Property


    Public ReadOnly Property Dados_Cedente() As Classe_Boleto_Info_Cedente
        Get
            Return _Dados_Cedente
        End Get
    End Property

    Public ReadOnly Property Dados_Sacado() As Classe_Boleto_Info_Sacado
        Get
            Return _Dados_Sacado
        End Get
    End Property

    Public Sub Limpar_Boleto()
        _Dados_Boleto = New Classe_Boleto_Info_Boleto
        ' The field is replaced rather than reset, so bound controls need this notification to
        ' pick up the new object.
        Me.Envia_Propriedade_Alterada("Dados_Boleto")
    End Sub

    Public Sub Limpar_Cedente()
        _Dados_Cedente = New Classe_Boleto_Info_Cedente
        ' A fresh Cedente starts with the current bank's code.
        _Dados_Cedente.Banco_Codigo = _Banco_Selecionado

        Me.Envia_Propriedade_Alterada("Dados_Cedente")
    End Sub

    Public Sub Limpar_Sacado()
        _Dados_Sacado = New Classe_Boleto_Info_Sacado
        Me.Envia_Propriedade_Alterada("Dados_Sacado")
    End Sub

    Public Sub Adicionar_Boleto()
        ' The type is stamped on the Cedente when the boleto is added, so a type changed after the
        ' Cedente data was filled in still takes effect.
        Me._Dados_Cedente.Banco_Tipo = Me.Tipo_Selecionado

        ' Dados_Boleto and Dados_Sacado are not cleared here, so the next call uses them again
        ' unless a Limpar_ method is called first.
        Dim Boleto As New Classe_Boleto(Me._Dados_Cedente, Me._Dados_Sacado, Me.Dados_Boleto)

        ' The barcode is computed before the boleto joins the list.
        Boleto.Calcular_Codigo_de_Barras()
        Me.Lista_Boletos.Add(Boleto)

    End Sub

    Public Sub Inserir_Boleto_Teste()
        ' Sets the field directly, so no notification is raised for the layout.
        Me._Layout_Selecionado = Layouts.Boleto_v01

        Limpar_Boleto()
        Limpar_Cedente()
        Limpar_Sacado()

        _Dados_Boleto.Valor_Unitario = 45.5
        _Dados_Boleto.Nosso_Numero = "725"
        _Dados_Boleto.Data_Vencimento = "09/10/2007"
        _Dados_Boleto.Quantidade = 1
        _Dados_Boleto.Numero_Documento = "123456789"
        _Dados_Boleto.Data_Documento = "09/10/2007"
        _Dados_Boleto.Demonstrativo = "Primeira Linha do Demonstrativo." & ControlChars.CrLf & "Segunda linha ..... "
        _Dados_Boleto.Instrucoes = "Primeira Linha das Instruções." & ControlChars.CrLf & "Segunda linha ..... "

        _Dados_Boleto.Valor_Acrescimo = 1.0
        _Dados_Boleto.Valor_Cobrado = 1.0
        _Dados_Boleto.Valor_Desconto = 0.0
        _Dados_Boleto.Valor_Mora_Multa = 0.0
        _Dados_Boleto.Valor_Outras = 0.0
        _Dados_Boleto.Valor_Documento = 1.0
        _Dados_Boleto.Parcela_Numero = 1
        _Dados_Boleto.Parcela_Total = 99

        _Dados_Sacado.Bairro = "Centro"
        _Dados_Sacado.Cep = "80000-000"
        _Dados_Sacado.Cidade = "Curitiba"
        _Dados_Sacado.Documento = "123-456-789-00"
        _Dados_Sacado.Endereco_Logradouro = "Rua Exemplo, 100."
        _Dados_Sacado.Sacado = "Empresa Exemplo"
        _Dados_Sacado.UF = "PR"
        _Dados_Sacado.Avalista = "Avalista Exemplo"

        ' The Cedente is cleared again before each bank block, so each boleto gets a new Cedente
        ' object while the boleto and Sacado objects are shared by all of them.
        Limpar_Cedente()
        _Dados_Cedente.Banco_Codigo = Bancos.SICOOB_BANCOOB
        _Dados_Cedente.Agencia = "0525"
        _Dados_Cedente.Conta = "2503571"
        _Dados_Cedente.Agencia_Conta = _Dados_Cedente.Agencia & "/" & _Dados_Cedente.Conta
        _Dados_Cedente.Cedente_Codigo = "2370590"
        _Dados_Cedente.Cedente = "Nome do Cedente"
        _Dados_Cedente.CIP_Exibir = False
        _Dados_Cedente.Carteira = "101"

        ' The order is required: setting the bank rebuilds the configuration and resets the type
        ' to 0, then the real type is set, and only then is the boleto added.
        Banco_Selecionado = _Dados_Cedente.Banco_Codigo
        Tipo_Selecionado = TipoCobrancaSicoobBancoob.Sem_Registro
        Adicionar_Boleto()

        Limpar_Cedente()
        _Dados_Cedente.Banco_Codigo = Bancos.HSBC
        _Dados_Cedente.Agencia = "1256"
        _Dados_Cedente.Conta = "15789"
        _Dados_Cedente.Cedente = "12561478922"
        _Dados_Cedente.Carteira = "9"
        _Dados_Cedente.Convenio = ""
        _Dados_Cedente.Modalidade = ""

        Banco_Selecionado = _Dados_Cedente.Banco_Codigo
        Tipo_Selecionado = TipoCobrancaHsbc.DM
        Adicionar_Boleto()

        Limpar_Cedente()
        _Dados_Cedente.Banco_Codigo = Bancos.SANTANDER_BANESPA
        _Dados_Cedente.Agencia = "3823"
        _Dados_Cedente.Conta = "13000401"
        _Dados_Cedente.Cedente = "3899918"
        _Dados_Cedente.Carteira = "101"
        _Dados_Cedente.Convenio = ""
        _Dados_Cedente.Modalidade = "101"

        Banco_Selecionado = _Dados_Cedente.Banco_Codigo
        Tipo_Selecionado = TipoCobrancaSantander.Cobranca_Simples
        Adicionar_Boleto()

        Limpar_Cedente()
        _Dados_Cedente.Banco_Codigo = Bancos.ITAU
        _Dados_Cedente.Agencia = "1256"
        _Dados_Cedente.Conta = "15789"
        _Dados_Cedente.Cedente = "12561478922"
        _Dados_Cedente.Carteira = "122"
        _Dados_Cedente.Convenio = ""
        _Dados_Cedente.Modalidade = ""

        Banco_Selecionado = _Dados_Cedente.Banco_Codigo
        Tipo_Selecionado = TipoCobrancaItau.CNR
        Adicionar_Boleto()


        Limpar_Cedente()
        _Dados_Cedente.Banco_Codigo = Bancos.SAFRA
        _Dados_Cedente.Agencia = "1256"
        _Dados_Cedente.Conta = "15789"
        _Dados_Cedente.Cedente = "12561478922"
        _Dados_Cedente.Carteira = "2"
        _Dados_Cedente.Convenio = ""
        _Dados_Cedente.Modalidade = ""

        Banco_Selecionado = _Dados_Cedente.Banco_Codigo
        Tipo_Selecionado = TipoCobrancaSafra.Com_Registro
        Adicionar_Boleto()
    End Sub

    Public Event PropertyChanged(ByVal sender As System.Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Used by every notifying member here, with Me as the sender and the property name as a plain
    ''' string.
    ''' </summary>
    Public Sub Envia_Propriedade_Alterada(ByVal Propriedade As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(Propriedade))
    End Sub


End Class
