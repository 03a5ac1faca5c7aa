/*
 * Streams a tab-indented UTF-8 XML document to a file. The constructor opens the root element, and
 * WriteItem/CloseItem open and close nested records. WriteElement overloads emit leaf elements,
 * and CloseWriter ends and closes the file. Calls must come in document order, with CloseWriter
 * last.
 */
using System.Xml;
using Microsoft.Extensions.Logging;
using NorroRo.Common;

namespace NorroRo.Core.XML
{
    public class WriterXML
    {
        private readonly XmlWriter xmlWriter;
        private readonly ILogger logger;

        /// <summary>
        /// XmlWriter.Create creates or overwrites pathOutput. The root Cotizacion element stays
        /// open until CloseWriter.
        /// </summary>
        public WriterXML(ILogger logger, string pathOutput)
        {
            this.logger = logger;
            var options = new XmlWriterSettings()
            {
                Indent = true,
                IndentChars = "\t",
                Encoding = System.Text.Encoding.UTF8,
                ConformanceLevel = ConformanceLevel.Document
            };
            xmlWriter = XmlWriter.Create(pathOutput, options);
            xmlWriter.WriteStartDocument(true);
            xmlWriter.WriteComment("Archivo creado por R-Cloud v1.0");
            xmlWriter.WriteStartElement("Cotizacion");
        }

        public void WriteItem(string element)
        {
            xmlWriter.WriteStartElement(element);
        }

        public void CloseItem()
        {
            xmlWriter.WriteEndElement();
        }

        public void WriteElement(string element, string value)
        {
            xmlWriter.WriteStartElement(element);
            xmlWriter.WriteValue(value);
            xmlWriter.WriteEndElement();
        }

        public void WriteElement(string element, RAMO value)
        {
            xmlWriter.WriteStartElement(element);
            xmlWriter.WriteValue(value.ToString());
            xmlWriter.WriteEndElement();
        }

        /// <summary>
        /// Also serves int arguments by implicit conversion. XmlWriter formats the double in XML
        /// Schema form, independent of the current culture.
        /// </summary>
        public void WriteElement(string element, double value)
        {
            xmlWriter.WriteStartElement(element);
            xmlWriter.WriteValue(value);
            xmlWriter.WriteEndElement();
        }
        /// <summary>
        /// WriteEndDocument also closes any record still open. The writer cannot be used after
        /// Close.
        /// </summary>
        public void CloseWriter()
        {
            xmlWriter.WriteEndDocument();
            xmlWriter.Flush();
            xmlWriter.Close();
        }

    }
}
