''' <summary>
''' Classe Para Gerar Itens de Combo
''' </summary>
''' <remarks></remarks>
Public Class Enum_Combo

    ''' <summary>
    ''' Returning Nome makes a combo box or list show the name, while Codigo, Valor and Adicional
    ''' stay on the selected item.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Nome
    End Function

    Private _Codigo As Object
    Public Property Codigo() As Object
        Get
            Return _Codigo
        End Get
        Set(ByVal value As Object)
            _Codigo = value
        End Set
    End Property

    Private _Nome As String
    Public Property Nome() As String
        Get
            Return _Nome
        End Get
        Set(ByVal value As String)
            _Nome = value
        End Set
    End Property

    ''' <summary>
    ''' Gera_Lista_Enumerador stores the enum member itself here, and puts the DescriptionAttribute
    ''' object in Codigo.
    ''' </summary>
    Private _Valor As Object
    Public Property Valor() As Object
        Get
            Return _Valor
        End Get
        Set(ByVal value As Object)
            _Valor = value
        End Set
    End Property

    Private _Adicional As Object
    Public Property Adicional() As Object
        Get
            Return _Adicional
        End Get
        Set(ByVal value As Object)
            _Adicional = value
        End Set
    End Property

End Class
