''' <summary>
''' Classe de Atributo extendido para enumeradores
''' </summary>
''' <remarks></remarks>
Public Class EnumeradorAttribute
    Inherits System.Attribute

    ''' <summary>
    ''' Backing fields for the three values an enum member can carry through this attribute.
    ''' </summary>
    Private _Codigo As Object
    Private _Nome As String
    Private _Adicional As Object


    Public Property Codigo() As Object
        Get
            Return _Codigo
        End Get
        Set(ByVal value As Object)
            _Codigo = value
        End Set
    End Property

    Public Property Nome() As String
        Get
            Return _Nome
        End Get
        Set(ByVal value As String)
            _Nome = value
        End Set
    End Property

    Public Property Adicional() As Object
        Get
            Return _Adicional
        End Get
        Set(ByVal value As Object)
            _Adicional = value
        End Set
    End Property


    ''' <param name="Codigo"> Código</param>
    ''' <param name="Nome">Nome</param>
    ''' <param name="Adicional">Campo Adicional</param>
    Public Sub New(Optional ByVal Codigo As Object = "", Optional ByVal Nome As String = "", Optional ByVal Adicional As Object = Nothing)
        ' All parameters are optional, so a bare attribute leaves Codigo as "", Nome as "" and
        ' Adicional as Nothing.
        Me.Codigo = Codigo
        Me.Nome = Nome
        Me.Adicional = Adicional
    End Sub

End Class
