/*
 * Turns quotation XML bytes into InfoCotizacion objects. GetNode parses the bytes and selects a
 * node by XPath. ProcesoXMLCotizacion reads the header fields, ProcesoXMLIncisos counts the items,
 * and ProcesoXMLIndependiente or ProcesoXMLColectiva fill the item list (plus layers for the
 * collective case) and the validity dates. Every query starts with "//", so XPath searches the
 * whole owning document and the node passed in only identifies that document. Most public methods
 * log and return null on error. Incisos and Capas log and rethrow, so their caller's catch returns
 * null.
 */
using System.Reflection;
using System.Xml;
using System.Xml.Serialization;
using NorroRo.Common;
using NorroRo.Common.Interfaces;
using NorroRo.Common.Plus;
using NorroRo.Common.Tarificacion;

namespace NorroRo.Core.Services
{
    public class XMLTariffService
    {
        private readonly ILogger _logger;
        public XMLTariffService(ILogger logger)
        {
            _logger = logger;
        }

        public Capa_Tariff DeserializaCapa(byte[] XML)
        {
            try
            {
                // A new serializer is built on every call; any deserialization error is logged and
                // turned into null.
                XmlSerializer serial = new XmlSerializer(typeof(Capa_Tariff));
                Capa_Tariff capa = null;
                using (MemoryStream ms = new MemoryStream(XML))
                {
                    ms.Position = 0;
                    capa = (Capa_Tariff)serial.Deserialize(ms);
                }
                return capa;
            }
            catch (Exception e)
            {
                _logger.LogError(e, nameof(DeserializaCapa));
                return null;
            }

        }

        /// <summary>
        /// Has no try/catch, so malformed XML reaches the caller as an exception instead of null.
        /// </summary>
        public Inciso_Tariff DeserializaInciso(byte[] XML)
        {
            XmlSerializer serial = new XmlSerializer(typeof(Inciso_Tariff));
            Inciso_Tariff inciso = null;
            using (MemoryStream ms = new MemoryStream(XML))
            {
                inciso = (Inciso_Tariff)serial.Deserialize(ms);
            }
            return inciso;
        }

        public XmlNode GetNode(byte[] xml_cotizacion, string node)
        {
            try
            {
                using (MemoryStream ms = new MemoryStream(xml_cotizacion))
                {
                    XmlDocument xDoc = new XmlDocument();
                    xDoc.Load(ms);
                    // Returns null when the XPath matches nothing, and also when the bytes are not
                    // valid XML; errors are logged under the label "ProcesaXMLBytes".
                    return xDoc.SelectSingleNode(node);
                }
            }
            catch (Exception ex)
            {
                _logger.LogError(ex, "ProcesaXMLBytes");
                return null;
            }
        }

        public InfoCotizacion ProcesoXMLCotizacion(XmlNode nodoCotizacion)
        {
            try
            {
                int IDCLiente = 0;
                // IDCliente is optional, and a missing or non-numeric value leaves it 0. The four
                // fields below are required: a missing one throws, and the method returns null.
                if (nodoCotizacion.SelectSingleNode("//TB_Cotizaciones/IDCliente") != null)
                    int.TryParse(nodoCotizacion.SelectSingleNode("//TB_Cotizaciones/IDCliente").InnerText, out IDCLiente);
                InfoCotizacion info = new InfoCotizacion()
                {
                    Cotizacion = nodoCotizacion.SelectSingleNode("//TB_Cotizaciones/Cotizacion").InnerText,
                    FechaCreacion = nodoCotizacion.SelectSingleNode("//TB_Cotizaciones/FechaCreacion").InnerText,
                    Moneda = nodoCotizacion.SelectSingleNode("//TB_Cotizaciones/Moneda").InnerText,
                    TipoCartera = nodoCotizacion.SelectSingleNode("//TB_Cotizaciones/TipoCartera").InnerText,
                    IDCliente = IDCLiente
                };
                return info;
            }
            catch (Exception e)
            {
                _logger.LogError(e, nameof(ProcesoXMLCotizacion));
                return null;
            }
        }

