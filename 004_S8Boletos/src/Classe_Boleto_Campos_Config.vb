' Holds one bank's list of selectable boleto types and a set of numeric and text settings that
' depend on the bank and on the chosen type, and publishes changes through INotifyPropertyChanged.
' The constructor fixes the bank, fills the type list with description texts and overrides some of
' the field defaults declared further down. Mudar_Tipo_Selecionado then stores the chosen code
' and, for some banks, recomputes settings and raises PropertyChanged for each one it may have
' touched. All public properties are read-only, so those two members are the only way the values
' change. Tipo_Selecionado_Texto works only after Mudar_Tipo_Selecionado has been called with a
' code that is a key of Lista_Tipos.
Imports System.ComponentModel

Public Class Classe_Boleto_Campos_Config
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Fixed by the constructor, and it selects which branch of Mudar_Tipo_Selecionado runs.
    ''' </summary>
    Private _Banco As Bancos

    ''' <summary>
    ''' Starts at 0, which no bank's list uses as a key, so Tipo_Selecionado_Texto throws
    ''' KeyNotFoundException until a listed code is chosen.
    ''' </summary>
    Private _Tipo As Integer

    ''' <summary>
    ''' Keys are the codes later passed to Mudar_Tipo_Selecionado and need not match the number
    ''' inside the text: Mercantil's key 3 carries the text starting "2 - Sem desconto".
    ''' </summary>
    Private _Lista_Tipos As New Dictionary(Of Integer, String)

    ''' <summary>
    ''' Field initializers run before this body, so each assignment here replaces a default for this
    ''' bank only. A Bancos value with no Case leaves the list empty and every default in place. No
    ''' PropertyChanged is raised here. For example, BANESTES ends with tAgencia 4 (default),
    ''' oAgencia False, tCarteira 0 (default), tCedente 11, tNN 8, tExtra 0 and nExtra empty.
    ''' </summary>
    Sub New(ByVal Banco As Bancos)
        _Banco = Banco
        Select Case _Banco
            Case Bancos.BANCO_DO_BRASIL
                _Lista_Tipos.Add(1, "v01: Convênio de 4 dígitos, Nosso Número de 7 dígitos.")
                _Lista_Tipos.Add(2, "v01: Convênio de 6 dígitos, Nosso Número de 5 dígitos.")
                _Lista_Tipos.Add(3, "v01: Convênio de 6 dígitos, Nosso Número de 17 dígitos, Carteira 16.")
                _Lista_Tipos.Add(4, "v01: Convênio de 6 dígitos, Nosso Número de 17 dígitos, Carteira 18.")
                _Lista_Tipos.Add(5, "v01: Convênio de 7 dígitos, Nosso Número de 10 dígitos.")
                ' tNN and tExtra stay at their defaults of 0 here and are only filled in once
                ' Mudar_Tipo_Selecionado picks one of the five types.
                _tCedente = 8
                _tCarteira = 2
                _nExtra = "Convênio"
            Case Bancos.BANESTES
                _Lista_Tipos.Add(1, "v01: Cobrança 1 - Simples.")
                _Lista_Tipos.Add(2, "v01: Cobrança 2 - Sem registro.")
                _Lista_Tipos.Add(3, "v01: Cobrança 3 - Caucionada.")
                _Lista_Tipos.Add(4, "v01: Cobrança 4 - Com registro.")
                _Lista_Tipos.Add(5, "v01: Cobrança 5 - Com registro.")
                _Lista_Tipos.Add(6, "v01: Cobrança 6 - Com registro.")
                _Lista_Tipos.Add(7, "v01: Cobrança 7 - Com registro.")
                _oAgencia = False
                _tCedente = 11
                _tNN = 8
            Case Bancos.SANTANDER_BANESPA
                _Lista_Tipos.Add(101, "v01: Carteira 101 - ECR - Com Registro.")
                _Lista_Tipos.Add(102, "v01: Carteira 102 - CSR - Sem Registro.")
                _Lista_Tipos.Add(201, "v01: Carteira 201 - RCR - Penhor Com Registro.")

                _oAgencia = False
                _tNN = 12
                _nExtra = "IOS (%)"
                _tExtra = 1
            Case Bancos.BARINSUL
                _Lista_Tipos.Add(1, "v01")
                _tNN = 8
            Case Bancos.CAIXA_ECONOMICA_FEDERAL
                _Lista_Tipos.Add(82, "v01: Carteira SICOB 8/2 - Sem Registro, Nosso Número 11 dígitos (08 livres).")
                _Lista_Tipos.Add(8, "v01: Carteira SICOB 8   - Sem Registro, Nosso Número 16 dígitos (14 livres).")
                _Lista_Tipos.Add(9, "v01: Carteira SICOB 9   - Com Registro, Nosso Número 11 dígitos (09 livres).")
                _Lista_Tipos.Add(14, "v01: Carteira SIGCB 1/4 - Com Registro, Nosso Número 17 dígitos (15 livres).")
                _Lista_Tipos.Add(24, "v01: Carteira SIGCB 2/4 - Sem Registro, Nosso Número 17 dígitos (15 livres).")

                ' tNN stays 0 until a type is selected, and selecting any listed code other than 8
                ' also replaces this tCedente of 5.
                _tCedente = 5
            Case Bancos.BRADESCO
                _Lista_Tipos.Add(1, "v01")
                _tNN = 11
                _tCarteira = 2
            Case Bancos.ITAU
                _Lista_Tipos.Add(1, "v01: Nosso Números de 15 dígitos, Carteiras 107, 122, 142, 143, 196, 198.")
                _Lista_Tipos.Add(2, "v01: Nosso Números de 08 dígitos, Carteiras 126, 131, 146, 150, 168.")
                _Lista_Tipos.Add(3, "v01: Nosso Números de 08 dígitos, demais Carteiras.")
                _tCedente = 5
                _tCarteira = 3
            Case Bancos.MERCANTIL
                _Lista_Tipos.Add(1, "v01: 0 - Com desconto.")
                _Lista_Tipos.Add(3, "v01: 2 - Sem desconto.")
                _tCedente = 9
                _tNN = 10
            Case Bancos.HSBC
                _Lista_Tipos.Add(1, "v01: Carteira CNR - Não Registrada.")
                _Lista_Tipos.Add(2, "v01: Carteira CSB - Registrada.")
            Case Bancos.SAFRA
                _Lista_Tipos.Add(1, "v01: Carteira 1 - Emitada (Nosso Número 8 dígitos) pelo Banco.")
                _Lista_Tipos.Add(2, "v01: Carteira 2 - Eletrônica (Nosso Número 8 dígitos) emitida pelo cedente.")
                _Lista_Tipos.Add(4, "v01: Carteira 4 - Express (Nosso Número 17 dígitos) emitida pelo cedente.")
                _tAgencia = 5
                _tCedente = 6
            Case Bancos.CITIBANK
                _Lista_Tipos.Add(1, "v01")
                _oAgencia = False
                _tCedente = 9
                _tNN = 11
                _tCarteira = 3
            Case Bancos.SICREDI
                _Lista_Tipos.Add(11, "v01: Carteira 11 - Com Registro Simples.")
                _Lista_Tipos.Add(12, "v01: Carteira 12 - Com Registro Caucionada.")
                _Lista_Tipos.Add(13, "v01: Carteira 13 - Com Registro Descontada.")
                _Lista_Tipos.Add(31, "v01: Carteira 31 - Sem Registro Simples.")
                _Lista_Tipos.Add(32, "v01: Carteira 32 - Sem Registro Caucionada.")
                _Lista_Tipos.Add(33, "v01: Carteira 33 - Sem Registro Descontada.")
                _tCedente = 5
                _tNN = 5
                _nExtra = "Posto"
                _tExtra = 2
            Case Bancos.SICOOB_BANCOOB
                _Lista_Tipos.Add(101, "v01: Carteira 1, Modalidade 01 - Simples Com Registro.")
                _Lista_Tipos.Add(102, "v01: Carteira 1, Modalidade 02 - Simples Sem Registro.")
                _Lista_Tipos.Add(303, "v01: Carteira 3, Modalidade 03 - Garantia Caucionada.")

                _tNN = 7
        End Select
    End Sub

    ''' <summary>
    ''' The code is stored even if it is not a key of Lista_Tipos. Banks whose Case is empty keep
    ''' their constructor values and raise no event at all. No bank raises PropertyChanged for
    ''' Tipo_Selecionado_Codigo or Tipo_Selecionado_Texto.
    ''' </summary>
    Public Sub Mudar_Tipo_Selecionado(ByVal Tipo As Integer)
        _Tipo = Tipo
        Select Case _Banco
            Case Bancos.BANCO_DO_BRASIL
                ' Reset first so that leaving type 3 or 4, which zero tCarteira, restores 2. An
                ' unlisted code keeps the previous tExtra and tNN but still gets tCarteira 2 and
                ' all three notifications.
                _tCarteira = 2
                Select Case _Tipo
                    ' The numbers mirror the description texts: type 1 names a 4-digit Convênio
                    ' and a 7-digit Nosso Número, giving tExtra 4 and tNN 7, while type 5 gives 7
                    ' and 10.
                    Case 1
                        _tExtra = 4
                        _tNN = 7
                    Case 2
                        _tExtra = 6
                        _tNN = 5
                    Case 3
                        _tExtra = 6
                        _tNN = 17
                        _tCarteira = 0
                    Case 4
                        _tExtra = 6
                        _tNN = 17
                        _tCarteira = 0
                    Case 5
                        _tExtra = 7
                        _tNN = 10
                End Select
                Envia_Propriedade_Alterada("tExtra")
                Envia_Propriedade_Alterada("tNN")
                Envia_Propriedade_Alterada("tCarteira")
            Case Bancos.BANESTES


            Case Bancos.SANTANDER_BANESPA


            Case Bancos.BARINSUL

            Case Bancos.CAIXA_ECONOMICA_FEDERAL
                ' tNN equals the count of free digits in each description. Code 82 ("08 livres")
                ' gives tNN 8 with tCedente 15, and code 14 or 24 ("15 livres") gives 15 with
                ' tCedente 6. Unlisted codes leave both values unchanged but still notify.
                Select Case _Tipo
                    Case 8
                        _tCedente = 5
                        _tNN = 14
                    Case 82
                        _tCedente = 15
                        _tNN = 8
                    Case 9
                        _tCedente = 15
                        _tNN = 9
                    Case 14, 24
                        _tCedente = 6
                        _tNN = 15
                End Select
                Envia_Propriedade_Alterada("tCedente")
                Envia_Propriedade_Alterada("tNN")
            Case Bancos.BRADESCO
            Case Bancos.ITAU
                ' Every code other than 1, listed or not, gets 8; only code 1, whose text names 15
                ' digits, gets 15.
                _tNN = 8
                If _Tipo = 1 Then
                    _tNN = 15
                End If
                Envia_Propriedade_Alterada("tNN")
            Case Bancos.MERCANTIL
            Case Bancos.HSBC
                ' Code 1 gets 13, and every other code, including 2, gets 10.
                _tNN = 10
                If _Tipo = 1 Then
                    _tNN = 13
                End If
                Envia_Propriedade_Alterada("tNN")
            Case Bancos.SAFRA
                ' Code 4 turns oAgencia off and codes 1 and 2 turn it back on, so switching
                ' between types is reversible, while tAgencia stays at the constructor's 5. Any
                ' other code keeps the previous three values yet still raises all three events.
                If _Tipo = 4 Then
                    _tCedente = 6
                    _tNN = 17
                    _oAgencia = False
                ElseIf _Tipo = 1 Or _Tipo = 2 Then
                    _tCedente = 9
                    _tNN = 8
                    _oAgencia = True
                End If
                Envia_Propriedade_Alterada("tCedente")
                Envia_Propriedade_Alterada("tNN")
                Envia_Propriedade_Alterada("oAgencia")
            Case Bancos.CITIBANK

            Case Bancos.SICREDI


            Case Bancos.SICOOB_BANCOOB

        End Select
    End Sub

    ''' <summary>
    ''' Returns the internal dictionary itself, so a caller that adds or removes entries changes
    ''' what Tipo_Selecionado_Texto can look up.
    ''' </summary>
    ReadOnly Property Lista_Tipos As Dictionary(Of Integer, String)
        Get
            Return _Lista_Tipos
        End Get
    End Property

    ReadOnly Property Tipo_Selecionado_Codigo As Integer
        Get
            Return _Tipo
        End Get
    End Property

    ''' <summary>
    ''' Indexes the dictionary directly, so a _Tipo that is not a key throws KeyNotFoundException
    ''' instead of returning an empty text.
    ''' </summary>
    ReadOnly Property Tipo_Selecionado_Texto As String
        Get
            Return _Lista_Tipos(_Tipo)
        End Get
    End Property

    ''' <summary>
    ''' These defaults apply to every bank the constructor does not override; SAFRA is the only bank
    ''' that changes this one, setting it to 5.
    ''' </summary>
    Private _tAgencia As UShort = 4
    ReadOnly Property tAgencia As UShort
        Get
            Return _tAgencia
        End Get
    End Property

    ''' <summary>
    ''' Cleared by the constructor for BANESTES, SANTANDER_BANESPA and CITIBANK; SAFRA toggles it
    ''' per type in Mudar_Tipo_Selecionado.
    ''' </summary>
    Private _oAgencia As Boolean = True
    ReadOnly Property oAgencia As Boolean
        Get
            Return _oAgencia
        End Get
    End Property

    Private _tCarteira As UShort = 0
    ReadOnly Property tCarteira As UShort
        Get
            Return _tCarteira
        End Get
    End Property

    ''' <summary>
    ''' The default 7 remains for SANTANDER_BANESPA, BARINSUL, BRADESCO, HSBC and SICOOB_BANCOOB,
    ''' the banks whose constructor branch does not set it.
    ''' </summary>
    Private _tCedente As UShort = 7
    ReadOnly Property tCedente As UShort
        Get
            Return _tCedente
        End Get
    End Property

    ''' <summary>
    ''' Stays 0 for BANCO_DO_BRASIL, CAIXA_ECONOMICA_FEDERAL, ITAU, HSBC and SAFRA until
    ''' Mudar_Tipo_Selecionado runs.
    ''' </summary>
    Private _tNN As UShort = 0
    ReadOnly Property tNN As UShort
        Get
            Return _tNN
        End Get
    End Property

    ''' <summary>
    ''' Set to 1 for SANTANDER_BANESPA, to 2 for SICREDI and per type for BANCO_DO_BRASIL, which are
    ''' the same three banks that give nExtra a non-empty text.
    ''' </summary>
    Private _tExtra As UShort = 0
    ReadOnly Property tExtra As UShort
        Get
            Return _tExtra
        End Get
    End Property

    Private _nExtra As String = ""
    ReadOnly Property nExtra As String
        Get
            Return _nExtra
        End Get
    End Property

    ''' <summary>
    ''' The name must match a property above exactly, because listeners compare on it; RaiseEvent
    ''' with no handlers attached does nothing.
    ''' </summary>
    Sub Envia_Propriedade_Alterada(ByVal Propriedade As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(Propriedade))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
End Class
