' Stand-in for Shop8_CLR_Movimento, an assembly of the Shop8 program that can't be had here:
' the classes and methods that the CREATE PROCEDURE texts of AtualizaCLR and DesatualizaCLR name.
' Versao_Movimento answers the version compiled in (MSBuild property Versao: 5 for AtualizaCLR,
' 3 for DesatualizaCLR); from version 5 on Movimenta_Estoque takes the PIS and Cofins parameters.
' Contract with the SQL Server stand-in (stubs/SqlServerStandIn): a procedure runs as a public Shared
' method of the class named in EXTERNAL NAME; its arguments are the procedure's parameters in order
' (the programs never pass any); a method returning a value (String) answers a one-row, one-column
' result holding that value (ExecuteScalar gets it); a Sub answers no rows.
' Parameter types as SQL Server maps them: int SqlInt32, bigint SqlInt64, datetime SqlDateTime,
' nvarchar SqlString, bit SqlBoolean, float SqlDouble.
Imports System.Data.SqlTypes

Partial Public Class StoredProcedures

    Public Shared Sub Retorna_Sequencia(ByVal Filial As SqlInt32)
    End Sub

    Public Shared Sub Retorna_Sequencia_Por_Operacao(ByVal Filial As SqlInt32, ByVal Campo_Operacao As SqlString)
    End Sub

    Public Shared Sub Retorna_Sequencia_OS(ByVal Filial As SqlInt32)
    End Sub

    Public Shared Sub Retorna_Nota(ByVal Filial As SqlInt32, ByVal Tipo As SqlString)
    End Sub

    Public Shared Sub Lanca_Prod_Conta_Cliente(ByVal Filial As SqlInt32, ByVal Sequencia As SqlInt64, ByVal Data As SqlDateTime, _
        ByVal Cliente As SqlInt64, ByVal Data_Alteracao As SqlDateTime, ByVal Formato_Data_SQL As SqlString)
    End Sub

    Public Shared Function Versao_Movimento() As String
        Return GetType(StoredProcedures).Assembly.GetName().Version.Major.ToString()
    End Function

End Class

Partial Public Class Procedures

    Public Shared Sub Inicia_Estoque_Produto(ByVal Produto As SqlString, ByVal Classe As SqlInt32, ByVal Subclasse As SqlInt32, _
        ByVal Grupo As SqlInt32, ByVal Familia As SqlInt32, ByVal Pesq1 As SqlInt32, _
        ByVal Pesq2 As SqlInt32, ByVal Pesq3 As SqlInt32, ByVal Tamanho As SqlInt32, ByVal Cor As SqlInt32)
    End Sub

#If Versao >= 5 Then
    Public Shared Sub Movimenta_Estoque(ByVal Filial As SqlInt32, ByVal Data As SqlDateTime, ByVal Hora As SqlString, _
        ByVal Produto As SqlString, ByVal Tipo_Mov As SqlString, ByVal Tamanho As SqlInt32, _
        ByVal Cor As SqlInt32, ByVal Edição As SqlInt64, ByVal Série As SqlString, ByVal Lote As SqlString, _
        ByVal Validade As SqlDateTime, ByVal Aumenta_Diminui As SqlString, ByVal Desfazendo As SqlBoolean, _
        ByVal Qtde As SqlDouble, ByVal Valor As SqlDouble, ByVal Cli_For As SqlInt64, _
        ByVal Sequencia As SqlInt64, ByVal Descrição As SqlString, ByVal Vende1 As SqlInt32, _
        ByVal Perc_Vende1 As SqlDouble, ByVal Comis_Vende1 As SqlDouble, ByVal Vende2 As SqlInt32, _
        ByVal Perc_Vende2 As SqlDouble, ByVal Comis_Vende2 As SqlDouble, ByVal Comissionado As SqlInt64, _
        ByVal Perc_Comissionado As SqlDouble, ByVal Perc_Vista As SqlDouble, ByVal Perc_Prazo As SqlDouble, _
        ByVal Tabela_Preço As SqlString, ByVal Nome_Custo As SqlString, ByVal Nome_Médio As SqlString, _
        ByVal Usuário As SqlInt32, ByVal Caixa As SqlInt32, ByVal Referencia_Interna As SqlString, _
        ByVal Observacao As SqlString, ByVal Qtde_Etiquetas As SqlInt32, ByVal Ordem_Serviço As SqlInt32, _
        ByVal Formato_Data_SQL As SqlString, ByVal CST_PIS As SqlString, ByVal Base_PIS As SqlDouble, _
        ByVal Perc_PIS As SqlDouble, ByVal Valor_PIS As SqlDouble, ByVal Base_PISST As SqlDouble, _
        ByVal Perc_PISST As SqlDouble, ByVal Valor_PISST As SqlDouble, ByVal CST_Cofins As SqlString, _
        ByVal Base_Cofins As SqlDouble, ByVal Perc_Cofins As SqlDouble, ByVal Valor_Cofins As SqlDouble, _
        ByVal Base_CofinsST As SqlDouble, ByVal Perc_CofinsST As SqlDouble, _
        ByVal Valor_CofinsST As SqlDouble)
    End Sub
#Else
    Public Shared Sub Movimenta_Estoque(ByVal Filial As SqlInt32, ByVal Data As SqlDateTime, ByVal Hora As SqlString, _
        ByVal Produto As SqlString, ByVal Tipo_Mov As SqlString, ByVal Tamanho As SqlInt32, _
        ByVal Cor As SqlInt32, ByVal Edição As SqlInt64, ByVal Série As SqlString, ByVal Lote As SqlString, _
        ByVal Validade As SqlDateTime, ByVal Aumenta_Diminui As SqlString, ByVal Desfazendo As SqlBoolean, _
        ByVal Qtde As SqlDouble, ByVal Valor As SqlDouble, ByVal Cli_For As SqlInt64, _
        ByVal Sequencia As SqlInt64, ByVal Descrição As SqlString, ByVal Vende1 As SqlInt32, _
        ByVal Perc_Vende1 As SqlDouble, ByVal Comis_Vende1 As SqlDouble, ByVal Vende2 As SqlInt32, _
        ByVal Perc_Vende2 As SqlDouble, ByVal Comis_Vende2 As SqlDouble, ByVal Comissionado As SqlInt64, _
        ByVal Perc_Comissionado As SqlDouble, ByVal Perc_Vista As SqlDouble, ByVal Perc_Prazo As SqlDouble, _
        ByVal Tabela_Preço As SqlString, ByVal Nome_Custo As SqlString, ByVal Nome_Médio As SqlString, _
        ByVal Usuário As SqlInt32, ByVal Caixa As SqlInt32, ByVal Referencia_Interna As SqlString, _
        ByVal Observacao As SqlString, ByVal Qtde_Etiquetas As SqlInt32, ByVal Ordem_Serviço As SqlInt32, _
        ByVal Formato_Data_SQL As SqlString)
    End Sub
#End If

End Class

Partial Public Class UserDefinedFunctions

    Public Shared Sub Lanca_Serv_Conta_Cliente(ByVal Filial As SqlInt32, ByVal Sequencia As SqlInt64, ByVal Data As SqlDateTime, _
        ByVal Cliente As SqlInt64, ByVal Data_Alteracao As SqlDateTime, ByVal Formato_Data_SQL As SqlString)
    End Sub

End Class
