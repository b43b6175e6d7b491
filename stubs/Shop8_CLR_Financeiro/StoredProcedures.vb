' Stand-in for Shop8_CLR_Financeiro, an assembly of the Shop8 program that can't be had here:
' the classes and methods that the CREATE PROCEDURE texts of AtualizaCLR and DesatualizaCLR name.
' Versao_Financeiro answers the version compiled in (MSBuild property Versao: 4 for AtualizaCLR,
' 3 for DesatualizaCLR); from version 4 on Movimenta_Caixa takes @Forma_Pagamento.
' Contract with the SQL Server stand-in (stubs/SqlServerStandIn): a procedure runs as a public Shared
' method of the class named in EXTERNAL NAME; its arguments are the procedure's parameters in order
' (the programs never pass any); a method returning a value (String) answers a one-row, one-column
' result holding that value (ExecuteScalar gets it); a Sub answers no rows.
' Parameter types as SQL Server maps them: int SqlInt32, bigint SqlInt64, datetime SqlDateTime,
' nvarchar SqlString, bit SqlBoolean, float SqlDouble.
Imports System.Data.SqlTypes

Partial Public Class StoredProcedures

    Public Shared Sub Abre_Dia_Caixa(ByVal Filial As SqlInt32, ByVal Caixa As SqlInt32, ByVal Data As SqlDateTime, ByVal Hora As SqlString, _
        ByVal Usuario As SqlInt32, ByVal Formato_Data_BD As SqlString)
    End Sub

    Public Shared Sub Efetua_Lanc_Banc(ByVal Data As SqlDateTime, ByVal Conta As SqlInt32, ByVal Doc_Tipo As SqlString, ByVal Tipo_Outros As SqlString, _
        ByVal Doc_Numero As SqlString, ByVal Cheque_Pre As SqlBoolean, ByVal Descricao As SqlString, ByVal Credito As SqlDouble, _
        ByVal Debito As SqlDouble, ByVal Consolidado As SqlBoolean, ByVal Gerou_Conta As SqlString, ByVal Conta_Selecao As SqlString, _
        ByVal Origem_Tipo As SqlString, ByVal Origem_Tabela As SqlString, ByVal Origem_Selecao As SqlString, ByVal Tem_Detalhe As SqlBoolean, _
        ByVal Usuario As SqlInt32, ByVal Data_Criacao As SqlDateTime, ByVal Hora_Criacao As SqlString, ByVal Identificador As SqlString, _
        ByVal Filial As SqlInt32, ByVal Formato_Data_BD As SqlString)
    End Sub

#If Versao >= 4 Then
    Public Shared Sub Movimenta_Caixa(ByVal Filial As SqlInt32, ByVal Caixa As SqlInt32, ByVal Data As SqlDateTime, ByVal Hora As SqlString, _
        ByVal Tipo_Mov As SqlString, ByVal Ref_Interna As SqlString, ByVal Descricao As SqlString, ByVal Descricao_Det As SqlString, _
        ByVal Tipo_Valor As SqlString, ByVal Valor As SqlDouble, ByVal Link_Tipo As SqlString, ByVal Link_Selecao As SqlString, _
        ByVal Link_Tabela As SqlString, ByVal Usuario As SqlInt32, ByVal Nova_Ordem As SqlBoolean, ByVal Formato_Data_BD As SqlString, _
        ByVal Forma_Pagamento As SqlString)
    End Sub
#Else
    Public Shared Sub Movimenta_Caixa(ByVal Filial As SqlInt32, ByVal Caixa As SqlInt32, ByVal Data As SqlDateTime, ByVal Hora As SqlString, _
        ByVal Tipo_Mov As SqlString, ByVal Ref_Interna As SqlString, ByVal Descricao As SqlString, ByVal Descricao_Det As SqlString, _
        ByVal Tipo_Valor As SqlString, ByVal Valor As SqlDouble, ByVal Link_Tipo As SqlString, ByVal Link_Selecao As SqlString, _
        ByVal Link_Tabela As SqlString, ByVal Usuario As SqlInt32, ByVal Nova_Ordem As SqlBoolean, ByVal Formato_Data_BD As SqlString)
    End Sub
#End If

    Public Shared Sub Retorna_Nosso_Numero_Boleto(ByVal Conta As SqlInt64)
    End Sub

    Public Shared Sub Retorna_Numero_Carne(ByVal Filial As SqlInt32)
    End Sub

    Public Shared Sub Retorna_Numero_Recibo(ByVal Filial As SqlInt32)
    End Sub

    Public Shared Function Versao_Financeiro() As String
        Return GetType(StoredProcedures).Assembly.GetName().Version.Major.ToString()
    End Function

End Class
