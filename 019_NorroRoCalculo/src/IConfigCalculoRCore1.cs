/*
 * Same calculation contract as IConfigCalculoRCore, except that configRCore is typed as the
 * concrete ConfigRCore and there is no WorkingDirectory, FileName or InformacionSistema.
 */
using NorroRo.Common;
using System.Collections.Generic;

namespace NorroRo.Calculo
{
    public interface IConfigCalculoRCore1
    {
        ConfigRCore configRCore { get; set; }
        string Path_Json_Config { get; set; }
        int[] Tr { get; set; }
        TIPO_PROCESO TipoProceso { get; set; }
        int TotalChunk { get; }
        int InitialChunk { get; set; }
        string PathSystem { get; set; }
        int[] SubPerils { get; set; }
        string TipoCartera { get; }
        List<Cartera> Carteras { get; set; }

        string BuildArguments();
        void DeleteJsonPrev();
        bool IsEscenario();
        void LoadJsonFile();
        string ReturnConfiguration();
        List<string> ValidaConfiguracion();
        bool WriteConfig(ExtraConfigRCore extraConfig = null);
        /// <summary>
        /// WriteProcess takes the JSON path and the process type as arguments, not from the
        /// properties of the same names; thread defaults to 1.
        /// </summary>
        void WriteProcess(string Path_Json_Config, TIPO_PROCESO TipoProceso, int thread = 1);
    }
}
