/*
 * Holds the T-SQL text of eight SQL Server stored procedures and installs them from an Entity
 * Framework Core migration. The procedures count, page through and total carteras, polizas and
 * incisos. Each procedure is a private string field. The constructor gathers all eight into a
 * list, and Excute_Procedure_Migrations queues each string on the given MigrationBuilder, so the
 * procedures are created when that migration is applied. The counting and totalling procedures
 * return one value through an OUTPUT parameter, while the SP_GetAll procedures return one page of
 * rows numbered with ROW_NUMBER. In most inciso procedures, incisos sharing a non-null KeyPair are
 * merged before counting or summing, while incisos with a null KeyPair stand alone.
 */
using System.Collections.Generic;
using Microsoft.EntityFrameworkCore.Migrations;

namespace NorroRo.Database.Procedures
{
    /// <summary>
    /// Carries SQL text only: there is no connection or context, so an instance can be built
    /// anywhere and handed a MigrationBuilder. Nothing in the class changes its fields after the
    /// constructor has filled the list.
    /// </summary>
    public class ProcedureStore
    {
        private string SP_VA_INCISOS = @"
        CREATE PROCEDURE[dbo].[SP_VA_INCISOS]
            @CarteraId int = NULL,
            @PolizaId int = NULL,
			@Total float OUTPUT
            AS
            BEGIN
                IF (@CarteraId IS NULL)
                    IF (@PolizaId IS NULL)
                        SELECT @Total = SUM(ValorAsegurable) FROM (
                        SELECT SUM(ValorAsegurable) as ValorAsegurable FROM (SELECT Min([TB_Inciso].Id) as Id, INM_VALOR_ASEGURABLE +CONT_VALOR_ASEGURABLE+CONSEC_VALOR_ASEGURABLE+CONVENIO_VALOR_ASEGURABLE as ValorAsegurable
                        FROM [TB_Inciso] INNER JOIN [TB_Poliza] ON [TB_Poliza].PolizaId = [TB_Inciso].PolizaId
                        WHERE KeyPair IS NOT NULL
                        GROUP BY KeyPair,[TB_Poliza].PolizaId,INM_VALOR_ASEGURABLE,CONT_VALOR_ASEGURABLE,CONSEC_VALOR_ASEGURABLE,CONVENIO_VALOR_ASEGURABLE) as w
                        UNION
                        SELECT
                        SUM(INM_VALOR_ASEGURABLE +CONT_VALOR_ASEGURABLE+CONSEC_VALOR_ASEGURABLE+CONVENIO_VALOR_ASEGURABLE) as ValorAsegurable
                        FROM [TB_Inciso] INNER JOIN [TB_Poliza] ON [TB_Poliza].PolizaId = [TB_Inciso].PolizaId
                        WHERE KeyPair IS NULL
                        Group BY [TB_Poliza].CarteraId) as T
                    ELSE
                        SELECT @Total = SUM(ValorAsegurable) FROM (
                        SELECT SUM(ValorAsegurable) as ValorAsegurable FROM (SELECT Min([TB_Inciso].Id) as Id, INM_VALOR_ASEGURABLE +CONT_VALOR_ASEGURABLE+CONSEC_VALOR_ASEGURABLE+CONVENIO_VALOR_ASEGURABLE as ValorAsegurable
                        FROM [TB_Inciso] INNER JOIN [TB_Poliza] ON [TB_Poliza].PolizaId = [TB_Inciso].PolizaId
                        WHERE KeyPair IS NOT NULL AND [TB_Poliza].PolizaId = @PolizaId
                        GROUP BY KeyPair,[TB_Poliza].PolizaId,INM_VALOR_ASEGURABLE,CONT_VALOR_ASEGURABLE,CONSEC_VALOR_ASEGURABLE,CONVENIO_VALOR_ASEGURABLE) as w
                        UNION
                        SELECT
                        SUM(INM_VALOR_ASEGURABLE +CONT_VALOR_ASEGURABLE+CONSEC_VALOR_ASEGURABLE+CONVENIO_VALOR_ASEGURABLE) as ValorAsegurable
                        FROM [TB_Inciso] INNER JOIN [TB_Poliza] ON [TB_Poliza].PolizaId = [TB_Inciso].PolizaId
                        WHERE KeyPair IS NULL AND [TB_Poliza].PolizaId = @PolizaId
                        Group BY [TB_Poliza].CarteraId) as T
                ELSE
                    IF (@PolizaId IS NULL)
                        SELECT @Total = SUM(ValorAsegurable) FROM (
                        SELECT SUM(ValorAsegurable) as ValorAsegurable FROM (SELECT Min([TB_Inciso].Id) as Id, INM_VALOR_ASEGURABLE +CONT_VALOR_ASEGURABLE+CONSEC_VALOR_ASEGURABLE+CONVENIO_VALOR_ASEGURABLE as ValorAsegurable
                        FROM [TB_Inciso] INNER JOIN [TB_Poliza] ON [TB_Poliza].PolizaId = [TB_Inciso].PolizaId
                        WHERE KeyPair IS NOT NULL AND [TB_Poliza].CarteraId = @CarteraId
                        GROUP BY KeyPair,[TB_Poliza].PolizaId,INM_VALOR_ASEGURABLE,CONT_VALOR_ASEGURABLE,CONSEC_VALOR_ASEGURABLE,CONVENIO_VALOR_ASEGURABLE) as w
                        UNION
                        SELECT
                        SUM(INM_VALOR_ASEGURABLE +CONT_VALOR_ASEGURABLE+CONSEC_VALOR_ASEGURABLE+CONVENIO_VALOR_ASEGURABLE) as ValorAsegurable
                        FROM [TB_Inciso] INNER JOIN [TB_Poliza] ON [TB_Poliza].PolizaId = [TB_Inciso].PolizaId
                        WHERE KeyPair IS NULL AND [TB_Poliza].CarteraId = @CarteraId
                        Group BY [TB_Poliza].CarteraId) as T
                    ELSE
                        SELECT @Total = SUM(ValorAsegurable) FROM (
                        SELECT SUM(ValorAsegurable) as ValorAsegurable FROM (SELECT Min([TB_Inciso].Id) as Id, INM_VALOR_ASEGURABLE +CONT_VALOR_ASEGURABLE+CONSEC_VALOR_ASEGURABLE+CONVENIO_VALOR_ASEGURABLE as ValorAsegurable
                        FROM [TB_Inciso] INNER JOIN [TB_Poliza] ON [TB_Poliza].PolizaId = [TB_Inciso].PolizaId
                        WHERE KeyPair IS NOT NULL AND [TB_Poliza].PolizaId = @PolizaId AND [TB_Poliza].CarteraId = @CarteraId
                        GROUP BY KeyPair,[TB_Poliza].PolizaId,INM_VALOR_ASEGURABLE,CONT_VALOR_ASEGURABLE,CONSEC_VALOR_ASEGURABLE,CONVENIO_VALOR_ASEGURABLE) as w
                        UNION
                        SELECT
                        SUM(INM_VALOR_ASEGURABLE +CONT_VALOR_ASEGURABLE+CONSEC_VALOR_ASEGURABLE+CONVENIO_VALOR_ASEGURABLE) as ValorAsegurable
                        FROM [TB_Inciso] INNER JOIN [TB_Poliza] ON [TB_Poliza].PolizaId = [TB_Inciso].PolizaId
                        WHERE KeyPair IS NULL AND [TB_Poliza].PolizaId = @PolizaId AND [TB_Poliza].CarteraId = @CarteraId
                        Group BY [TB_Poliza].CarteraId) as T
			RETURN
        END";
        private string SP_COUNT_ALL_INCISOS = @"
        CREATE PROCEDURE[dbo].[SP_COUNT_ALL_INCISOS]
            @CarteraId int = NULL,
            @PolizaId int = NULL,
            @Ramo int = NULL,
			@Total float OUTPUT
            AS
            BEGIN
                IF (@CarteraId IS NULL)
                    IF (@PolizaId IS NULL)
                        SELECT @Total = SUM(Total) FROM (SELECT
                        COUNT(*) as Total
                        FROM [TB_Inciso] INNER JOIN [TB_Poliza] ON [TB_Poliza].PolizaId = [TB_Inciso].PolizaId
                        WHERE KeyPair IS NOT NULL
                        Group BY KeyPair
                        UNION ALL
                        SELECT
                        COUNT(*) as Total
                        FROM [TB_Inciso] INNER JOIN [TB_Poliza] ON [TB_Poliza].PolizaId = [TB_Inciso].PolizaId
                        WHERE KeyPair IS NULL
                        Group BY [TB_Poliza].CarteraId) as T
                    ELSE
                        SELECT @Total = SUM(Total) FROM (SELECT
                        COUNT(*) as Total
                        FROM [TB_Inciso] INNER JOIN [TB_Poliza] ON [TB_Poliza].PolizaId = [TB_Inciso].PolizaId
                        WHERE KeyPair IS NOT NULL AND [TB_Poliza].PolizaId = @PolizaId
                        Group BY KeyPair
                        UNION ALL
                        SELECT
                        COUNT(*) as Total
                        FROM [TB_Inciso] INNER JOIN [TB_Poliza] ON [TB_Poliza].PolizaId = [TB_Inciso].PolizaId
                        WHERE KeyPair IS NULL AND [TB_Poliza].PolizaId = @PolizaId
                        Group BY [TB_Poliza].CarteraId) as T
                ELSE
                    IF (@PolizaId IS NULL)
                        IF (@Ramo IS NULL)
                            SELECT @Total = SUM(Total) FROM (SELECT
                            COUNT(*) as Total
                            FROM [TB_Inciso] INNER JOIN [TB_Poliza] ON [TB_Poliza].PolizaId = [TB_Inciso].PolizaId
                            WHERE KeyPair IS NOT NULL AND [TB_Poliza].CarteraId = @CarteraId
                            Group BY KeyPair
                            UNION ALL
                            SELECT
                            COUNT(*) as Total
                            FROM [TB_Inciso] INNER JOIN [TB_Poliza] ON [TB_Poliza].PolizaId = [TB_Inciso].PolizaId
                            WHERE KeyPair IS NULL AND [TB_Poliza].CarteraId = @CarteraId
                            Group BY [TB_Poliza].CarteraId) as T
                        ELSE
                            SELECT @Total = SUM(Total) FROM (SELECT
                            COUNT(*) as Total
                            FROM [TB_Inciso] INNER JOIN [TB_Poliza] ON [TB_Poliza].PolizaId = [TB_Inciso].PolizaId
                            WHERE KeyPair IS NOT NULL AND [TB_Poliza].CarteraId = @CarteraId AND [TB_Inciso].RAMO = @Ramo
                            Group BY KeyPair
                            UNION ALL
                            SELECT
                            COUNT(*) as Total
                            FROM [TB_Inciso] INNER JOIN [TB_Poliza] ON [TB_Poliza].PolizaId = [TB_Inciso].PolizaId
                            WHERE KeyPair IS NULL AND [TB_Poliza].CarteraId = @CarteraId AND [TB_Inciso].RAMO = @Ramo
                            Group BY [TB_Poliza].CarteraId) as T
                    ELSE
                        SELECT @Total = SUM(Total) FROM (SELECT
                        COUNT(*) as Total
                        FROM [TB_Inciso] INNER JOIN [TB_Poliza] ON [TB_Poliza].PolizaId = [TB_Inciso].PolizaId
                        WHERE KeyPair IS NOT NULL AND [TB_Poliza].PolizaId = @PolizaId AND [TB_Poliza].CarteraId = @CarteraId
                        Group BY KeyPair
                        UNION ALL
                        SELECT
                        COUNT(*) as Total
                        FROM [TB_Inciso] INNER JOIN [TB_Poliza] ON [TB_Poliza].PolizaId = [TB_Inciso].PolizaId
                        WHERE KeyPair IS NULL AND [TB_Poliza].PolizaId = @PolizaId AND [TB_Poliza].CarteraId = @CarteraId
                        Group BY [TB_Poliza].CarteraId) as T
			RETURN
        END";
        private string SP_COUNT_CARTERAS = @"
        CREATE PROCEDURE[dbo].[SP_CountCarteras]
            @AppUserId uniqueidentifier = NULL,
            @Cartera nvarchar(255) = NULL,
			@Total int OUTPUT
            AS
            BEGIN
                IF (@AppUserId IS NULL)
                    IF (@Cartera IS NULL)
                        SELECT @Total = Count(*) From TB_Cartera WHERE Estatus = 1
                    ELSE
                        SELECT @Total = Count(*) From TB_Cartera WHERE UPPER(Cartera) LIKE UPPER('%'+@Cartera+'%') AND Estatus = 1
                ELSE
                    IF (@Cartera IS NULL)
                        SELECT @Total = Count(*) From TB_Cartera WHERE AppUserId = @AppUserId AND Estatus = 1
                    ELSE
                        SELECT @Total = Count(*) From TB_Cartera WHERE AppUserId = @AppUserId AND UPPER(Cartera) LIKE UPPER('%'+@Cartera+'%') AND Estatus = 1
			RETURN
            END";
        private string P_ALL_CARTERAS = @"
        CREATE PROCEDURE[dbo].[SP_GetAllCarteras]
            @PageNo INT ,
            @PageSize INT ,
            @AppUserId uniqueidentifier = NULL,
			@Cartera VARCHAR(200) = NULL
            AS
            BEGIN
				IF (@AppUserId IS NULL)
					IF (@Cartera IS NULL)
						SELECT *
						FROM  (SELECT ROW_NUMBER() OVER (ORDER BY FechaCreacion DESC) AS 'RowNum',
                        [TB_Cartera].Moneda,
                        CONCAT([AspNetUsers].Nombre,' ',[AspNetUsers].Apellido) as Propietario,
                        [TB_Cartera].Cartera,[TB_Cartera].FechaCreacion,
                        [TB_Cartera].Estatus,
                        [TB_Cartera].CarteraId,
                        [TB_Cartera].TipoCartera
                        FROM [TB_Cartera] INNER JOIN [AspNetUsers] ON [TB_Cartera].AppUserId = [AspNetUsers].Id WHERE [TB_Cartera].Estatus = 1)t
						WHERE t.RowNum BETWEEN (@PageNo+1) AND (@PageNo+@pageSize)
					ELSE
						SELECT *
						FROM  (SELECT ROW_NUMBER() OVER (ORDER BY FechaCreacion DESC) AS 'RowNum',
                        [TB_Cartera].Moneda,
                        CONCAT([AspNetUsers].Nombre,' ',[AspNetUsers].Apellido) as Propietario,
                        [TB_Cartera].Cartera,
                        [TB_Cartera].FechaCreacion,
                        [TB_Cartera].Estatus,
                        [TB_Cartera].CarteraId,
                        [TB_Cartera].TipoCartera
                        FROM  [TB_Cartera] INNER JOIN [AspNetUsers] ON [TB_Cartera].AppUserId = [AspNetUsers].Id WHERE UPPER(Cartera) LIKE UPPER('%'+@Cartera+'%') AND [TB_Cartera].Estatus = 1)t
						WHERE t.RowNum BETWEEN (@PageNo+1) AND (@PageNo+@pageSize)
				ELSE
					IF (@Cartera IS NULL)
						SELECT *
						FROM  (SELECT ROW_NUMBER() OVER (ORDER BY FechaCreacion DESC) AS 'RowNum',
                        [TB_Cartera].Moneda,
                        CONCAT([AspNetUsers].Nombre,' ',[AspNetUsers].Apellido) as Propietario,
                        [TB_Cartera].Cartera,
                        [TB_Cartera].FechaCreacion,
                        [TB_Cartera].Estatus,
                        [TB_Cartera].CarteraId,
                        [TB_Cartera].TipoCartera
                        FROM  [TB_Cartera] INNER JOIN [AspNetUsers] ON [TB_Cartera].AppUserId = [AspNetUsers].Id WHERE AppUserId = @AppUserId AND [TB_Cartera].Estatus = 1)t
						WHERE t.RowNum BETWEEN (@PageNo+1) AND (@PageNo+@pageSize)
					ELSE
						SELECT *
						FROM  (SELECT ROW_NUMBER() OVER (ORDER BY FechaCreacion DESC) AS 'RowNum',
                        [TB_Cartera].Moneda,
                        CONCAT([AspNetUsers].Nombre,' ',[AspNetUsers].Apellido) as Propietario,
                        [TB_Cartera].Cartera,[TB_Cartera].FechaCreacion,
                        [TB_Cartera].Estatus,
                        [TB_Cartera].CarteraId,
                        [TB_Cartera].TipoCartera
                        FROM  [TB_Cartera] INNER JOIN [AspNetUsers] ON [TB_Cartera].AppUserId = [AspNetUsers].Id WHERE AppUserId = @AppUserId AND UPPER(Cartera) LIKE UPPER('%'+@Cartera+'%') AND [TB_Cartera].Estatus = 1)t
						WHERE t.RowNum BETWEEN (@PageNo+1) AND (@PageNo+@pageSize)
            END";
        private string SP_COUNT_POLIZAS = @"
        CREATE PROCEDURE[dbo].[SP_CountPolizas]
            @Cartera int = NULL,
            @Estatus int = NULL,
            @NumPoliza nvarchar(255) = NULL,
			@Total int OUTPUT
            AS
            BEGIN
                IF (@Cartera IS NULL)
                    IF (@NumPoliza IS NULL)
						IF (@Estatus = 0 OR @Estatus IS NULL)
							SELECT @Total = Count(*) From TB_Poliza
						ELSE IF (@Estatus = 1)
							SELECT @Total = Count(*) From TB_Poliza WHERE IsValid = 1
						ELSE
							SELECT @Total = Count(*) From TB_Poliza WHERE IsValid = 0
                    ELSE
						IF (@Estatus = 0 OR @Estatus IS NULL)
							SELECT @Total = Count(*) From TB_Poliza WHERE UPPER(NumPoliza) LIKE UPPER('%'+@NumPoliza+'%')
						ELSE IF (@Estatus = 1)
							SELECT @Total = Count(*) From TB_Poliza WHERE UPPER(NumPoliza) LIKE UPPER('%'+@NumPoliza+'%') AND IsValid = 1
						ELSE
							SELECT @Total = Count(*) From TB_Poliza WHERE UPPER(NumPoliza) LIKE UPPER('%'+@NumPoliza+'%') AND IsValid = 0
                ELSE
                    IF (@NumPoliza IS NULL)
						IF (@Estatus = 0 OR @Estatus IS NULL)
							SELECT @Total = Count(*) From TB_Poliza WHERE CarteraId = @Cartera
						ELSE IF (@Estatus = 1)
							SELECT @Total = Count(*) From TB_Poliza WHERE CarteraId = @Cartera AND IsValid = 1
						ELSE
							SELECT @Total = Count(*) From TB_Poliza WHERE CarteraId = @Cartera AND IsValid = 0
                    ELSE
						IF (@Estatus = 0 OR @Estatus IS NULL)
							SELECT @Total = Count(*) From TB_Poliza WHERE CarteraId = @Cartera AND UPPER(NumPoliza) LIKE UPPER('%'+@NumPoliza+'%')
						ELSE IF (@Estatus = 1)
							SELECT @Total = Count(*) From TB_Poliza WHERE CarteraId = @Cartera AND UPPER(NumPoliza) LIKE UPPER('%'+@NumPoliza+'%') AND IsValid = 1
						ELSE
							SELECT @Total = Count(*) From TB_Poliza WHERE CarteraId = @Cartera AND UPPER(NumPoliza) LIKE UPPER('%'+@NumPoliza+'%') AND IsValid = 0
			RETURN
            END";
        private string P_ALL_POLIZAS = @"
        CREATE PROCEDURE[dbo].[SP_GetAllPolizas]
            @PageNo INT ,
            @PageSize INT ,
            @Cartera int = NULL,
            @Estatus int = NULL,
            @NumPoliza nvarchar(255) = NULL
            AS
            BEGIN
				IF (@Cartera IS NULL)
					IF (@NumPoliza IS NULL)
						SELECT *
						FROM  (SELECT ROW_NUMBER() OVER (ORDER BY NumPoliza DESC) AS 'RowNum',R.PolizaId,
						R.NumPoliza,
						('-') as Propietario,
						R.TipoPoliza,
						R.Ramo,
						R.FechaInicio,
						R.FechaFin,
						R.IsValid,
						R.ValidationResumen,
						R.CarteraId,
						SUM(R.Asegurable) as ValorAsegurable
							FROM (SELECT MIN([TB_Inciso].Id) as Id,
							[TB_Poliza].PolizaId,
							[TB_Poliza].NumPoliza,
							('-') as Propietario,
							[TB_Poliza].TipoPoliza,
							[TB_Poliza].Ramo,
							[TB_Poliza].FechaInicio,
							[TB_Poliza].FechaFin,
							[TB_Poliza].IsValid,
							[TB_Poliza].ValidationResumen,
							[TB_Poliza].CarteraId,
							[TB_Inciso].CONSEC_VALOR_ASEGURABLE +
							[TB_Inciso].CONT_VALOR_ASEGURABLE+
							[TB_Inciso].CONVENIO_VALOR_ASEGURABLE+
							[TB_Inciso].INM_VALOR_ASEGURABLE as Asegurable
							FROM  [TB_Poliza] LEFT JOIN [TB_Inciso] ON  [TB_Poliza].PolizaId = [TB_Inciso].PolizaId
							WHERE 
								CASE 
									WHEN @Estatus = 0 OR @Estatus IS NULL
										THEN 1
									WHEN @Estatus = 1 AND [TB_Poliza].IsValid = 1
										THEN 1
									WHEN @Estatus = 2 AND [TB_Poliza].IsValid = 0
										THEN 1
									ELSE 0
								END = 1
							GROUP BY TB_Inciso.KeyPair,CASE WHEN TB_Inciso.KeyPair IS NULL THEN [TB_Inciso].Id END,[TB_Poliza].PolizaId,[TB_Poliza].NumPoliza,[TB_Poliza].TipoPoliza,[TB_Poliza].Ramo,[TB_Poliza].FechaInicio,[TB_Poliza].FechaFin,[TB_Poliza].IsValid,[TB_Poliza].ValidationResumen,[TB_Poliza].CarteraId,[TB_Inciso].CONSEC_VALOR_ASEGURABLE,[TB_Inciso].CONT_VALOR_ASEGURABLE,[TB_Inciso].CONVENIO_VALOR_ASEGURABLE,[TB_Inciso].INM_VALOR_ASEGURABLE)
						as R
						GROUP BY R.PolizaId,
						R.NumPoliza,
						R.TipoPoliza,
						R.Ramo,
						R.FechaInicio,
						R.FechaFin,
						R.IsValid,
						R.ValidationResumen,
						R.CarteraId)t
						WHERE t.RowNum BETWEEN (@PageNo+1) AND (@PageNo+@pageSize)
					ELSE
						SELECT *
						FROM  (SELECT ROW_NUMBER() OVER (ORDER BY NumPoliza DESC) AS 'RowNum',R.PolizaId,
						R.NumPoliza,
						('-') as Propietario,
						R.TipoPoliza,
						R.Ramo,
						R.FechaInicio,
						R.FechaFin,
						R.IsValid,
						R.ValidationResumen,
						R.CarteraId,
						SUM(R.Asegurable) as ValorAsegurable
							FROM (SELECT MIN([TB_Inciso].Id) as Id,
							[TB_Poliza].PolizaId,
							[TB_Poliza].NumPoliza,
							('-') as Propietario,
							[TB_Poliza].TipoPoliza,
							[TB_Poliza].Ramo,
							[TB_Poliza].FechaInicio,
							[TB_Poliza].FechaFin,
							[TB_Poliza].IsValid,
							[TB_Poliza].ValidationResumen,
							[TB_Poliza].CarteraId,
							[TB_Inciso].CONSEC_VALOR_ASEGURABLE +
							[TB_Inciso].CONT_VALOR_ASEGURABLE+
							[TB_Inciso].CONVENIO_VALOR_ASEGURABLE+
							[TB_Inciso].INM_VALOR_ASEGURABLE as Asegurable
							FROM  [TB_Poliza] LEFT JOIN [TB_Inciso] ON  [TB_Poliza].PolizaId = [TB_Inciso].PolizaId
							WHERE UPPER([TB_Poliza].NumPoliza) LIKE UPPER('%'+@NumPoliza+'%') AND
								CASE 
									WHEN @Estatus = 0 OR @Estatus IS NULL
										THEN 1
									WHEN @Estatus = 1 AND [TB_Poliza].IsValid = 1
										THEN 1
									WHEN @Estatus = 2 AND [TB_Poliza].IsValid = 0
										THEN 1
									ELSE 0
								END = 1
							GROUP BY TB_Inciso.KeyPair,CASE WHEN TB_Inciso.KeyPair IS NULL THEN [TB_Inciso].Id END,[TB_Poliza].PolizaId,[TB_Poliza].NumPoliza,[TB_Poliza].TipoPoliza,[TB_Poliza].Ramo,[TB_Poliza].FechaInicio,[TB_Poliza].FechaFin,[TB_Poliza].IsValid,[TB_Poliza].ValidationResumen,[TB_Poliza].CarteraId,[TB_Inciso].CONSEC_VALOR_ASEGURABLE,[TB_Inciso].CONT_VALOR_ASEGURABLE,[TB_Inciso].CONVENIO_VALOR_ASEGURABLE,[TB_Inciso].INM_VALOR_ASEGURABLE)
						as R
						GROUP BY R.PolizaId,
						R.NumPoliza,
						R.TipoPoliza,
						R.Ramo,
						R.FechaInicio,
						R.FechaFin,
						R.IsValid,
						R.ValidationResumen,
						R.CarteraId)t
						WHERE t.RowNum BETWEEN (@PageNo+1) AND (@PageNo+@pageSize)
				ELSE
					IF (@NumPoliza IS NULL)
						SELECT *
						FROM  (SELECT ROW_NUMBER() OVER (ORDER BY NumPoliza DESC) AS 'RowNum',R.PolizaId,
						R.NumPoliza,
						('-') as Propietario,
						R.TipoPoliza,
						R.Ramo,
						R.FechaInicio,
						R.FechaFin,
						R.IsValid,
						R.ValidationResumen,
						R.CarteraId,
						SUM(R.Asegurable) as ValorAsegurable
							FROM (SELECT MIN([TB_Inciso].Id) as Id,
							[TB_Poliza].PolizaId,
							[TB_Poliza].NumPoliza,
							('-') as Propietario,
							[TB_Poliza].TipoPoliza,
							[TB_Poliza].Ramo,
							[TB_Poliza].FechaInicio,
							[TB_Poliza].FechaFin,
							[TB_Poliza].IsValid,
							[TB_Poliza].ValidationResumen,
							[TB_Poliza].CarteraId,
							[TB_Inciso].CONSEC_VALOR_ASEGURABLE +
							[TB_Inciso].CONT_VALOR_ASEGURABLE+
							[TB_Inciso].CONVENIO_VALOR_ASEGURABLE+
							[TB_Inciso].INM_VALOR_ASEGURABLE as Asegurable
							FROM  [TB_Poliza] LEFT JOIN [TB_Inciso] ON  [TB_Poliza].PolizaId = [TB_Inciso].PolizaId
							WHERE [TB_Poliza].CarteraId = @Cartera AND
								CASE 
									WHEN @Estatus = 0 OR @Estatus IS NULL
										THEN 1
									WHEN @Estatus = 1 AND [TB_Poliza].IsValid = 1
										THEN 1
									WHEN @Estatus = 2 AND [TB_Poliza].IsValid = 0
										THEN 1
									ELSE 0
								END = 1
							GROUP BY TB_Inciso.KeyPair,CASE WHEN TB_Inciso.KeyPair IS NULL THEN [TB_Inciso].Id END,[TB_Poliza].PolizaId,[TB_Poliza].NumPoliza,[TB_Poliza].TipoPoliza,[TB_Poliza].Ramo,[TB_Poliza].FechaInicio,[TB_Poliza].FechaFin,[TB_Poliza].IsValid,[TB_Poliza].ValidationResumen,[TB_Poliza].CarteraId,[TB_Inciso].CONSEC_VALOR_ASEGURABLE,[TB_Inciso].CONT_VALOR_ASEGURABLE,[TB_Inciso].CONVENIO_VALOR_ASEGURABLE,[TB_Inciso].INM_VALOR_ASEGURABLE)
						as R
						GROUP BY R.PolizaId,
						R.NumPoliza,
						R.TipoPoliza,
						R.Ramo,
						R.FechaInicio,
						R.FechaFin,
						R.IsValid,
						R.ValidationResumen,
						R.CarteraId)t
						WHERE t.RowNum BETWEEN (@PageNo+1) AND (@PageNo+@pageSize)
					ELSE
						SELECT *
						FROM  (SELECT ROW_NUMBER() OVER (ORDER BY NumPoliza DESC) AS 'RowNum',R.PolizaId,
						R.NumPoliza,
						('-') as Propietario,
						R.TipoPoliza,
						R.Ramo,
						R.FechaInicio,
						R.FechaFin,
						R.IsValid,
						R.ValidationResumen,
						R.CarteraId,
						SUM(R.Asegurable) as ValorAsegurable
							FROM (SELECT MIN([TB_Inciso].Id) as Id,
							[TB_Poliza].PolizaId,
							[TB_Poliza].NumPoliza,
							('-') as Propietario,
							[TB_Poliza].TipoPoliza,
							[TB_Poliza].Ramo,
							[TB_Poliza].FechaInicio,
							[TB_Poliza].FechaFin,
							[TB_Poliza].IsValid,
							[TB_Poliza].ValidationResumen,
							[TB_Poliza].CarteraId,
							[TB_Inciso].CONSEC_VALOR_ASEGURABLE +
							[TB_Inciso].CONT_VALOR_ASEGURABLE+
							[TB_Inciso].CONVENIO_VALOR_ASEGURABLE+
							[TB_Inciso].INM_VALOR_ASEGURABLE as Asegurable
							FROM  [TB_Poliza] LEFT JOIN [TB_Inciso] ON  [TB_Poliza].PolizaId = [TB_Inciso].PolizaId
							WHERE CarteraId = @Cartera AND UPPER(NumPoliza) LIKE UPPER('%'+@NumPoliza+'%') AND
								CASE 
									WHEN @Estatus = 0 OR @Estatus IS NULL
										THEN 1
									WHEN @Estatus = 1 AND [TB_Poliza].IsValid = 1
										THEN 1
									WHEN @Estatus = 2 AND [TB_Poliza].IsValid = 0
										THEN 1
									ELSE 0
								END = 1
							GROUP BY TB_Inciso.KeyPair,CASE WHEN TB_Inciso.KeyPair IS NULL THEN [TB_Inciso].Id END,[TB_Poliza].PolizaId,[TB_Poliza].NumPoliza,[TB_Poliza].TipoPoliza,[TB_Poliza].Ramo,[TB_Poliza].FechaInicio,[TB_Poliza].FechaFin,[TB_Poliza].IsValid,[TB_Poliza].ValidationResumen,[TB_Poliza].CarteraId,[TB_Inciso].CONSEC_VALOR_ASEGURABLE,[TB_Inciso].CONT_VALOR_ASEGURABLE,[TB_Inciso].CONVENIO_VALOR_ASEGURABLE,[TB_Inciso].INM_VALOR_ASEGURABLE)
						as R
						GROUP BY R.PolizaId,
						R.NumPoliza,
						R.TipoPoliza,
						R.Ramo,
						R.FechaInicio,
						R.FechaFin,
						R.IsValid,
						R.ValidationResumen,
						R.CarteraId)t
						WHERE t.RowNum BETWEEN (@PageNo+1) AND (@PageNo+@pageSize)
            END";
        private string SP_COUNT_INCISOS = @"
        CREATE PROCEDURE[dbo].[SP_CountIncisos]
            @Poliza int = NULL,
            @Identificador nvarchar(255) = NULL,
			@Total int OUTPUT
            AS
            BEGIN
                IF (@Poliza IS NULL)
                    IF (@Identificador IS NULL)
                        SELECT @Total = SUM(Total) from (SELECT count(*) AS Total FROM (SELECT TB_Inciso.Id
                        FROM [TB_Inciso] INNER JOIN [TB_Poliza] ON [TB_Poliza].PolizaId = [TB_Inciso].PolizaId
                        WHERE KeyPair IS NULL
                        Group BY TB_Inciso.Id) as R
                        UNION ALL SELECT count(*) AS Total FROM (SELECT KeyPair
                        FROM [TB_Inciso] INNER JOIN [TB_Poliza] ON [TB_Poliza].PolizaId = [TB_Inciso].PolizaId
                        WHERE KeyPair IS NOT NULL
                        Group BY KeyPair) as C) as T
                    ELSE
                        SELECT @Total = SUM(Total) from (SELECT count(*) AS Total FROM (SELECT TB_Inciso.Id
                        FROM [TB_Inciso] INNER JOIN [TB_Poliza] ON [TB_Poliza].PolizaId = [TB_Inciso].PolizaId
                        WHERE KeyPair IS NULL AND UPPER(IDENTIFICADOR) LIKE UPPER('%'+@Identificador+'%')
                        Group BY TB_Inciso.Id) as R
                        UNION ALL SELECT count(*) AS Total FROM (SELECT KeyPair
                        FROM [TB_Inciso] INNER JOIN [TB_Poliza] ON [TB_Poliza].PolizaId = [TB_Inciso].PolizaId
                        WHERE KeyPair IS NOT NULL AND UPPER(IDENTIFICADOR) LIKE UPPER('%'+@Identificador+'%')
                        Group BY KeyPair) as C) as T
                ELSE
                    IF (@Identificador IS NULL)
                        SELECT @Total = SUM(Total) from (SELECT count(*) AS Total FROM (SELECT TB_Inciso.Id
                        FROM [TB_Inciso] INNER JOIN [TB_Poliza] ON [TB_Poliza].PolizaId = [TB_Inciso].PolizaId
                        WHERE KeyPair IS NULL AND  [TB_Poliza].PolizaId = @Poliza
                        Group BY TB_Inciso.Id) as R
                        UNION ALL SELECT count(*) AS Total FROM (SELECT KeyPair
                        FROM [TB_Inciso] INNER JOIN [TB_Poliza] ON [TB_Poliza].PolizaId = [TB_Inciso].PolizaId
                        WHERE KeyPair IS NOT NULL AND  [TB_Poliza].PolizaId = @Poliza
                        Group BY KeyPair) as C) as T
                    ELSE
                        SELECT @Total = SUM(Total) from (SELECT count(*) AS Total FROM (SELECT TB_Inciso.Id
                        FROM [TB_Inciso] INNER JOIN [TB_Poliza] ON [TB_Poliza].PolizaId = [TB_Inciso].PolizaId
                        WHERE KeyPair IS NULL AND  [TB_Poliza].PolizaId = @Poliza  AND UPPER(IDENTIFICADOR) LIKE UPPER('%'+@Identificador+'%')
                        Group BY TB_Inciso.Id) as R
                        UNION ALL SELECT count(*) AS Total FROM (SELECT KeyPair
                        FROM [TB_Inciso] INNER JOIN [TB_Poliza] ON [TB_Poliza].PolizaId = [TB_Inciso].PolizaId
                        WHERE KeyPair IS NOT NULL AND  [TB_Poliza].PolizaId = @Poliza  AND UPPER(IDENTIFICADOR) LIKE UPPER('%'+@Identificador+'%')
                        Group BY KeyPair) as C) as T

