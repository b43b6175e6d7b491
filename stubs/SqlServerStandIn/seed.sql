-- Stand-in for SQL Server: the seed that SqlServerStandIn runs at start (--seed). It installs
-- version 3 of Shop8_CLR_Financeiro and Shop8_CLR_Movimento with all their procedures and
-- extended properties, with the statements DesatualizaCLR sends (002_DesatualizaCLR/src/
-- Principal.Recria_S8_CLR_Financeiro.vb and Principal.Recria_S8_CLR_Movimento.vb). The DLLs
-- (built with Versao=3) lie beside this file; batches end at GO.

Create ASSEMBLY Shop8_CLR_Financeiro FROM 'Shop8_CLR_Financeiro.dll' WITH PERMISSION_SET=SAFE
GO
CREATE PROCEDURE [dbo].[Abre_Dia_Caixa] @Filial [int],	@Caixa [int], @Data [datetime], @Hora [nvarchar](4000),	@Usuario [int],	@Formato_Data_BD [nvarchar](4000) WITH EXECUTE AS CALLER AS EXTERNAL NAME [Shop8_CLR_Financeiro].[Shop8_CLR_Financeiro.StoredProcedures].[Abre_Dia_Caixa]
GO
sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Abre_Dia_Caixa'
GO
EXEC sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Abre_Dia_Caixa.vb' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Abre_Dia_Caixa'
GO
EXEC sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=10 ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Abre_Dia_Caixa'
GO
CREATE PROCEDURE [dbo].[Efetua_Lanc_Banc]  	@Data [datetime],  	@Conta [int], 	@Doc_Tipo [nvarchar](4000),  	@Tipo_Outros [nvarchar](4000), 	@Doc_Numero [nvarchar](4000), @Cheque_Pre [bit],	@Descricao [nvarchar](4000), 	@Credito [float], 	@Debito [float], 	@Consolidado [bit], 	@Gerou_Conta [nvarchar](4000), 	@Conta_Selecao [nvarchar](4000),  @Origem_Tipo [nvarchar](4000), 	@Origem_Tabela [nvarchar](4000), 	@Origem_Selecao [nvarchar](4000), 	@Tem_Detalhe [bit], 	@Usuario [int], 	@Data_Criacao [datetime],  @Hora_Criacao [nvarchar](4000),  @Identificador [nvarchar](4000),  	@Filial [int], 	@Formato_Data_BD [nvarchar](4000)    WITH EXECUTE AS CALLER AS EXTERNAL NAME [Shop8_CLR_Financeiro].[Shop8_CLR_Financeiro.StoredProcedures].[Efetua_Lanc_Banc]
GO
sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Efetua_Lanc_Banc'
GO
sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Efetua_Lanc_Banc.vb' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Efetua_Lanc_Banc'
GO
sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=10 ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Efetua_Lanc_Banc'
GO
CREATE PROCEDURE [dbo].[Movimenta_Caixa] 	@Filial [int], 	@Caixa [int], 	@Data [datetime], 	@Hora [nvarchar](4000),  @Tipo_Mov [nvarchar](4000), 	@Ref_Interna [nvarchar](4000), 	@Descricao [nvarchar](4000),  	@Descricao_Det [nvarchar](4000), @Tipo_Valor [nvarchar](4000), 	@Valor [float], 	@Link_Tipo [nvarchar](4000), 	@Link_Selecao [nvarchar](4000), @Link_Tabela [nvarchar](4000), 	@Usuario [int], 	@Nova_Ordem [bit], 	@Formato_Data_BD [nvarchar](4000) WITH EXECUTE AS CALLER AS EXTERNAL NAME [Shop8_CLR_Financeiro].[Shop8_CLR_Financeiro.StoredProcedures].[Movimenta_Caixa]
GO
sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Movimenta_Caixa'
GO
sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Movimenta_Caixa.vb' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Movimenta_Caixa'
GO
sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=10 ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Movimenta_Caixa'
GO
CREATE PROCEDURE [dbo].[Retorna_Nosso_Numero_Boleto] 	@Conta [bigint]  WITH EXECUTE AS CALLER AS EXTERNAL NAME [Shop8_CLR_Financeiro].[Shop8_CLR_Financeiro.StoredProcedures].[Retorna_Nosso_Numero_Boleto]
GO
sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Nosso_Numero_Boleto'
GO
sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Retorna_Nosso_Numero_Boleto.vb' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Nosso_Numero_Boleto'
GO
sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=10 ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Nosso_Numero_Boleto'
GO
CREATE PROCEDURE [dbo].[Retorna_Numero_Carne]  	@Filial [int] WITH EXECUTE AS CALLER AS  EXTERNAL NAME [Shop8_CLR_Financeiro].[Shop8_CLR_Financeiro.StoredProcedures].[Retorna_Numero_Carne]
GO
sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Numero_Carne'
GO
sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Retorna_Numero_Carne.vb' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Numero_Carne'
GO
sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=10 ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Numero_Carne'
GO
CREATE PROCEDURE [dbo].[Retorna_Numero_Recibo]  @Filial [int] WITH EXECUTE AS CALLER AS EXTERNAL NAME [Shop8_CLR_Financeiro].[Shop8_CLR_Financeiro.StoredProcedures].[Retorna_Numero_Recibo]
GO
sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Numero_Recibo'
GO
sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Retorna_Numero_Recibo.vb' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Numero_Recibo'
GO
sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=10 ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Numero_Recibo'
GO
CREATE PROCEDURE [dbo].[Versao_Financeiro]  WITH EXECUTE AS CALLER  AS EXTERNAL NAME [Shop8_CLR_Financeiro].[Shop8_CLR_Financeiro.StoredProcedures].[Versao_Financeiro]
GO
sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Versao_Financeiro'
GO
sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Versao_Financeiro.vb' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Versao_Financeiro'
GO
sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=10 ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Versao_Financeiro'
GO
Create ASSEMBLY Shop8_CLR_Movimento FROM 'Shop8_CLR_Movimento.dll' WITH PERMISSION_SET=SAFE
GO
CREATE PROCEDURE [dbo].[Retorna_Sequencia] @Filial [int]  WITH EXECUTE AS CALLER AS  EXTERNAL NAME [Shop8_CLR_Movimento].[Shop8_CLR_Movimento.StoredProcedures].[Retorna_Sequencia]
GO
sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Sequencia'
GO
sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Retorna_Sequencia.vb' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Sequencia'
GO
sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=10 ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Sequencia'
GO
CREATE PROCEDURE [dbo].[Retorna_Sequencia_Por_Operacao]	@Filial [int], 	@Campo_Operacao [nvarchar](4000)  WITH EXECUTE AS CALLER AS EXTERNAL NAME [Shop8_CLR_Movimento].[Shop8_CLR_Movimento.StoredProcedures].[Retorna_Sequencia_Por_Operacao]
GO
sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Sequencia_Por_Operacao'
GO
sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Retorna_Sequencia.vb' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Sequencia_Por_Operacao'
GO
sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=84 ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Sequencia_Por_Operacao'
GO
CREATE PROCEDURE [dbo].[Retorna_Sequencia_OS] 	@Filial [int]  WITH EXECUTE AS CALLER  AS  EXTERNAL NAME [Shop8_CLR_Movimento].[Shop8_CLR_Movimento.StoredProcedures].[Retorna_Sequencia_OS]
GO
sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Sequencia_OS'
GO
sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Retorna_Sequencia_OS.vb' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Sequencia_OS'
GO
sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=10 ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Sequencia_OS'
GO
CREATE PROCEDURE [dbo].[Lanca_Serv_Conta_Cliente]  @Filial [int], @Sequencia [bigint], 	@Data [datetime], 	@Cliente [bigint], 	@Data_Alteracao [datetime], @Formato_Data_SQL [nvarchar](4000)  WITH EXECUTE AS CALLER AS EXTERNAL NAME [Shop8_CLR_Movimento].[Shop8_CLR_Movimento.UserDefinedFunctions].[Lanca_Serv_Conta_Cliente]
GO
sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Lanca_Serv_Conta_Cliente'
GO
sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Lanca_Serv_Conta_Cliente.vb' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Lanca_Serv_Conta_Cliente'
GO
sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=9 ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Lanca_Serv_Conta_Cliente'
GO
CREATE PROCEDURE [dbo].[Inicia_Estoque_Produto] @Produto [nvarchar](4000), @Classe [int], 	@Subclasse [int], 	@Grupo [int], 	@Familia [int], @Pesq1 [int], @Pesq2 [int], @Pesq3 [int],@Tamanho [int], @Cor [int]  WITH EXECUTE AS CALLER AS EXTERNAL NAME [Shop8_CLR_Movimento].[Shop8_CLR_Movimento.Procedures].[Inicia_Estoque_Produto]
GO
sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Inicia_Estoque_Produto'
GO
sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Inicia_Estoque_Produto.vb' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Inicia_Estoque_Produto'
GO
sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=9 ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Inicia_Estoque_Produto'
GO
CREATE PROCEDURE [dbo].[Movimenta_Estoque]  @Filial [int], @Data [datetime],@Hora [nvarchar](4000),@Produto [nvarchar](4000),@Tipo_Mov [nvarchar](4000),@Tamanho [int],@Cor [int],  @Edição [bigint],@Série [nvarchar](4000),@Lote [nvarchar](4000),@Validade [datetime],@Aumenta_Diminui [nvarchar](4000),@Desfazendo [bit],@Qtde [float],  @Valor [float],	@Cli_For [bigint],@Sequencia [bigint],@Descrição [nvarchar](4000),@Vende1 [int],@Perc_Vende1 [float],@Comis_Vende1 [float],@Vende2 [int],@Perc_Vende2 [float],@Comis_Vende2 [float],@Comissionado [bigint],@Perc_Comissionado [float],@Perc_Vista [float],@Perc_Prazo [float], @Tabela_Preço [nvarchar](4000),	@Nome_Custo [nvarchar](4000),@Nome_Médio [nvarchar](4000),@Usuário [int],@Caixa [int],@Referencia_Interna [nvarchar](4000), @Observacao [nvarchar](4000),@Qtde_Etiquetas [int],	@Ordem_Serviço [int],@Formato_Data_SQL [nvarchar](4000) WITH EXECUTE AS CALLER AS EXTERNAL NAME [Shop8_CLR_Movimento].[Shop8_CLR_Movimento.Procedures].[Movimenta_Estoque]
GO
sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Movimenta_Estoque'
GO
sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Movimenta_Estoque.vb' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Movimenta_Estoque'
GO
sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=10 ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Movimenta_Estoque'
GO
CREATE PROCEDURE [dbo].[Retorna_Nota]	@Filial [int],	@Tipo [nvarchar](4000) WITH EXECUTE AS CALLER AS EXTERNAL NAME [Shop8_CLR_Movimento].[Shop8_CLR_Movimento.StoredProcedures].[Retorna_Nota]
GO
sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Nota'
GO
sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Retorna_Nota.vb' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Nota'
GO
sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=10 ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Retorna_Nota'
GO
CREATE PROCEDURE [dbo].[Lanca_Prod_Conta_Cliente] @Filial [int],@Sequencia [bigint],@Data [datetime], @Cliente [bigint],@Data_Alteracao [datetime],@Formato_Data_SQL [nvarchar](4000)  WITH EXECUTE AS CALLER AS EXTERNAL NAME [Shop8_CLR_Movimento].[Shop8_CLR_Movimento.StoredProcedures].[Lanca_Prod_Conta_Cliente]
GO
sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Lanca_Prod_Conta_Cliente'
GO
sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Lanca_Prod_Conta_Cliente.vb' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Lanca_Prod_Conta_Cliente'
GO
sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=10 ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Lanca_Prod_Conta_Cliente'
GO
CREATE PROCEDURE [dbo].[Versao_Movimento]  WITH EXECUTE AS CALLER  AS EXTERNAL NAME [Shop8_CLR_Movimento].[Shop8_CLR_Movimento.StoredProcedures].[Versao_Movimento]
GO
sys.sp_addextendedproperty @name=N'AutoDeployed', @value=N'yes' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Versao_Movimento'
GO
sys.sp_addextendedproperty @name=N'SqlAssemblyFile', @value=N'Versao_Movimento.vb' ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Versao_Movimento'
GO
sys.sp_addextendedproperty @name=N'SqlAssemblyFileLine', @value=10 ,@level0type=N'SCHEMA', @level0name=N'dbo', @level1type=N'PROCEDURE', @level1name=N'Versao_Movimento'
GO
