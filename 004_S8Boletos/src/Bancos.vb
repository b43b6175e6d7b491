''' <summary>
''' Bancos suportados; o código é o número do banco na compensação, o mesmo que nomeia o logo
''' nos recursos (_001 ... _756).
''' </summary>
Public Enum Bancos
    ''' <summary>
    ''' Vazio, with value 0 and an empty description, is the no-bank entry: lists skip entries with
    ''' an empty name, and it gets no logo.
    ''' </summary>
    <ComponentModel.Description("")> _
    Vazio = 0
    ''' <summary>
    ''' Each value is the bank number, and each description begins with that number padded to three
    ''' digits. For example, 1 becomes "001 - ", which the tests check.
    ''' </summary>
    <ComponentModel.Description("001 - Banco do Brasil")> _
    BANCO_DO_BRASIL = 1
    <ComponentModel.Description("021 - Banestes")> _
    BANESTES = 21
    <ComponentModel.Description("033 - Santander Banespa")> _
    SANTANDER_BANESPA = 33
    <ComponentModel.Description("041 - Banrisul")> _
    BARINSUL = 41
    <ComponentModel.Description("104 - Caixa Econômica Federal")> _
    CAIXA_ECONOMICA_FEDERAL = 104
    <ComponentModel.Description("237 - Bradesco")> _
    BRADESCO = 237
    <ComponentModel.Description("341 - Itaú")> _
    ITAU = 341
    <ComponentModel.Description("389 - Mercantil do Brasil")> _
    MERCANTIL = 389
    <ComponentModel.Description("399 - HSBC")> _
    HSBC = 399
    <ComponentModel.Description("422 - Safra")> _
    SAFRA = 422
    <ComponentModel.Description("745 - Citibank")> _
    CITIBANK = 745
    <ComponentModel.Description("748 - Sicredi")> _
    SICREDI = 748
    <ComponentModel.Description("756 - Sicoob / Bancoob")> _
    SICOOB_BANCOOB = 756
End Enum
