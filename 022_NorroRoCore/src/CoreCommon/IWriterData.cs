/*
 * Declares the contract for writers that turn TB_Poliza, TB_Capa and TB_Inciso data into output.
 * Each write operation has an overload taking a DbConnection and one without it, and
 * ConfiguraDataBase has a plain form and one taking an OpenXml SpreadsheetDocument.
 */
using DocumentFormat.OpenXml.Packaging;
using NorroRo.Common;
using NorroRo.Database.Models.Entity;
using System.Collections.Generic;
using System.Data.Common;

namespace NorroRo.Core.CoreCommon;

public interface IWriterData
{
    void WriteTB_Incisos(TB_Poliza poliza, TB_Inciso inciso, int numReg, string numPoliza, DbConnection dbConnection);
    void WriteTB_Capas(TB_Poliza poliza, ICollection<TB_Capa> capas, DbConnection dbConnection);
    void WriteTB_DatosGenerales(TB_Poliza poliza, DbConnection dbConnection);
    void WriteTB_DatosGenerales(TB_Poliza poliza, RAMO ramo, DbConnection dbConnection);
    void WriteTB_Incisos(TB_Poliza poliza, TB_Inciso inciso, int numReg, string numPoliza);
    void WriteTB_Capas(TB_Poliza poliza, ICollection<TB_Capa> capas);
    void WriteTB_DatosGenerales(TB_Poliza poliza);
    void WriteTB_DatosGenerales(TB_Poliza poliza, RAMO ramo);
    void ConfiguraDataBase(bool colectiva);
    /// <summary>
    /// Unlike ConfiguraDataBase, this member receives the open connection.
    /// </summary>
    void ConfigureAdditionalFields(DbConnection dbConnection);
    void ConfiguraDataBase(bool colectiva, SpreadsheetDocument document);
    void Close();
}
