' Stand-in for CLR_Teste, the test assembly that AtualizaCLR and DesatualizaCLR install to check
' that the server runs CLR procedures (the real one can't be had here).
' Contract with the SQL Server stand-in (stubs/SqlServerStandIn): a procedure runs as a public Shared
' method of the class named in EXTERNAL NAME; its arguments are the procedure's parameters in order
' (the programs never pass any); a method returning a value (String) answers a one-row, one-column
' result holding that value (ExecuteScalar gets it); a Sub answers no rows.
' Parameter types as SQL Server maps them: int SqlInt32, bigint SqlInt64, datetime SqlDateTime,
' nvarchar SqlString, bit SqlBoolean, float SqlDouble.
Partial Public Class StoredProcedures

    Public Shared Function Retorna_Permissao_Teste() As String
        Return "8023"
    End Function

End Class
