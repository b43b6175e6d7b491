''' <summary>
''' Turns an enum type into combo items by reflection. Gera_Lista_Enumerador walks the type's fields
''' and keeps only members marked with a DescriptionAttribute. For each one it builds an Enum_Combo
''' with Nome set to the description text, Codigo set to the attribute object and Valor set to the
''' enum value read from the static field. Fields without a description, including the enum's
''' internal value__ field, are skipped before GetValue(Nothing) is reached.
''' </summary>
Module Mod_Funcoes

#Region "Funções Enumerador"

    ''' <summary>
    ''' Gera Uma lista de códigos
    ''' </summary>
    ''' <param name="Enumerador"></param>
    ''' <returns></returns>
    Friend Function Gera_Lista_Enumerador(ByVal Enumerador As Type) As Lista_Combo
        Dim Lista_Resultado As New Lista_Combo

        Dim Campo As Reflection.FieldInfo
        For Each Campo In Enumerador.GetFields

            Dim Reflection_Membro_Info() As Reflection.MemberInfo = Enumerador.GetMember(Campo.Name)
            If Not Reflection_Membro_Info Is Nothing And Reflection_Membro_Info.Length > 0 Then
                Dim Atributos() As Object = Reflection_Membro_Info(0).GetCustomAttributes(GetType(ComponentModel.DescriptionAttribute), False)
                If Not Atributos Is Nothing And Atributos.Length > 0 Then
                    Dim Objeto As New Enum_Combo
                    Objeto.Codigo = Atributos(0)
                    Objeto.Nome = DirectCast(Atributos(0), ComponentModel.DescriptionAttribute).Description

                    ' Valor keeps the member of the enum that was passed in (Bancos, Layouts).
                    Objeto.Valor = Campo.GetValue(Nothing)
                    Lista_Resultado.Add(Objeto)
                End If
            End If
        Next
        Return Lista_Resultado
    End Function

#End Region

End Module