            END";
        private string P_ALL_INCISOS = @"
        CREATE PROCEDURE[dbo].[SP_GetAllIncisos]
            @PageNo INT ,
            @PageSize INT ,
            @Poliza INT = NULL,
            @Identificador nvarchar(255) = NULL
            AS
            BEGIN
				IF (@Poliza IS NULL)
					IF (@Identificador IS NULL)
                        SELECT * FROM (SELECT ROW_NUMBER() OVER (ORDER BY PolizaId DESC) AS RowNum,* FROM  (SELECT
                        [TB_Poliza].PolizaId,
						MIN([TB_Inciso].Id) as Id,
                        [TB_Inciso].IDENTIFICADOR,
                        [TB_Poliza].RAMO,
                        [TB_Inciso].NUM_PISOS,
                        [TB_Inciso].USO_INMUEBLE,
                        INM_VALOR_ASEGURABLE +CONT_VALOR_ASEGURABLE+CONSEC_VALOR_ASEGURABLE+CONVENIO_VALOR_ASEGURABLE as ValorAsegurable,
                        [TB_Inciso].EXTRA_DATA
                        FROM [TB_Inciso] INNER JOIN [TB_Poliza] ON [TB_Poliza].PolizaId = [TB_Inciso].PolizaId
                        WHERE KeyPair IS NOT NULL
                        Group BY KeyPair,INM_VALOR_ASEGURABLE,CONT_VALOR_ASEGURABLE,CONSEC_VALOR_ASEGURABLE,CONVENIO_VALOR_ASEGURABLE, [TB_Poliza].PolizaId,IDENTIFICADOR,[TB_Poliza].RAMO,NUM_PISOS,USO_INMUEBLE,EXTRA_DATA
                        UNION
                        SELECT
                        [TB_Poliza].PolizaId,
                        [TB_Inciso].Id,
                        [TB_Inciso].IDENTIFICADOR,
                        [TB_Poliza].RAMO,
                        [TB_Inciso].NUM_PISOS,
                        [TB_Inciso].USO_INMUEBLE,
                        (INM_VALOR_ASEGURABLE +CONT_VALOR_ASEGURABLE+CONSEC_VALOR_ASEGURABLE+CONVENIO_VALOR_ASEGURABLE) as ValorAsegurable,
                        [TB_Inciso].EXTRA_DATA
                        FROM [TB_Inciso] INNER JOIN [TB_Poliza] ON [TB_Poliza].PolizaId = [TB_Inciso].PolizaId
                        WHERE KeyPair IS NULL
                        Group by [TB_Inciso].Id,INM_VALOR_ASEGURABLE,CONT_VALOR_ASEGURABLE,CONSEC_VALOR_ASEGURABLE,CONVENIO_VALOR_ASEGURABLE, [TB_Poliza].PolizaId,Id,IDENTIFICADOR,[TB_Poliza].RAMO,NUM_PISOS,USO_INMUEBLE,EXTRA_DATA) AS t) as w
						WHERE w.RowNum BETWEEN (@PageNo+1) AND (@PageNo+@pageSize)
					ELSE
						SELECT * FROM (SELECT ROW_NUMBER() OVER (ORDER BY PolizaId DESC) AS RowNum,* FROM  (SELECT
                        [TB_Poliza].PolizaId,
						MIN([TB_Inciso].Id) as Id,
                        [TB_Inciso].IDENTIFICADOR,
                        [TB_Poliza].RAMO,
                        [TB_Inciso].NUM_PISOS,
                        [TB_Inciso].USO_INMUEBLE,
                        INM_VALOR_ASEGURABLE +CONT_VALOR_ASEGURABLE+CONSEC_VALOR_ASEGURABLE+CONVENIO_VALOR_ASEGURABLE as ValorAsegurable,
                        [TB_Inciso].EXTRA_DATA
                        FROM [TB_Inciso] INNER JOIN [TB_Poliza] ON [TB_Poliza].PolizaId = [TB_Inciso].PolizaId
                        WHERE KeyPair IS NOT NULL AND UPPER(IDENTIFICADOR) LIKE UPPER('%'+@Identificador+'%')
                        Group BY KeyPair,INM_VALOR_ASEGURABLE,CONT_VALOR_ASEGURABLE,CONSEC_VALOR_ASEGURABLE,CONVENIO_VALOR_ASEGURABLE, [TB_Poliza].PolizaId,IDENTIFICADOR,[TB_Poliza].RAMO,NUM_PISOS,USO_INMUEBLE,EXTRA_DATA
                        UNION
                        SELECT
                        [TB_Poliza].PolizaId,
                        [TB_Inciso].Id,
                        [TB_Inciso].IDENTIFICADOR,
                        [TB_Poliza].RAMO,
                        [TB_Inciso].NUM_PISOS,
                        [TB_Inciso].USO_INMUEBLE,
                        (INM_VALOR_ASEGURABLE +CONT_VALOR_ASEGURABLE+CONSEC_VALOR_ASEGURABLE+CONVENIO_VALOR_ASEGURABLE) as ValorAsegurable,
                        [TB_Inciso].EXTRA_DATA
                        FROM [TB_Inciso] INNER JOIN [TB_Poliza] ON [TB_Poliza].PolizaId = [TB_Inciso].PolizaId
                        WHERE KeyPair IS NULL AND UPPER(IDENTIFICADOR) LIKE UPPER('%'+@Identificador+'%')
                        Group by [TB_Inciso].Id,INM_VALOR_ASEGURABLE,CONT_VALOR_ASEGURABLE,CONSEC_VALOR_ASEGURABLE,CONVENIO_VALOR_ASEGURABLE, [TB_Poliza].PolizaId,Id,IDENTIFICADOR,[TB_Poliza].RAMO,NUM_PISOS,USO_INMUEBLE,EXTRA_DATA) AS t) as w
						WHERE w.RowNum BETWEEN (@PageNo+1) AND (@PageNo+@pageSize)
				ELSE
					IF (@Identificador IS NULL)
						SELECT * FROM (SELECT ROW_NUMBER() OVER (ORDER BY PolizaId DESC) AS RowNum,* FROM  (SELECT
                        [TB_Poliza].PolizaId,
						MIN([TB_Inciso].Id) as Id,
                        [TB_Inciso].IDENTIFICADOR,
                        [TB_Poliza].RAMO,
                        [TB_Inciso].NUM_PISOS,
                        [TB_Inciso].USO_INMUEBLE,
                        INM_VALOR_ASEGURABLE +CONT_VALOR_ASEGURABLE+CONSEC_VALOR_ASEGURABLE+CONVENIO_VALOR_ASEGURABLE as ValorAsegurable,
                        [TB_Inciso].EXTRA_DATA
                        FROM [TB_Inciso] INNER JOIN [TB_Poliza] ON [TB_Poliza].PolizaId = [TB_Inciso].PolizaId
                        WHERE KeyPair IS NOT NULL AND [TB_Inciso].PolizaId = @Poliza
                        Group BY KeyPair,INM_VALOR_ASEGURABLE,CONT_VALOR_ASEGURABLE,CONSEC_VALOR_ASEGURABLE,CONVENIO_VALOR_ASEGURABLE, [TB_Poliza].PolizaId,IDENTIFICADOR,[TB_Poliza].RAMO,NUM_PISOS,USO_INMUEBLE,EXTRA_DATA
                        UNION
                        SELECT
                        [TB_Poliza].PolizaId,
                        [TB_Inciso].Id,
                        [TB_Inciso].IDENTIFICADOR,
                        [TB_Poliza].RAMO,
                        [TB_Inciso].NUM_PISOS,
                        [TB_Inciso].USO_INMUEBLE,
                        (INM_VALOR_ASEGURABLE +CONT_VALOR_ASEGURABLE+CONSEC_VALOR_ASEGURABLE+CONVENIO_VALOR_ASEGURABLE) as ValorAsegurable,
                        [TB_Inciso].EXTRA_DATA
                        FROM [TB_Inciso] INNER JOIN [TB_Poliza] ON [TB_Poliza].PolizaId = [TB_Inciso].PolizaId
                        WHERE KeyPair IS NULL AND [TB_Inciso].PolizaId = @Poliza
                        Group by [TB_Inciso].Id,INM_VALOR_ASEGURABLE,CONT_VALOR_ASEGURABLE,CONSEC_VALOR_ASEGURABLE,CONVENIO_VALOR_ASEGURABLE, [TB_Poliza].PolizaId,Id,IDENTIFICADOR,[TB_Poliza].RAMO,NUM_PISOS,USO_INMUEBLE,EXTRA_DATA) AS t) as w
						WHERE w.RowNum BETWEEN (@PageNo+1) AND (@PageNo+@pageSize)
					ELSE
						SELECT * FROM (SELECT ROW_NUMBER() OVER (ORDER BY PolizaId DESC) AS RowNum,* FROM  (SELECT
                        [TB_Poliza].PolizaId,
						MIN([TB_Inciso].Id) as Id,
                        [TB_Inciso].IDENTIFICADOR,
                        [TB_Poliza].RAMO,
                        [TB_Inciso].NUM_PISOS,
                        [TB_Inciso].USO_INMUEBLE,
                        INM_VALOR_ASEGURABLE +CONT_VALOR_ASEGURABLE+CONSEC_VALOR_ASEGURABLE+CONVENIO_VALOR_ASEGURABLE as ValorAsegurable,
                        [TB_Inciso].EXTRA_DATA
                        FROM [TB_Inciso] INNER JOIN [TB_Poliza] ON [TB_Poliza].PolizaId = [TB_Inciso].PolizaId
                        WHERE KeyPair IS NOT NULL AND [TB_Inciso].PolizaId = @Poliza AND UPPER(IDENTIFICADOR) LIKE UPPER('%'+@Identificador+'%')
                        Group BY KeyPair,INM_VALOR_ASEGURABLE,CONT_VALOR_ASEGURABLE,CONSEC_VALOR_ASEGURABLE,CONVENIO_VALOR_ASEGURABLE, [TB_Poliza].PolizaId,IDENTIFICADOR,[TB_Poliza].RAMO,NUM_PISOS,USO_INMUEBLE,EXTRA_DATA
                        UNION
                        SELECT
                        [TB_Poliza].PolizaId,
                        [TB_Inciso].Id,
                        [TB_Inciso].IDENTIFICADOR,
                        [TB_Poliza].RAMO,
                        [TB_Inciso].NUM_PISOS,
                        [TB_Inciso].USO_INMUEBLE,
                        (INM_VALOR_ASEGURABLE +CONT_VALOR_ASEGURABLE+CONSEC_VALOR_ASEGURABLE+CONVENIO_VALOR_ASEGURABLE) as ValorAsegurable,
                        [TB_Inciso].EXTRA_DATA
                        FROM [TB_Inciso] INNER JOIN [TB_Poliza] ON [TB_Poliza].PolizaId = [TB_Inciso].PolizaId
                        WHERE KeyPair IS NULL  AND [TB_Inciso].PolizaId = @Poliza AND UPPER(IDENTIFICADOR) LIKE UPPER('%'+@Identificador+'%')
                        Group by [TB_Inciso].Id,INM_VALOR_ASEGURABLE,CONT_VALOR_ASEGURABLE,CONSEC_VALOR_ASEGURABLE,CONVENIO_VALOR_ASEGURABLE, [TB_Poliza].PolizaId,Id,IDENTIFICADOR,[TB_Poliza].RAMO,NUM_PISOS,USO_INMUEBLE,EXTRA_DATA) AS t) as w
						WHERE w.RowNum BETWEEN (@PageNo+1) AND (@PageNo+@pageSize)
            END";

