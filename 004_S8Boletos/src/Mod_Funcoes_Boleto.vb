Module Mod_Funcoes_Boleto

    ''=========================================================================================
    '' Descrição: Calcula o Módulo 10 de uma sequência numérica
    ''=========================================================================================
    '' Parâmetros: String Valor : sequência a ser calculada
    ''=========================================================================================
    '' Retorno: Int : resultado do módulo 10
    ''=========================================================================================
    Public Function Modulo10(ByVal valor As String) As Integer

        ' Empty input returns -1, which is outside the 0 to 9 range of real results, so callers
        ' can tell it apart. Any non-digit character makes Int32.Parse throw.
        If valor.Length = 0 Then Return "-1"

        Dim multiplicador, parcial, total, i As Integer

        total = 0
        ' An odd length starts at weight 2 and an even length at weight 1, so the rightmost digit
        ' always gets weight 2 and the weights alternate leftwards from there.
        multiplicador = (valor.Length Mod 2) + 1

        For i = 0 To valor.Length - 1
            parcial = Int32.Parse(valor.Substring(i, 1)) * multiplicador
            ' A two-digit product is replaced by the sum of its digits, e.g. 7 * 2 = 14 becomes 1
            ' + 4 = 5.
            If parcial > 9 Then parcial = (parcial \ 10) + (parcial Mod 10)
            total += parcial
            multiplicador = IIf(multiplicador = 2, 1, 2)
        Next

        ' The outer Mod 10 turns a total that is already a multiple of 10 into 0 instead of 10.
        ' Example "123": 1*2 + 2*1 + 3*2 = 10, so the result is 0.
        Return (10 - (total Mod 10)) Mod 10

    End Function

    ''=========================================================================================
    '' Descrição: Monta e calcula o Módulo 11 de uma sequência numérica, usando uma cadeia fixa
    ''=========================================================================================
    '' Parâmetros: String () Sequência : sequência numérica a ser calculada
    ''             String Base Fixa : Base fixa a ser utilizada no cálculo
    ''=========================================================================================
    '' Retorno: Int : resultado do cálculo do Módulo 11
    ''=========================================================================================
    Public Function Modulo11_BaseFixa(ByVal Sequencia As String, ByVal BaseFixa As String) As Integer

        Dim sequenciaBase As String
        Dim parcial, total, cont, resto As Integer

        total = 0

        ' An empty base would also keep the repeat loop below from ever ending.
        If BaseFixa.Length = 0 Then
            Throw New Exception("Informe a BaseFixa.")
        End If

        ' Repete a base até a sequencia
        sequenciaBase = BaseFixa
        ' The repeated base ends up longer than Sequencia, so every position has a weight. Weights
        ' are applied from the left here, unlike in Modulo11Total.
        Do While Sequencia.Length >= sequenciaBase.Length
            sequenciaBase &= BaseFixa
        Loop

        For cont = 0 To Sequencia.Length - 1
            ' The weight character is converted to a number implicitly.
            parcial = Integer.Parse(Sequencia.Substring(cont, 1)) * sequenciaBase.Substring(cont, 1)
            total += parcial
        Next

        resto = total Mod 11

        ' Remainders 0 and 1 both give 0. Example "12" with base "21": 1*2 + 2*1 = 4, remainder 4,
        ' result 7.
        If (resto > 1) Then
            Modulo11_BaseFixa = 11 - resto
        Else
            Modulo11_BaseFixa = 0
        End If

    End Function

    ''=========================================================================================
    '' Descrição: Calcula o Módulo 11 de uma sequência numérica com vários parâmetros
    ''=========================================================================================
    '' Parâmetros: String Sequência : sequência numérica a ser calculada
    ''             Int NumBase : número base para o cálculo
    ''             Boolean ComeçarPelaBase : Se o cálculo deve iniciar pela base (ou pelo 2)
    ''             Int Resto_Se_Zero : Número caso o resto seja 0
    ''             Int Resto_Se_Um : Número caso o resto seja 1
    ''             Int Resto_Se_Dez : Número caso o resto seja dez
    ''             Boolean Apenas_Resto : Define se apenas o resto do cálculo será retornado
    ''=========================================================================================
    '' Retorno: Int : resultado do cálculo do Módulo 11
    ''=========================================================================================
    Public Function Modulo11Total(ByVal Sequencia As String, ByVal NumBase As Integer, _
        Optional ByVal ComecarPelaBase As Boolean = False, Optional ByVal Resto_Se_Zero As Integer = 11, _
        Optional ByVal Resto_Se_Um As Integer = 10, Optional ByVal Resto_Se_Dez As Integer = 1, _
        Optional ByVal Apenas_Resto As Boolean = False) As Integer

        Dim Multiplicador As Integer = 0
        Dim Parcial As Integer = 2
        Dim pResto As Integer
        Dim pTotal As Integer = 0

        ' Weights are taken from the rightmost digit, cycling 2, 3 .. NumBase, 2 ... With
        ' ComecarPelaBase they cycle NumBase .. 2, NumBase ... instead.
        If ComecarPelaBase Then
            Parcial = NumBase
        End If

        For Multiplicador = Sequencia.Length - 1 To 0 Step -1
            pTotal += Int32.Parse(Sequencia.Substring(Multiplicador, 1)) * Parcial

            If ComecarPelaBase Then
                Parcial -= 1
                If Parcial < 2 Then Parcial = NumBase
            Else
                Parcial += 1
                If Parcial > NumBase Then Parcial = 2
            End If
        Next

        pResto = pTotal Mod 11

        ' Remainders 0, 1 and 10 return the given replacements unchanged, and Apenas_Resto only
        ' affects the other remainders. Example "123" with NumBase 9: 3*2 + 2*3 + 1*4 = 16,
        ' remainder 5, result 6.
        If pResto = 0 Then
            Return Resto_Se_Zero
        ElseIf pResto = 1 Then
            Return Resto_Se_Um
        ElseIf pResto = 10 Then
            Return Resto_Se_Dez
        Else
            If Apenas_Resto Then Return pResto
            Return 11 - pResto
        End If
    End Function

    ''=========================================================================================
    '' Descrição: Calcula o Módulo 11 NACIONAL (BB) de uma sequência numérica
    ''=========================================================================================
    '' Parâmetros: String Sequência : sequência numérica a ser calculada
    ''             Int NumBase : número base para o cálculo
    ''             Boolean ComeçarPelaBase : Se o cálculo deve iniciar pela base (ou pelo 2)
    ''             String Resto_Se_Dez : String caso o resto seja 10
    ''=========================================================================================
    '' Retorno: String : resultado do cálculo do Módulo 11 (BB)
    ''=========================================================================================
    Public Function Modulo11Total_BB(ByVal Sequencia As String, ByVal NumBase As Integer, _
        Optional ByVal ComecarPelaBase As Boolean = False, Optional ByVal Resto_Se_Dez As String = "X") As String
        Dim Multiplicador As Integer = 0
        Dim Parcial As Integer = 2
        Dim pResto As Integer
        Dim pTotal As Integer = 0

        If ComecarPelaBase Then
            Parcial = NumBase
        End If

        ' This uses the same weight cycle as Modulo11Total.
        For Multiplicador = Sequencia.Length - 1 To 0 Step -1
            pTotal += Int32.Parse(Sequencia.Substring(Multiplicador, 1)) * Parcial

            If ComecarPelaBase Then
                Parcial -= 1
                If Parcial < 2 Then Parcial = NumBase
            Else
                Parcial += 1
                If Parcial > NumBase Then Parcial = 2
            End If
        Next

        pResto = pTotal Mod 11

        ' Returns the remainder itself, not 11 minus it. Only remainder 10 is replaced, so the
        ' result is "0" to "9" or Resto_Se_Dez.
        If pResto < 10 Then
            Return pResto
        Else
            Return Resto_Se_Dez
        End If
    End Function

    ''=========================================================================================
    '' Descrição: Calcula o Módulo 11 de uma sequência numérica com o Padrão FEBRABAN
    ''=========================================================================================
    '' Parâmetros: String Sequência : sequência numérica a ser calculada
    ''             Int NumBase : número base para o cálculo
    ''=========================================================================================
    '' Retorno: Int : resultado do cálculo do Módulo 11
    ''=========================================================================================
    Public Function Modulo11Padrao(ByVal Sequencia As String, ByVal NumBase As Integer) As Integer
        ' Remainders 0, 1 and 10 all give 1, so the result is always between 1 and 9.
        Return Modulo11Total(Sequencia, NumBase, False, 1, 1, 1, False)
    End Function

    ''=========================================================================================
    '' Descrição: Calcula o Módulo 11 de uma sequência numérica com o Padrão ESPECIAL (BB/CEF)
    ''=========================================================================================
    '' Parâmetros: String Sequência : sequência numérica a ser calculada
    ''             Int NumBase : número base para o cálculo
    ''=========================================================================================
    '' Retorno: Int : resultado do cálculo do Módulo 11
    ''=========================================================================================
    Public Function Modulo11Especial(ByVal Sequencia As String, ByVal NumBase As Integer) As Integer
        ' Remainders 0 and 1 give 0, and remainder 10 gives 1.
        Return Modulo11Total(Sequencia, NumBase, False, 0, 0, 1, False)
    End Function

    ''=========================================================================================
    '' Descrição: Calcula o Módulo 11 de uma sequência numérica com o Padrão ESPECIAL (BB)
    ''=========================================================================================
    '' Parâmetros: String Sequência : sequência numérica a ser calculada
    ''             Int NumBase : número base para o cálculo
    ''=========================================================================================
    '' Retorno: String : resultado do cálculo do Módulo 11
    ''=========================================================================================
    Public Function Modulo11Especial_BB(ByVal Sequencia As String, ByVal NumBase As Integer) As String
        ' Weights start at NumBase and count down. The raw remainder is returned, with 10 shown as
        ' "X".
        Return Modulo11Total_BB(Sequencia, NumBase, True, "X")
    End Function

    ''=========================================================================================
    '' Descrição: Calcula o Módulo 11 de uma sequência numérica com o Padrão HSBC
    ''=========================================================================================
    '' Parâmetros: String Sequência : sequência numérica a ser calculada
    ''=========================================================================================
    '' Retorno: Int : resultado do cálculo do Módulo 11
    ''=========================================================================================
    Public Function Modulo11Negativo(ByVal sequencia As String) As Integer
        ' Weights cycle from 2 to 7. Remainder 1 returns -1, which is not a digit, so callers must
        ' handle it.
        Return Modulo11Total(sequencia, 7, False, 0, -1, 1, False)
    End Function

    ''=========================================================================================
    '' Descrição: Calcula o Módulo 11 de uma sequência numérica com o Padrão Itaú
    ''=========================================================================================
    '' Parâmetros: String Sequência : sequência numérica a ser calculada
    ''             Int NumBase : número base para o cálculo
    ''=========================================================================================
    '' Retorno: Int : resultado do cálculo do Módulo 11
    ''=========================================================================================
    Public Function Modulo11InverteZeroUm(ByVal sequencia As String, ByVal NumBase As Integer) As Integer
        ' Remainder 0 gives 1 and remainder 1 gives 0; remainder 10 gives 1.
        Return Modulo11Total(sequencia, NumBase, False, 1, 0, 1, False)
    End Function

    ''=========================================================================================
    '' Descrição: Calcula o Campo Fator de Vencimento
    ''=========================================================================================
    '' Parâmetros: DateTime DataVencimento : Data Base
    ''=========================================================================================
    '' Retorno: Int : resultado do cálculo do Fator Vencimento
    ''=========================================================================================
    Public Function CalcFatVenc(ByVal DataVencimento As DateTime) As Integer
        Dim CalcResultado As TimeSpan
        ' The factor is the number of whole days since this base date, e.g. 3 July 2000 gives
        ' 1000.
        Dim DatBase As DateTime = New DateTime(1997, 10, 7)

        ' Comparing with Nothing tests for the default DateTime, which gives 0 instead of a day
        ' count.
        If DataVencimento = Nothing Then Return 0
        CalcResultado = DataVencimento.Subtract(DatBase)

        If CalcResultado.Days < 0 OrElse CalcResultado.Days > 9999 Then
            Throw New Exception("Data de vencimento inválida")
        End If

        Return CalcResultado.Days
    End Function

    ''=========================================================================================
    '' Descrição: Formata uma String, Pegando apenas o Tamanho desejado, caso não exista o numero 
    '' de caracteres suficiente, completa com zeros a esquerda
    ''=========================================================================================
    '' Parâmetros: String Conteudo : String a ser tratada
    ''             Int Quantidade : Número de caracteres a serem retornados
    ''             Boolean Pegar_Esquerda : Pega os caracteres da esquerda ou da direita?
    ''=========================================================================================
    '' Retorno: String : String Tratada
    ''=========================================================================================
    Public Function Formata_Com_Zeros(ByVal Conteudo As String, ByVal quantidade As Integer, Optional ByVal Pegar_Esquerda As Boolean = False) As String
        Dim num As String = ""
        ''tratando achar apenas numeros
        Dim x As Integer
        ' Characters that IsNumeric rejects one at a time are dropped, so "12-3" keeps "123".
        For x = 0 To Conteudo.Length - 1
            If IsNumeric(Mid(Conteudo, x + 1, 1)) Then
                num &= Mid(Conteudo, x + 1, 1)
            End If
        Next

        ' With Pegar_Esquerda, zeros are padded on the right and the leftmost characters kept;
        ' otherwise zeros go on the left and the rightmost are kept. Extra digits are dropped:
        ' with 5, "1234567" gives "12345" or "34567", and "123" gives "12300" or "00123".
        If Pegar_Esquerda Then
            Return Left(num & New String("0", quantidade), quantidade).ToString()
        Else
            Return Right(New String("0", quantidade) & num, quantidade).ToString()
        End If
    End Function

    ''=========================================================================================
    '' Descrição: Soma duas strings numéricas
    ''=========================================================================================
    '' Parâmetros: String A : Primeiro valor
    ''             String B : Segundo Valor
    ''=========================================================================================
    '' Retorno: String : Somatório das duas strings
    ''=========================================================================================
    Public Function Soma(ByVal A As String, ByVal B As String) As String
        ' Formata o tamanho
        If A.Length > B.Length Then
            ' Padding both to the same length lets the loop add digit by digit. The strings are
            ' never converted to a number, so any length works without overflow.
            B = New String("0", A.Length - B.Length) + B
        ElseIf B.Length > A.Length Then
            A = New String("0", B.Length - A.Length) + A
        End If

        ' Declarações
        Dim res As String
        Dim str_a, str_b, i, j, vai_um As Integer
        vai_um = 0
        res = ""
        ' Adds from the rightmost digit with a carry. Every character must be a digit or
        ' Int32.Parse throws.
        For i = A.Length - 1 To 0 Step -1
            str_a = Int32.Parse(A.Substring(i, 1))
            str_b = Int32.Parse(B.Substring(i, 1))
            j = str_a + str_b + vai_um
            If j > 9 Then
                vai_um = 1
                j = j - 10
            Else
                vai_um = 0
            End If
            res = j.ToString() & res
        Next
        ' A final carry adds one more digit, e.g. "999" + "1" gives "1000".
        If vai_um > 0 Then Return vai_um.ToString() & res Else Return res
    End Function

    ''=========================================================================================
    '' Descrição: Extende todos os Enums para terem uma propriedade Descrição.
    ''            Propriedade usada de maneira semelhante à:
    ''
    ''            Public enum teste
    ''              <Description("meu texto")> meuItem
    ''            End Enum
    ''            '' uso:
    ''            teste.meuItem.ler_descricao()
    ''=========================================================================================
    '' Parâmetros: Enum constanteEnumeracion: objeto onde é executado o método (Me)
    ''=========================================================================================
    '' Retorno: Descrição do Enum
    ''=========================================================================================
    <Runtime.CompilerServices.Extension()>
    Public Function Ler_Decricao(ByVal constanteEnumeracion As [Enum]) As String
        ' The value must be a named member of its enum; otherwise GetField finds no field and fi
        ' is Nothing.
        Dim fi As Reflection.FieldInfo = constanteEnumeracion.GetType().GetField(constanteEnumeracion.ToString())
        Dim atributos() As ComponentModel.DescriptionAttribute = _
            DirectCast(fi.GetCustomAttributes(GetType(ComponentModel.DescriptionAttribute), False), ComponentModel.DescriptionAttribute())

        ' Verificar si tiene el valor 
        If atributos.Length > 0 Then
            ' Only the first DescriptionAttribute is used. An empty description returns an empty
            ' string, not the member name.
            Return atributos(0).Description
        Else
            ' Si no tiene descripción retornar el mismo valor
            Return constanteEnumeracion.ToString
        End If

    End Function

End Module
