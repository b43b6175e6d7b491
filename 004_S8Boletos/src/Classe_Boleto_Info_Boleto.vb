' Holds the data of one boleto as properties that listeners can observe: each setter stores the
' value and raises PropertyChanged with its own property name. No setter validates, compares
' against the old value or recomputes another value, so an unchanged assignment still notifies.
' Amounts such as Valor_Documento are not derived from Quantidade or Valor_Unitario here. The only
' derived value is Parcela_Texto, built from Parcela_Numero and Parcela_Total, whose setters also
' announce it. Several fields start with fixed defaults, while Numero_Documento, Nosso_Numero and
' Quantidade start as Nothing.
Imports System.ComponentModel

Public Class Classe_Boleto_Info_Boleto
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Has no initializer, so it starts at 0, and nothing here keeps it unique across boletos.
    ''' </summary>
    Private _Boleto_Ordem As Integer
    Public Property Boleto_Ordem As Integer
        Get
            Return _Boleto_Ordem
        End Get
        Set(value As Integer)
            _Boleto_Ordem = value
            ' The name passed must stay identical to the property name: a typo still compiles, but
            ' listeners matching on the name never see the change.
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Boleto_Ordem"))
        End Set
    End Property

    Private _Numero_Documento As String
    Public Property Numero_Documento As String
        Get
            Return _Numero_Documento
        End Get
        Set(value As String)
            _Numero_Documento = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Numero_Documento"))
        End Set
    End Property


    ''' <summary>
    ''' Kept as free text; this class does not compare it with any length setting.
    ''' </summary>
    Private _Nosso_Numero As String
    Public Property Nosso_Numero As String
        Get
            Return _Nosso_Numero
        End Get
        Set(value As String)
            _Nosso_Numero = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Nosso_Numero"))
        End Set
    End Property

    ''' <summary>
    ''' A String, unlike the Decimal amounts below, so no numeric check happens when it is set.
    ''' </summary>
    Private _Quantidade As String
    Public Property Quantidade As String
        Get
            Return _Quantidade
        End Get
        Set(value As String)
            _Quantidade = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Quantidade"))
        End Set
    End Property

    ''' <summary>
    ''' This and the other Decimal amounts have no initializer and start at 0.
    ''' </summary>
    Private _Valor_Unitario As Decimal
    Public Property Valor_Unitario As Decimal
        Get
            Return _Valor_Unitario
        End Get
        Set(value As Decimal)
            _Valor_Unitario = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Valor_Unitario"))
        End Set
    End Property

    Private _Valor_Documento As Decimal
    Public Property Valor_Documento As Decimal
        Get
            Return _Valor_Documento
        End Get
        Set(value As Decimal)
            _Valor_Documento = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Valor_Documento"))
        End Set
    End Property

    Private _Valor_Desconto As Decimal
    Public Property Valor_Desconto As Decimal
        Get
            Return _Valor_Desconto
        End Get
        Set(value As Decimal)
            _Valor_Desconto = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Valor_Desconto"))
        End Set
    End Property

    Private _Valor_Acrescimo As Decimal
    Public Property Valor_Acrescimo As Decimal
        Get
            Return _Valor_Acrescimo
        End Get
        Set(value As Decimal)
            _Valor_Acrescimo = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Valor_Acrescimo"))
        End Set
    End Property

    Private _Valor_Cobrado As Decimal
    Public Property Valor_Cobrado As Decimal
        Get
            Return _Valor_Cobrado
        End Get
        Set(value As Decimal)
            _Valor_Cobrado = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Valor_Cobrado"))
        End Set
    End Property

    Private _Valor_Outras As Decimal
    Public Property Valor_Outras As Decimal
        Get
            Return _Valor_Outras
        End Get
        Set(value As Decimal)
            _Valor_Outras = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Valor_Outras"))
        End Set
    End Property

    Private _Valor_Mora_Multa As Decimal
    Public Property Valor_Mora_Multa As Decimal
        Get
            Return _Valor_Mora_Multa
        End Get
        Set(value As Decimal)
            _Valor_Mora_Multa = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Valor_Mora_Multa"))
        End Set
    End Property

    ''' <summary>
    ''' Evaluated once when the instance is created, so it carries that moment's local time of day
    ''' as well as the date and does not advance afterwards.
    ''' </summary>
    Private _Data_Documento As Date = Date.Now
    Public Property Data_Documento As Date
        Get
            Return _Data_Documento
        End Get
        Set(value As Date)
            _Data_Documento = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Data_Documento"))
        End Set
    End Property


    ''' <summary>
    ''' Nullable, so it stays Nothing until assigned.
    ''' </summary>
    Private _Data_Vencimento As Date?
    Public Property Data_Vencimento As Date?
        Get
            Return _Data_Vencimento
        End Get
        Set(value As Date?)
            _Data_Vencimento = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Data_Vencimento"))
        End Set
    End Property

    Private _Demonstrativo As String = ""
    Public Property Demonstrativo As String
        Get
            Return _Demonstrativo
        End Get
        Set(value As String)
            _Demonstrativo = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Demonstrativo"))
        End Set
    End Property

    Private _Instrucoes As String = ""
    Public Property Instrucoes As String
        Get
            Return _Instrucoes
        End Get
        Set(value As String)
            _Instrucoes = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Instrucoes"))
        End Set
    End Property

    ''' <summary>
    ''' Also Nothing until assigned; nothing in this class ties it to Situacao.
    ''' </summary>
    Private _Data_Pagamento As Date?
    Public Property Data_Pagamento As Date?
        Get
            Return _Data_Pagamento
        End Get
        Set(value As Date?)
            _Data_Pagamento = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Data_Pagamento"))
        End Set
    End Property

    ''' <summary>
    ''' Starts at 0 and accepts any integer without a range check.
    ''' </summary>
    Private _Situacao As Integer = 0
    Public Property Situacao As Integer
        Get
            Return _Situacao
        End Get
        Set(value As Integer)
            _Situacao = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Situacao"))
        End Set
    End Property

    ''' <summary>
    ''' This default text stays until a caller replaces it; the setter also accepts Nothing or an
    ''' empty string.
    ''' </summary>
    Private _Local_Pagamento As String = "Até o vencimento pagável em qualquer banco do sistema de compensação"
    Public Property Local_Pagamento As String
        Get
            Return _Local_Pagamento
        End Get
        Set(value As String)
            _Local_Pagamento = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Local_Pagamento"))
        End Set
    End Property

    ''' <summary>
    ''' Aceite, Especie_Documento and Moeda_Nome likewise start with fixed texts that any assignment
    ''' overwrites unchecked.
    ''' </summary>
    Private _Aceite As String = "N"
    Public Property Aceite As String
        Get
            Return _Aceite
        End Get
        Set(value As String)
            _Aceite = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Aceite"))
        End Set
    End Property

    Private _Especie_Documento As String = "RC"
    Public Property Especie_Documento As String
        Get
            Return _Especie_Documento
        End Get
        Set(value As String)
            _Especie_Documento = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Especie_Documento"))
        End Set
    End Property

    Private _Moeda_Nome As String = "R$"
    Public Property Moeda_Nome As String
        Get
            Return _Moeda_Nome
        End Get
        Set(value As String)
            _Moeda_Nome = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Moeda_Nome"))
        End Set
    End Property

    Private _Uso_Banco As String = ""
    Public Property Uso_Banco As String
        Get
            Return _Uso_Banco
        End Get
        Set(value As String)
            _Uso_Banco = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Uso_Banco"))
        End Set
    End Property

    Private _Codigo_Baixa As String = ""
    Public Property Codigo_Baixa As String
        Get
            Return _Codigo_Baixa
        End Get
        Set(value As String)
            _Codigo_Baixa = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Codigo_Baixa"))
        End Set
    End Property

    ''' <summary>
    ''' Parcela_Texto is announced too because it reads this field.
    ''' </summary>
    Private _Parcela_Numero As Integer = 1
    Public Property Parcela_Numero As Integer
        Get
            Return _Parcela_Numero
        End Get
        Set(value As Integer)
            _Parcela_Numero = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Parcela_Numero"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Parcela_Texto"))
        End Set
    End Property

    ''' <summary>
    ''' While this stays 0, Parcela_Texto is an empty string even though Parcela_Numero defaults to
    ''' 1.
    ''' </summary>
    Private _Parcela_Total As Integer = 0
    Public Property Parcela_Total As Integer
        Get
            Return _Parcela_Total
        End Get
        Set(value As Integer)
            _Parcela_Total = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Parcela_Total"))
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Parcela_Texto"))
        End Set
    End Property

    ''' <summary>
    ''' Only the total is checked against 0, so a Parcela_Numero above the total is still printed as
    ''' given.
    ''' </summary>
    ReadOnly Property Parcela_Texto As String
        Get
            If _Parcela_Total = 0 Then
                Return ""
            Else
                ' Right keeps the last two characters of the padded number: Parcela_Numero 3 and
                ' Parcela_Total 12 give "003" -> "03" and "0012" -> "12", so the result is "Parc.
                ' 03 de 12". A value of 123 becomes "23", and -1 becomes "00-1" -> "-1".
                Return "Parc. " + Right("00" & _Parcela_Numero, 2) + " de " + Right("00" & _Parcela_Total, 2)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Starts at 9 and, like Situacao, is stored and announced without a range check.
    ''' </summary>
    Private _Moeda As Integer = 9
    Public Property Moeda As Integer
        Get
            Return _Moeda
        End Get
        Set(value As Integer)
            _Moeda = value
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("Moeda"))
        End Set
    End Property

    ''' <summary>
    ''' Declared with Implements so that every RaiseEvent above reaches INotifyPropertyChanged
    ''' listeners.
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
