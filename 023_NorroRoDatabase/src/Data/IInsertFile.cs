using System.Collections.Generic;
using System.Data.Common;

using NorroRo.Common;
using NorroRo.Database.Data.Common;
using NorroRo.Database.Models.Entity;

namespace NorroRo.Database.Data
{
    #region MAIN_INTERFACE
    /// <summary>
    /// Interface para marcar las clases que se encargaran de la carga de un archivo
    /// </summary>
    public interface IInsertFile
    {
        /// <summary>
        /// Lista con los nombres de los campos que son n,uericos del inciso
        /// </summary>
        List<string> CamposDinamicos { get; set; }
        
        /// <summary>
        /// Metodo usado para leer la linea y cargar el archivo
        /// </summary>
        /// <returns></returns>
        GenericResponse InsertaFile(string pathFile);
        
        /// <summary>
        /// Metodo que asigna la tarifasi aplica
        /// </summary>
        /// <param name="inciso"></param>
        void AsignaTarifa(TB_Inciso inciso);
        
        /// <summary>
        /// Metodo que asigna lsting del nombre de aquellos campos que son numericos dentro del layout
        /// </summary>
        /// <param name="data"></param>
        /// <param name="numReg"></param>
        string GuardaCamposDinamicos(DbDataReader data, int numReg);
        
        /// <summary>
        /// Creacion de los incisos de riesgos hidrometeorologicos
        /// </summary>
        /// <param name="data"></param>
        /// <returns></returns>
        TB_Inciso Inserta_TB_Inciso_Hidro(DbDataReader data, int numReg, RAMO ramo);
        
        /// <summary>
        /// Creacion de las polizas de sismo
        /// </summary>
        /// <param name="data"></param>
        /// <returns></returns>
        TB_Inciso Inserta_TB_Inciso_Sismo(DbDataReader data, int numReg, RAMO ramo);
        
        /// <summary>
        /// Identifica si se esta usando el campo identificador
        /// </summary>
        /// <param name="reader"></param>
        void CheckIdentificadorField(DbDataReader reader);
    }
    #endregion MAIN_INTERFACE
}
