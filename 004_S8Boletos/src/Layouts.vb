''' <summary>
''' Names layout choices, Boleto or Carnê in versions v01 and v02, whose Description text
''' Ler_Decricao returns for display.
''' </summary>
Public Enum Layouts
    <ComponentModel.Description("")> _
    Vazio = 0
    <ComponentModel.Description("v01: Boleto")> _
    Boleto_v01 = 1
    <ComponentModel.Description("v01: Carnê")> _
    Carne_v01 = 2
    <ComponentModel.Description("v02: Boleto")> _
    Boleto_v02 = 3
    <ComponentModel.Description("v02: Carnê")> _
    Carne_v02 = 4
End Enum
