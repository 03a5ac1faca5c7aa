/*
 * Six exception types, one for each storage target (XML, Access, SQLite) and scope (a whole
 * portfolio or chosen policies). Each one wraps the failure that caused it, so a catch block can
 * tell which writer and which scope failed.
 */
using System;

namespace NorroRo.Common.Exceptions
{
    /// <summary>
    /// Failures while writing the engine's input files for a portfolio or for chosen policies.
    /// </summary>
    public class XmlServiceCarteraException : Exception
    {
        /// <summary>
        /// Both arguments go straight to the Exception constructor, so the inner exception keeps
        /// its own message and stack trace.
        /// </summary>
        public XmlServiceCarteraException(string message, Exception inner) : base(message, inner) { }
    }

    public class XmlServicePolizaException : Exception
    {
        public XmlServicePolizaException(string message, Exception inner) : base(message, inner) { }
    }

    public class AccessServiceCarteraException : Exception
    {
        public AccessServiceCarteraException(string message, Exception inner) : base(message, inner) { }
    }

    public class AccessServicePolizaException : Exception
    {
        public AccessServicePolizaException(string message, Exception inner) : base(message, inner) { }
    }

    public class SQLiteServiceCarteraException : Exception
    {
        public SQLiteServiceCarteraException(string message, Exception inner) : base(message, inner) { }
    }

    public class SQLiteServicePolizaException : Exception
    {
        public SQLiteServicePolizaException(string message, Exception inner) : base(message, inner) { }
    }
}
