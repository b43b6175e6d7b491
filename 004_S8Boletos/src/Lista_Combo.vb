''' <summary>
''' Lista de Itens de Combo Extendido 
''' </summary>
''' <remarks></remarks>
Public Class Lista_Combo
    Inherits List(Of Enum_Combo)
End Class
