/*
 * The result types form an inheritance chain. GenericResponse holds the outcome, a message and
 * untyped RawData; DataBaseResponse adds a DataBaseState; ProcedureResponse adds a numeric
 * CodeResponse.
 */
namespace NorroRo.Common
{
    /*
    |-------------------------------------------------------------------------------------------
    | Response para envio de mensajes de exito o errores en diversos procesos.
    | Response for sending success or error messages in various processes.
    |-------------------------------------------------------------------------------------------
    */
    #region GenericResponse
    public class GenericResponse
    {
        /// <summary>
        /// Success stays false and Mensaje stays null until they are set.
        /// </summary>
        public GenericResponse()
        {
        }

        public GenericResponse(bool success, string mensaje)
        {
            this.Success = success;
            this.Mensaje = mensaje;
        }

        public bool Success { get; set; }
        public string Mensaje { get; set; }
        /// <summary>
        /// Because RawData is dynamic, members used on it are bound at run time, so a wrong member
        /// name fails only then.
        /// </summary>
        public dynamic RawData { get; set; }
    }
    #endregion GenericResponse

    #region DataBaseResponse
    public class DataBaseResponse : GenericResponse
    {
        public DataBaseResponse()
        {
        }

        /// <summary>
        /// Sets only the state; Success and Mensaje keep their defaults.
        /// </summary>
        public DataBaseResponse(DataBaseState dataBaseState)
        {
            this.dataBaseState = dataBaseState;
        }

        public DataBaseState dataBaseState { get; set; }
    }
    #endregion DataBaseResponse

    #region ProcedureResponse
    public class ProcedureResponse : DataBaseResponse
    {
        public int CodeResponse { get; set; }
    }
    #endregion
}
