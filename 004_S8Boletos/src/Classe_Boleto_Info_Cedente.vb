' Holds a boleto's cedente data (name, document, address, bank, agency and account, carteira,
' modalidade, convênio) as properties that a UI can bind to. Each setter stores its value and then
' raises PropertyChanged for itself. It also raises it for every computed property that reads that
' value, so views refresh the derived text too. Banco_Codigo is the only writer of the bank check
' digit, so the digit always matches the last code assigned. The address lines, the
' code-with-digit text and the logo are rebuilt on every read rather than cached.
Imports System.ComponentModel

Public Class Classe_Boleto_Info_Cedente
    Implements System.ComponentModel.INotifyPropertyChanged

#Region "Construtor"

    Sub New()
    End Sub

#End Region

#Region "Declações"

#Region "private Var"

    Private _Cedente_Ordem As Integer
    Public Property Cedente_Ordem() As Integer
        Get
            Return _Cedente_Ordem
        End Get
        Set(ByVal value As Integer)
            _Cedente_Ordem = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Cedente_Ordem"))
        End Set
    End Property

    Private _Cedente As String = ""
    Public Property Cedente() As String
        Get
            Return _Cedente
        End Get
        Set(ByVal value As String)
            _Cedente = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Cedente"))
        End Set
    End Property

    Private _Cedente_Codigo As String = ""
    Public Property Cedente_Codigo() As String
        Get
            Return _Cedente_Codigo
        End Get
        Set(ByVal value As String)
            _Cedente_Codigo = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Cedente_Codigo"))
        End Set
    End Property

    Private _Documento As String = ""
    Public Property Documento() As String
        Get
            Return _Documento
        End Get
        Set(ByVal value As String)
            _Documento = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Documento"))
        End Set
    End Property

    Private _Endereco_Logradouro As String = ""
    Public Property Endereco_Logradouro() As String
        Get
            Return _Endereco_Logradouro
        End Get
        Set(ByVal value As String)
            _Endereco_Logradouro = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Endereco_Logradouro"))
            ' Endereco_Linha1 is computed from logradouro, number and complement and has no
            ' setter, so bindings only refresh it when these setters announce it; the Numero and
            ' Complemento setters do the same.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Endereco_Linha1"))
        End Set
    End Property

    Private _Endereco_Numero As String = ""
    Public Property Endereco_Numero() As String
        Get
            Return _Endereco_Numero
        End Get
        Set(ByVal value As String)
            _Endereco_Numero = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Endereco_Numero"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Endereco_Linha1"))
        End Set
    End Property

    Private _Endereco_Complemento As String = ""
    Public Property Endereco_Complemento() As String
        Get
            Return _Endereco_Complemento
        End Get
        Set(ByVal value As String)
            _Endereco_Complemento = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Endereco_Complemento"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Endereco_Linha1"))
        End Set
    End Property

    Private _Bairro As String = ""
    Public Property Bairro() As String
        Get
            Return _Bairro
        End Get
        Set(ByVal value As String)
            _Bairro = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Bairro"))
            ' Endereco_Linha2 reads Bairro, Cidade, UF and Cep, so each of those four setters also
            ' announces it.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Endereco_Linha2"))
        End Set
    End Property

    Private _Cidade As String = ""
    Public Property Cidade() As String
        Get
            Return _Cidade
        End Get
        Set(ByVal value As String)
            _Cidade = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Cidade"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Endereco_Linha2"))
        End Set
    End Property

    Private _Cep As String = ""
    Public Property Cep() As String
        Get
            Return _Cep
        End Get
        Set(ByVal value As String)
            _Cep = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Cep"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Endereco_Linha2"))
        End Set
    End Property

    Private _UF As String = ""
    Public Property UF() As String
        Get
            Return _UF
        End Get
        Set(ByVal value As String)
            _UF = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("UF"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Endereco_Linha2"))
        End Set
    End Property




    ''' <summary>
    ''' Starts at Bancos.Vazio. This property's setter is the only place _Banco_Digito is written,
    ''' which keeps the digit in step with the code.
    ''' </summary>
    Private _Banco_Codigo As Bancos = Bancos.Vazio
    Public Property Banco_Codigo() As Bancos
        Get
            Return _Banco_Codigo
        End Get
        Set(ByVal value As Bancos)
            _Banco_Codigo = value
            ' Codes above zero get their digit from Modulo11Especial on the code with 9. Zero or
            ' negative codes get 0, which is stored in the string field as "0".
            If value > 0 Then
                _Banco_Digito = Modulo11Especial(_Banco_Codigo, 9)
            Else
                _Banco_Digito = 0
            End If
            ' Checked after the computed digit, so SICREDI always ends with "X" no matter what
            ' Modulo11Especial returned.
            If value = Bancos.SICREDI Then
                _Banco_Digito = "X"
            End If


            ' Banco_Digito, Banco_Codigo_Digito and Banco_Logo have no setters and all read
            ' _Banco_Codigo or _Banco_Digito, so all four names are announced here.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Banco_Codigo"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Banco_Digito"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Banco_Codigo_Digito"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Banco_Logo"))

        End Set
    End Property

    Private _Banco_Tipo As Integer
    Public Property Banco_Tipo() As Integer
        Get
            Return _Banco_Tipo
        End Get
        Set(ByVal value As Integer)
            _Banco_Tipo = value
        End Set
    End Property


    ''' <summary>
    ''' Empty until Banco_Codigo is first assigned; it has no public setter.
    ''' </summary>
    Private _Banco_Digito As String = ""
    Public ReadOnly Property Banco_Digito() As String
        Get
            Return _Banco_Digito
        End Get
    End Property

    Public ReadOnly Property Banco_Codigo_Digito() As String
        Get
            If CStr(Banco_Codigo) = "" Then Return ""
            ' Prefixing "000" and keeping the right three characters zero-pads the code. Code 1
            ' becomes "0001" and then "001", so a digit of 9 would display "001-9". Codes of four
            ' or more digits keep only their last three.
            Return Microsoft.VisualBasic.Right("000" & _Banco_Codigo, 3) & "-" & _Banco_Digito
        End Get
    End Property

    Public ReadOnly Property Banco_Logo() As System.Drawing.Bitmap
        Get
            ' Looks up a resource named by an underscore plus the same three-digit code, for
            ' example "_001". ResourceManager.GetObject returns Nothing when no resource has that
            ' name, so a bank without a logo yields no image.
            Return My.Resources.ResourceManager.GetObject("_" & Microsoft.VisualBasic.Right("000" & _Banco_Codigo, 3))
        End Get
    End Property

    Private _CIP_Valor As String = ""
    Public Property CIP_Valor() As String
        Get
            Return _CIP_Valor
        End Get
        Set(ByVal value As String)
            _CIP_Valor = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CIP_Valor"))
        End Set
    End Property

    Private _CIP_Exibir As Boolean = False
    Public Property CIP_Exibir() As Boolean
        Get
            Return _CIP_Exibir
        End Get
        Set(ByVal value As Boolean)
            _CIP_Exibir = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("CIP_Exibir"))
        End Set
    End Property

    Private _Agencia As String = ""
    Public Property Agencia() As String
        Get
            Return _Agencia
        End Get
        Set(ByVal value As String)
            _Agencia = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Agencia"))
        End Set
    End Property

    Private _Conta As String = ""
    Public Property Conta() As String
        Get
            Return _Conta
        End Get
        Set(ByVal value As String)
            _Conta = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Conta"))
        End Set
    End Property

    Private _Agencia_Conta As String = ""
    Public Property Agencia_Conta() As String
        Get
            Return _Agencia_Conta
        End Get
        Set(ByVal value As String)
            _Agencia_Conta = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Agencia_Conta"))
        End Set
    End Property


    Private _Carteira As String = ""
    Public Property Carteira() As String
        Get
            Return _Carteira
        End Get
        Set(ByVal value As String)
            _Carteira = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Carteira"))
        End Set
    End Property

    Private _Carteira_Exibicao As String = ""
    Public Property Carteira_Exibicao() As String
        Get
            Return _Carteira_Exibicao
        End Get
        Set(ByVal value As String)
            _Carteira_Exibicao = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Carteira_Exibicao"))
        End Set
    End Property


    Private _Modalidade As String = ""
    Public Property Modalidade() As String
        Get
            Return _Modalidade
        End Get
        Set(ByVal value As String)
            _Modalidade = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Modalidade"))
        End Set
    End Property

    Private _Convenio As String = ""
    Public Property Convenio() As String
        Get
            Return _Convenio
        End Get
        Set(ByVal value As String)
            _Convenio = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Convenio"))
        End Set
    End Property

#End Region

#End Region

#Region "Calculados"

    ''' <summary>
    ''' A separator is added only when text already precedes it and the next part is non-empty. "Rua
    ''' A", "10", "" gives "Rua A, 10", and "", "10", "Sala 2" gives "10, Sala 2".
    ''' </summary>
    Public ReadOnly Property Endereco_Linha1() As String
        Get
            Dim Retorno As String
            Retorno = Endereco_Logradouro
            If Retorno <> "" And Endereco_Numero <> "" Then Retorno += ", "
            Retorno += Endereco_Numero
            If Retorno <> "" And Endereco_Complemento <> "" Then Retorno += ", "
            Retorno += Endereco_Complemento
            Return Retorno
        End Get
    End Property

    Public ReadOnly Property Endereco_Linha2() As String
        Get
            Dim Retorno As String
            Retorno = Bairro
            If Retorno <> "" And Cidade <> "" Then Retorno += ", "
            Retorno += Cidade
            ' The dash goes in whenever anything precedes UF, even Bairro alone: "Centro", "",
            ' "SP" gives "Centro - SP".
            If Retorno <> "" And UF <> "" Then Retorno += " - "
            Retorno += UF

            ' "CEP: " is always appended, even with an empty Cep. A full example is "Centro,
            ' Cidade - SP, CEP: 01000-000", and all-empty fields give just "CEP: ".
            If Retorno <> "" Then Retorno += ", "
            Retorno += "CEP: " & Cep
            Return Retorno
        End Get
    End Property

    Public ReadOnly Property Endereco_Completo() As String
        Get
            ' Joins both lines with " - " even when Endereco_Linha1 is empty, in which case the
            ' result starts with " - ".
            Return Endereco_Linha1 & " - " & Endereco_Linha2
        End Get
    End Property

#End Region

#Region "INotifyPropertyChanged Members"

    ''' <summary>
    ''' Raised by every setter in this class except Banco_Tipo's, with the property name as the
    ''' argument.
    ''' </summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

#End Region


End Class
