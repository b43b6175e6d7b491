''' <summary>
''' Tipos de cobrança por banco; os valores são os códigos de Lista_Tipos em
''' Classe_Boleto_Campos_Config, passados a Tipo_Selecionado.
''' </summary>
Public Enum TipoCobrancaSicoobBancoob
    Com_Registro = 101
    Sem_Registro = 102
    Garantia_Caucionada = 303
End Enum

Public Enum TipoCobrancaHsbc
    ''' <summary>Carteira CNR - Não Registrada.</summary>
    CNR = 1
    ''' <summary>Carteira CSB - Registrada (duplicata mercantil).</summary>
    DM = 2
End Enum

Public Enum TipoCobrancaSantander
    ''' <summary>Carteira 101 - ECR - Com Registro.</summary>
    Cobranca_Simples = 101
    ''' <summary>Carteira 102 - CSR - Sem Registro.</summary>
    Sem_Registro = 102
    ''' <summary>Carteira 201 - RCR - Penhor Com Registro.</summary>
    Penhor = 201
End Enum

Public Enum TipoCobrancaItau
    ''' <summary>Nosso Número de 15 dígitos, carteiras 107, 122, 142, 143, 196, 198.</summary>
    CNR = 1
    ''' <summary>Nosso Número de 8 dígitos, carteiras 126, 131, 146, 150, 168.</summary>
    Carteiras_Especiais = 2
    ''' <summary>Nosso Número de 8 dígitos, demais carteiras.</summary>
    Demais_Carteiras = 3
End Enum

Public Enum TipoCobrancaSafra
    ''' <summary>Carteira 1 - emitida pelo banco.</summary>
    Emitida_Banco = 1
    ''' <summary>Carteira 2 - eletrônica, emitida pelo cedente.</summary>
    Com_Registro = 2
    ''' <summary>Carteira 4 - Express, emitida pelo cedente.</summary>
    Express = 4
End Enum