        public InfoCotizacion ProcesoXMLIncisos(XmlNode TB_Incisos, InfoCotizacion cotizacion)
        {
            try
            {
                // The count covers every TB_Incisos element in the document, not only the children
                // of the given node.
                cotizacion.TotalIncisos = TB_Incisos.SelectNodes("//TB_Incisos").Count;
                return cotizacion;
            }
            catch (Exception e)
            {
                _logger.LogError(e, nameof(ProcesoXMLIncisos));
                return null;
            }
        }

        public InfoCotizacion ProcesoXMLIndependiente(XmlNode rootNode, InfoCotizacion cotizacion)
        {
            try
            {
                XmlNodeList nodos = rootNode.SelectNodes("//TB_Incisos");
                List<TB_Inciso_Importacion_XML> incisos = new List<TB_Inciso_Importacion_XML>();
                Incisos(nodos, incisos);
                // With no items a new InfoCotizacion carrying Estatus 0 and a message is returned,
                // and the passed-in cotizacion is left without Incisos.
                if (incisos.Count == 0)
                    return new InfoCotizacion()
                    {
                        Estatus = 0,
                        Mensaje = "La cotización no tiene incisos"
                    };
                // The dates come from the first TB_Incisos element in document order.
                ObtenVigenciasIndependiente(rootNode, cotizacion);
                cotizacion.Incisos = incisos;
                return cotizacion;
            }
            catch (Exception e)
            {
                _logger.LogError(e, nameof(ProcesoXMLIndependiente));
                return null;
            }
        }
        public InfoCotizacion ProcesoXMLColectiva(XmlNode rootNode, InfoCotizacion cotizacion)
        {
            try
            {
                XmlNodeList nodos = rootNode.SelectNodes("//TB_Incisos");
                List<TB_Inciso_Importacion_XML> incisos = new List<TB_Inciso_Importacion_XML>();
                // Unlike the individual case, an empty item list is accepted here.
                Incisos(nodos, incisos);
                //Capas
                nodos = rootNode.SelectNodes("//TB_Capas");
                List<Capa_Tariff> capas = new List<Capa_Tariff>();
                Capas(nodos, capas);
                ObtenVigenciasColectiva(rootNode, cotizacion);
                cotizacion.Incisos = incisos;
                cotizacion.Capas = capas;
                return cotizacion;
            }
            catch (Exception e)
            {
                _logger.LogError(e, nameof(ProcesoXMLColectiva));
                return null;
            }
        }

        public void ObtenVigenciasIndependiente(XmlNode rootNode, InfoCotizacion cotizacion)
        {
            try
            {
                DateTime FechaInicio = DateTime.Now;
                // On a parse failure TryParse writes DateTime.MinValue, so the DateTime.Now
                // starting value does not survive. A missing element throws, the catch only logs
                // it, and neither date is assigned.
                DateTime.TryParse(rootNode.SelectSingleNode("//TB_Incisos/FECHA_INICIO").InnerText, out FechaInicio);
                DateTime FechaFin = DateTime.Now;
                DateTime.TryParse(rootNode.SelectSingleNode("//TB_Incisos/FECHA_FIN").InnerText, out FechaFin);
                cotizacion.FechaInicio = FechaInicio;
                cotizacion.FechaFin = FechaFin;
            }
            catch (Exception e)
            {
                _logger.LogError(e, nameof(ObtenVigenciasIndependiente));
            }
        }

        public void ObtenVigenciasColectiva(XmlNode rootNode, InfoCotizacion cotizacion)
        {
            try
            {
                DateTime FechaInicio = DateTime.Now;
                // Same rules as the individual case, but the dates come from TB_DatosGenerales.
                DateTime.TryParse(rootNode.SelectSingleNode("//TB_DatosGenerales/FechaInicio").InnerText, out FechaInicio);
                DateTime FechaFin = DateTime.Now;
                DateTime.TryParse(rootNode.SelectSingleNode("//TB_DatosGenerales/FechaFin").InnerText, out FechaFin);
                cotizacion.FechaInicio = FechaInicio;
                cotizacion.FechaFin = FechaFin;
            }
            catch (Exception e)
            {
                _logger.LogError(e, nameof(ObtenVigenciasColectiva));
            }
        }