        /// <summary>
        /// Procedure texts in the order they are queued on the migration. No procedure here calls
        /// another, so the order only decides which CREATE runs first. A procedure string added as
        /// a field but left out of this list is never created.
        /// </summary>
        private readonly List<string> ListProcedures;

        /// <summary>
        /// Field initializers run before this body, so every procedure string already holds its
        /// text when the list is built from them. No database work happens here.
        /// </summary>
        public ProcedureStore()
        {
            // Eight entries, one per procedure field: the count and list pair for carteras, then
            // for polizas, then for incisos, followed by the inciso value total and the plain
            // inciso row count.
            ListProcedures = new List<string>
            {
                SP_COUNT_CARTERAS, P_ALL_CARTERAS,
                SP_COUNT_POLIZAS, P_ALL_POLIZAS,
                SP_COUNT_INCISOS, P_ALL_INCISOS,
                SP_VA_INCISOS, SP_COUNT_ALL_INCISOS
            };

        }

        /// <summary>
        /// Queues one Sql operation per list entry on migrationBuilder, in list order. Nothing runs
        /// until the migration holding these operations is applied. Each text is then sent on its
        /// own, which CREATE PROCEDURE needs because it must start its batch. SQL Server rejects
        /// CREATE PROCEDURE when a procedure of that name already exists, so the target database
        /// must not already hold these eight names. Calling this from two applied migrations would
        /// queue the same CREATEs twice.
        /// </summary>
        public void Excute_Procedure_Migrations(MigrationBuilder migrationBuilder)
        {
            // The loop keeps list order, so SP_CountCarteras is queued first and
            // SP_COUNT_ALL_INCISOS last. Each string becomes a separate operation rather than one
            // combined script.
            foreach (var procedure in ListProcedures)
                migrationBuilder.Sql(procedure);
        }
    }
}
