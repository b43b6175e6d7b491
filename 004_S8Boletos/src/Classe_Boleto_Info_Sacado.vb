Imports System.ComponentModel

''' <summary>
''' Payer data for a payment slip. Setters announce their own property plus any address line derived
''' from it.
''' </summary>
Public Class Classe_Boleto_Info_Sacado
    Implements System.ComponentModel.INotifyPropertyChanged

#Region "Declações"

    ''' <summary>
    ''' Every setter assigns the field before raising PropertyChanged, so a handler that reads the
    ''' property, or a derived address line, already sees the new value. The event is raised on
    ''' every assignment, even when the value has not changed.
    ''' </summary>
    Private _Sacado_Ordem As Integer = 0
    Public Property Sacado_Ordem() As Integer
        Get
            Return _Sacado_Ordem
        End Get
        Set(ByVal value As Integer)
            _Sacado_Ordem = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Sacado_Ordem"))
        End Set
    End Property

    ''' <summary>
    ''' Text fields start as "" rather than Nothing. If Nothing is assigned, Visual Basic treats it
    ''' as empty in the &lt;&gt; "" tests and in concatenation, so the address lines still read it
    ''' as an empty part.
    ''' </summary>
    Private _Sacado As String = ""
    Public Property Sacado() As String
        Get
            Return _Sacado
        End Get
        Set(ByVal value As String)
            _Sacado = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Sacado"))
        End Set
    End Property

    ''' <summary>
    ''' Documento is not used by either address line, so its setter announces only itself.
    ''' </summary>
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
            ' Street, number and complement feed Endereco_Linha1, so each of these setters also
            ' announces that line.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Endereco_Linha1"))
        End Set
    End Property

    Private _Endereco_Numero As String = ""
    Public Property Endereco_Numero() As String
        Get
            Return _Endereco_Numero
        End Get
        Set(ByVal value As String)
            ' The number is announced before the line that depends on it. A listener sees
            ' Endereco_Numero change first, then Endereco_Linha1.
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
            ' District, city, CEP and state feed Endereco_Linha2, so each of these setters also
            ' announces that line.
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

#End Region

#Region "Calculados"

    ''' <summary>
    ''' The line has no backing field and is rebuilt on every read. That is why the street, number
    ''' and complement setters must raise notifications for it themselves.
    ''' </summary>
    Public ReadOnly Property Endereco_Linha1() As String
        Get
            Dim Retorno As String
            Retorno = Endereco_Logradouro
            ' A comma goes in only between non-empty parts. ("Rua B", "", "Casa") gives "Rua B,
            ' Casa".
            If Retorno <> "" And Endereco_Numero <> "" Then Retorno += ", "
            ' The test uses the text built so far, not only the street. ("", "10", "Apto 2") gives
            ' "10", then "10, Apto 2", with no leading comma.
            Retorno += Endereco_Numero
            ' A comma goes before the complement if either the street or the number produced text.
            If Retorno <> "" And Endereco_Complemento <> "" Then Retorno += ", "
            Retorno += Endereco_Complemento
            Return Retorno
        End Get
    End Property

    ''' <summary>
    ''' Like Endereco_Linha1, this line is rebuilt on every read. Its parts are joined in the order
    ''' district, city, state, CEP. ("Centro", "Recife", "PE", "50000-000") gives "Centro", then
    ''' "Centro, Recife", then "Centro, Recife - PE", then "Centro, Recife - PE, CEP: 50000-000".
    ''' </summary>
    Public ReadOnly Property Endereco_Linha2() As String
        Get
            Dim Retorno As String
            Retorno = Bairro
            If Retorno <> "" And Cidade <> "" Then Retorno += ", "
            Retorno += Cidade
            ' The state is joined with " - " rather than a comma, and only when the district or
            ' city produced text. With only UF "SP", the result so far is just "SP".
            If Retorno <> "" And UF <> "" Then Retorno += " - "
            Retorno += UF

            ' The separator before CEP depends only on whether any earlier part produced text. UF
            ' "SP" with an empty Cep gives "SP, CEP: ".
            If Retorno <> "" Then Retorno += ", "
            ' "CEP: " is always appended, so with every part empty the line is "CEP: " rather than
            ' empty.
            Retorno += "CEP: " & Cep
            Return Retorno
        End Get
    End Property

#End Region

    ''' <summary>
    ''' The guarantor is not part of either address line, so its setter announces only itself.
    ''' </summary>
    Private _Avalista As String = ""
    Public Property Avalista() As String
        Get
            Return _Avalista
        End Get
        Set(ByVal value As String)
            _Avalista = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Avalista"))
        End Set
    End Property

#Region "INotifyPropertyChanged Members"

    ''' <summary>
    ''' The event is raised with RaiseEvent directly, so nothing happens when no handler is
    ''' attached. Handlers run synchronously inside the setter, in the order the notifications are
    ''' raised: the property's own name first, then its address line.
    ''' </summary>
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

#End Region

End Class
