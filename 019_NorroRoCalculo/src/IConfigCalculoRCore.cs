/*
 * Contract for a calculation configuration: it holds carteras, Tr, subperils and the chunk range;
 * loads, validates and writes the JSON config; and builds the process arguments for the run.
 */
using NorroRo.Common;
using System.Collections.Generic;
using System.Diagnostics;

namespace NorroRo.Calculo
{
    public interface IConfigCalculoRCore
    {
        List<Cartera> Carteras { get; set; }
        IConfigRCore configRCore { get; set; }
        string Path_Json_Config { get; set; }
        int[] Tr { get; set; }
        TIPO_PROCESO TipoProceso { get; set; }
        int TotalChunk { get; }
        int InitialChunk { get; set; }
        string PathSystem { get; set; }
        int[] SubPerils { get; set; }
        string TipoCartera { get; }
        string WorkingDirectory { get; set; }
        string FileName { get; set; }

        string BuildArguments();
        void DeleteJsonPrev();
        bool IsEscenario();
        void LoadJsonFile();
        string ReturnConfiguration();
        List<string> ValidaConfiguracion();
        bool WriteConfig(ExtraConfigRCore extraConfig = null);
        void WriteProcess(string Path_Json_Config, TIPO_PROCESO TipoProceso, int thread = 1);
        /// <summary>
        /// Compared with IConfigCalculoRCore1, this contract adds WorkingDirectory, FileName and
        /// this ProcessStartInfo method, and types configRCore as the IConfigRCore interface.
        /// </summary>
        ProcessStartInfo InformacionSistema();
    }
}