        /// <summary>
        /// Maps each TB_Incisos element to a TB_Inciso_Importacion_XML by reflection. A child
        /// element name, with Ñ replaced by NI, must match a public property name exactly, or the
        /// element is ignored.
        /// </summary>
        private void Incisos(XmlNodeList nodos, List<TB_Inciso_Importacion_XML> incisos)
        {
            int ni = 0, tgn = 0;
            try
            {
                for (; ni < nodos.Count; ni++)
                {
                    Type type = typeof(TB_Inciso_Importacion_XML);
                    var to = new TB_Inciso_Importacion_XML();
                    // tgn is declared outside both loops, which is why it is reset to 0 after each
                    // element's children are read.
                    for (; tgn < nodos.Item(ni).ChildNodes.Count; tgn++)
                    {
                        var nombreCampo = nodos.Item(ni).ChildNodes[tgn].Name.Replace("Ñ", "NI");
                        PropertyInfo propiedad;
                        propiedad = type.GetProperty(nombreCampo);
                        if (propiedad != null)
                        {
                            Type t = Nullable.GetUnderlyingType(propiedad.PropertyType) ?? propiedad.PropertyType;
                            object safeValue = null;
                            // RAMO accepts only the texts SISMO and HIDRO; any other value leaves
                            // the property at its default.
                            if (nombreCampo == "RAMO")
                            {
                                safeValue = nodos.Item(ni).ChildNodes[tgn].InnerXml;
                                if (safeValue.Equals("SISMO"))
                                    propiedad.SetValue(to, RAMO.SISMO);
                                if (safeValue.Equals("HIDRO"))
                                    propiedad.SetValue(to, RAMO.HIDRO);
                            }
                            else
                            {
                                // InnerXml keeps markup and escaped entities. Empty text sets null
                                // for non-string types and "" for strings. Otherwise ChangeType
                                // converts to the underlying type, e.g. text 12 on an int?
                                // property gives 12.
                                safeValue = (nodos.Item(ni).ChildNodes[tgn].InnerXml == null || (nodos.Item(ni).ChildNodes[tgn].InnerXml.Length == 0 && t != typeof(string))) ? null : Convert.ChangeType(nodos.Item(ni).ChildNodes[tgn].InnerXml, t);
                                propiedad.SetValue(to, safeValue);
                            }

                        }
                    }
                    tgn = 0;
                    ((ITB_Inciso_Importacion)to).ACTION_INCISO = 1;
                    incisos.Add(to);
                }
            }
            catch (Exception e)
            {
                _logger.LogError(e, nameof(Incisos));
                throw;
            }
        }

        /// <summary>
        /// Fills Capa_Tariff objects with the same name matching and conversion rules as Incisos,
        /// without the RAMO case or the action flag.
        /// </summary>
        private void Capas(XmlNodeList nodos, List<Capa_Tariff> capas)
        {
            int ni = 0, tgn = 0;
            try
            {
                for (; ni < nodos.Count; ni++)
                {
                    Type type = typeof(Capa_Tariff);
                    var to = new Capa_Tariff();
                    for (; tgn < nodos.Item(ni).ChildNodes.Count; tgn++)
                    {
                        var nombreCampo = nodos.Item(ni).ChildNodes[tgn].Name.Replace("Ñ", "NI");
                        PropertyInfo propiedad;
                        propiedad = type.GetProperty(nombreCampo);
                        if (propiedad != null)
                        {
                            Type t = Nullable.GetUnderlyingType(propiedad.PropertyType) ?? propiedad.PropertyType;
                            object safeValue = (nodos.Item(ni).ChildNodes[tgn].InnerXml == null || (nodos.Item(ni).ChildNodes[tgn].InnerXml.Length == 0 && t != typeof(string))) ? null : Convert.ChangeType(nodos.Item(ni).ChildNodes[tgn].InnerXml, t);
                            propiedad.SetValue(to, safeValue);
                        }
                    }
                    tgn = 0;
                    capas.Add(to);
                }
            }
            catch (Exception e)
            {
                _logger.LogError(e, nameof(Capas));
                throw;
            }
        }
    }
}
