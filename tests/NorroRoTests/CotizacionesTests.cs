/*
 * Drives ApiTariffServie as its host calls it. A quotation is sent as UTF-8 XML bytes and stored
 * as a quote portfolio with its location, and its evaluation is started and queued. It can later
 * be recalculated, read back as detail, and have a location edited through serialized XML. Xml
 * holds one earthquake location with deductibles of 2 and coinsurance of 10; tests change it by
 * text replacement. Each call uses a fresh service over the context, configuration and user shared
 * through ServiciosPg, and the asserts read back what the service saved.
 */
using System.Text;
using System.Xml.Serialization;
using Microsoft.EntityFrameworkCore;
using Microsoft.Extensions.Logging.Abstractions;
using NorroRo.Common;
using NorroRo.Common.Tarificacion;
using NorroRo.Core.Services;
using NorroRo.Database.Models.Entity;
using Xunit;

namespace NorroRoTests
{
    /// <summary>
    /// The quotation API (ApiTariffServie) as its host calls it: a quotation given as XML, its
    /// evaluation started, its detail read and a location edited back.
    /// </summary>
    public class CotizacionesTests : ServiciosPg
    {
        /// <summary>An individual earthquake quotation of one location, with its deductibles and coinsurance.</summary>
        private static readonly byte[] Xml = Encoding.UTF8.GetBytes(@"<Cotizacion>
  <TB_Cotizaciones><Cotizacion>COT-7</Cotizacion><FechaCreacion>2024-01-01</FechaCreacion><Moneda>1</Moneda><TipoCartera>3</TipoCartera></TB_Cotizaciones>
  <TB_Incisos>
    <IDENTIFICADOR>U-1</IDENTIFICADOR><FECHA_INICIO>2024-01-01</FECHA_INICIO><FECHA_FIN>2099-12-31</FECHA_FIN>
    <INM_VALOR_ASEGURABLE>1000000</INM_VALOR_ASEGURABLE><CONT_VALOR_ASEGURABLE>200000</CONT_VALOR_ASEGURABLE><CONSEC_VALOR_ASEGURABLE>0</CONSEC_VALOR_ASEGURABLE><CONVENIO_VALOR_ASEGURABLE>0</CONVENIO_VALOR_ASEGURABLE>
    <PORCENTAJE_RETENCION>100</PORCENTAJE_RETENCION><TIPO_PRIMER_RIESGO>0000</TIPO_PRIMER_RIESGO>
    <INM_LIMITE_MAXIMO>1000000</INM_LIMITE_MAXIMO><CONT_LIMITE_MAXIMO>200000</CONT_LIMITE_MAXIMO><CONSEC_LIMITE_MAXIMO>0</CONSEC_LIMITE_MAXIMO><CONVENIO_LIMITE_MAXIMO>0</CONVENIO_LIMITE_MAXIMO>
    <INM_DEDUCIBLE>2</INM_DEDUCIBLE><CONT_DEDUCIBLE>2</CONT_DEDUCIBLE><CONSEC_DEDUCIBLE>0</CONSEC_DEDUCIBLE><CONVENIO_DEDUCIBLE>0</CONVENIO_DEDUCIBLE>
    <INM_COASEGURO>10</INM_COASEGURO><CONT_COASEGURO>10</CONT_COASEGURO><CONSEC_COASEGURO>0</CONSEC_COASEGURO><CONVENIO_COASEGURO>0</CONVENIO_COASEGURO>
    <CLAVE_PAIS>52</CLAVE_PAIS><LATITUD>19.43</LATITUD><LONGITUD>-99.13</LONGITUD><TIPO_CONSTRUCCION>C2</TIPO_CONSTRUCCION><USO_INMUEBLE>1</USO_INMUEBLE><NUM_PISOS>3</NUM_PISOS>
  </TB_Incisos>
</Cotizacion>");

        /// <summary>
        /// A new service is built for each call on the same context, so state passes between calls
        /// only through the context and the database.
        /// </summary>
        private ApiTariffServie Api() => new ApiTariffServie(configuracion, NullLogger.Instance, contexto);

        [Fact]
        public async Task NewQuotationStartsItsEvaluation()
        {
            DetalleCotizacion alta = await Api().AltaCotizacion(new AltaCotizacionModel { Ramo = "sismo", xml_cotizacion = Xml }, usuario);

            // Success is status 1 with this message; a malformed quotation gives status 0 with the
            // format message.
            Assert.Equal((1, "La cotización se esta evaluando."), (alta.Estatus, alta.Mensaje));
            TB_Cartera cotizacion = contexto.TB_Cartera.Single();
            Assert.Equal(cotizacion.CarteraId, alta.IDCotizacion);
            // The engine started on the quotation's input, in the taken copy, queued for its evaluation.
            TB_Queue cola = Assert.Single(contexto.TB_Queue);
            // The queue row ties type CALCULO, the quotation's evaluation and its portfolio
            // together.
            Assert.Equal((TIPO_QUEUE.CALCULO, contexto.TB_Evaluacion.Single().EvaluacionId, cotizacion.CarteraId), (cola.Tipo, cola.ReferenceId, cola.CarteraId));
            Assert.True(cola.ProcesoPID > 0);
            // The quotation name COT-7 becomes the policy number in the input file, written
            // directly under dir/tmp/<user id>.
            Assert.Contains("<NUM_POLIZA>COT-7</NUM_POLIZA>", File.ReadAllText(Path.Combine(dir, "tmp", usuario.Id.ToString(), Constants.File_Independiente)));
        }

        [Fact]
        public async Task EmptyValueIsNoValueAndAWrongOneRefusesTheQuotation()
        {
            // Con inserts an ANIO_CONSTRUCCION element holding the given text right after
            // NUM_PISOS.
            byte[] Con(string anio) => Encoding.UTF8.GetBytes(Encoding.UTF8.GetString(Xml).Replace("<NUM_PISOS>3</NUM_PISOS>", $"<NUM_PISOS>3</NUM_PISOS><ANIO_CONSTRUCCION>{anio}</ANIO_CONSTRUCCION>"));

            // "s/d" cannot be read as a year, so the whole quotation is refused and no portfolio
            // is stored.
            DetalleCotizacion mala = await Api().AltaCotizacion(new AltaCotizacionModel { Ramo = "sismo", xml_cotizacion = Con("s/d") }, usuario);
            Assert.Equal((0, "Ocurrio un error con el formato del XML"), (mala.Estatus, mala.Mensaje));
            Assert.Empty(contexto.TB_Cartera);

            // An empty element counts as no value: the quotation is accepted and the stored year
            // is null.
            DetalleCotizacion alta = await Api().AltaCotizacion(new AltaCotizacionModel { Ramo = "sismo", xml_cotizacion = Con("") }, usuario);
            Assert.Equal((1, "La cotización se esta evaluando."), (alta.Estatus, alta.Mensaje));
            Assert.Null(contexto.TB_Inciso.AsNoTracking().Single().ANIO_CONSTRUCCION);
        }

        [Fact]
        public async Task QuotationKeepsItsDeductiblesSoItIsEvaluated()
        {
            await Api().AltaCotizacion(new AltaCotizacionModel { Ramo = "sismo", xml_cotizacion = Xml }, usuario);
            int id = contexto.TB_Cartera.Single().CarteraId;
            // The first run ends (its queue row goes, its engine copy is given back).
            contexto.TB_Queue.RemoveRange(contexto.TB_Queue);
            contexto.SaveChanges();
            File.Delete(Path.Combine(dir, "PATM", "1", "PATM.lock"));

            DetalleCotizacion calculo = await Api().CalculaCotizacion(usuario, id);
            Assert.Equal((1, "La cotización se esta evaluando."), (calculo.Estatus, calculo.Mensaje));
            TB_Inciso inciso = contexto.TB_Inciso.AsNoTracking().Single();
            // After recalculation the stored location still has deductibles 2 and 2 and
            // coinsurance 10 and 10, as in Xml.
            Assert.Equal((2.0, 2.0, 10.0, 10.0), (inciso.INM_DEDUCIBLE, inciso.CONT_DEDUCIBLE, inciso.INM_COASEGURO, inciso.CONT_COASEGURO));
        }

        [Fact]
        public async Task LocationOfTheDetailIsEdited()
        {
            await Api().AltaCotizacion(new AltaCotizacionModel { Ramo = "sismo", xml_cotizacion = Xml }, usuario);
            int id = contexto.TB_Cartera.Single().CarteraId;

            // The detail holds exactly one location. After NUM_PISOS is changed to 7, the location
            // is serialized back with XmlSerializer.
            Inciso_Tariff detalle = Assert.Single((await Api().GetDetalleCotizacion(id)).Incisos);
            detalle.NUM_PISOS = 7;
            var xml = new MemoryStream();
            new XmlSerializer(typeof(Inciso_Tariff)).Serialize(xml, detalle);
            // EditaInciso takes the location's XML bytes. The stored NUM_PISOS, a nullable short,
            // becomes 7.
            EdicionResponse edicion = await Api().EditaInciso(new XmlIncisoModel { xml_inciso = xml.ToArray() });

            Assert.Equal((1, "Se ha actualizado correctamente el inciso."), (edicion.Estatus, edicion.Mensaje));
            Assert.Equal((short?)7, contexto.TB_Inciso.AsNoTracking().Single().NUM_PISOS);
        }

        /// <summary>Policy validation (ValidacionService) as the quotation API calls it.</summary>
        [Fact]
        public async Task RegulatoryQuotationWithoutLocationsIsStoredInvalid()
        {
            // Sets up a regulatory quote portfolio whose one policy has no locations but is marked
            // valid, with a ValidationResumen asking for regulatory results.
            var cartera = new TB_Cartera { Estatus = ESTATUS.ACTIVO, IsAQuote = true, TipoCartera = TIPO_CARTERA.REGULATORIA, Cartera = "COT-R", AppUserId = usuario.Id, FechaCreacion = DateTime.Now };
            contexto.TB_Cartera.Add(cartera);
            contexto.TB_Poliza.Add(new TB_Poliza
            {
                NumPoliza = "COT-R", TipoPoliza = TIPO_POLIZA.INDEPENDIENTE, Ramo = RAMO.SISMO, IsValid = true, AppUserId = usuario.Id, Cartera = cartera,
                FechaInicio = new DateTime(2024, 1, 1), FechaFin = new DateTime(2099, 12, 31),
                ValidationResumen = TariffConfig.Serialize(new TariffConfig { Tipo_Resultados = TIPO_CARTERA.REGULATORIA }),
            });
            contexto.SaveChanges();

            // Validation runs inside CalculaCotizacion. The refusal message joins two sentences,
            // and the policy is saved with IsValid false.
            DetalleCotizacion calculo = await Api().CalculaCotizacion(usuario, cartera.CarteraId);

            Assert.Equal("La cotización no es válida. La cotización no tiene Incisos.", calculo.Mensaje);
            Assert.False(contexto.TB_Poliza.AsNoTracking().Single().IsValid);
        }
    }
}
