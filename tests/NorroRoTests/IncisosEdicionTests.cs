/*
 * Edits insured locations through IncisoService as a form round trip would, on the ServiciosPg
 * context. Poliza seeds a portfolio of a given kind with one earthquake policy and location. Each
 * test reads a location with GetIncisoUI into that kind's import row, changes it, and clears the
 * change tracker to act as a later request. It then saves with the matching SetInciso method and
 * re-reads the stored TB_Inciso without tracking. Rows of a location covered for both lines are
 * linked by KeyPair: the HIDRO row holds its SISMO row's Id, and the SISMO row holds 0.
 */
using System.Text.Json;
using Microsoft.EntityFrameworkCore;
using Microsoft.Extensions.Logging.Abstractions;
using NorroRo.Common;
using NorroRo.Core.Services;
using NorroRo.Database.Models.Entity;
using Xunit;

namespace NorroRoTests
{
    /// <summary>
    /// A location edited as the platform's form does (IncisoService): read into the import row of its
    /// portfolio's kind with GetIncisoUI, changed, saved back in a later request.
    /// </summary>
    public class IncisosEdicionTests : ServiciosPg
    {
        /// <summary>An individual earthquake policy of one location with its deductibles (2%) and coinsurance (10%).</summary>
        private TB_Poliza Poliza(TIPO_CARTERA tipo)
        {
            // The portfolio is attached through the Cartera navigation, so one SaveChanges inserts
            // portfolio, policy and location and fills their Ids.
            var cartera = new TB_Cartera { Cartera = "Cartera " + tipo, TipoCartera = tipo, AppUserId = usuario.Id, FechaCreacion = DateTime.Now, Moneda = TIPO_MONEDA.PESOS, Estatus = ESTATUS.ACTIVO };
            var poliza = new TB_Poliza
            {
                NumPoliza = "P-" + tipo, TipoPoliza = TIPO_POLIZA.INDEPENDIENTE, Ramo = RAMO.SISMO, IsValid = true, AppUserId = usuario.Id, Cartera = cartera,
                FechaInicio = new DateTime(2024, 1, 1), FechaFin = new DateTime(2024, 12, 31),
                Incisos = new List<TB_Inciso> { new TB_Inciso
                {
                    RAMO = RAMO.SISMO, IDENTIFICADOR = "I-1", CLAVE_PAIS = 52, CODIGO_LOCALIZACION = 52, LATITUD = 19.43, LONGITUD = -99.13,
                    INM_VALOR_ASEGURABLE = 1_000_000, CONT_VALOR_ASEGURABLE = 100_000, PORCENTAJE_RETENCION = 100, TIPO_PRIMER_RIESGO = "0000",
                    INM_LIMITE_MAXIMO = 1_000_000, CONT_LIMITE_MAXIMO = 100_000, CONSEC_LIMITE_MAXIMO = 0, CONVENIO_LIMITE_MAXIMO = 0,
                    INM_DEDUCIBLE = 2, CONT_DEDUCIBLE = 2, CONSEC_DEDUCIBLE = 0, CONVENIO_DEDUCIBLE = 0, INM_COASEGURO = 10, CONT_COASEGURO = 10, CONSEC_COASEGURO = 0, CONVENIO_COASEGURO = 0,
                    TIPO_CONSTRUCCION = "C2", USO_INMUEBLE = 1, NUM_PISOS = 3, ANIO_CONSTRUCCION = 1990,
                } }
            };
            contexto.TB_Poliza.Add(poliza);
            contexto.SaveChanges();
            return poliza;
        }

        [Fact]
        public async Task IndividualLocationKeepsItsDeductiblesThroughTheEdit()
        {
            // Regulatory: the form shows the deductibles and coinsurance, the save keeps them.
            TB_Poliza poliza = Poliza(TIPO_CARTERA.REGULATORIA);
            int id = poliza.Incisos.Single().Id;
            // For a regulatory portfolio, RawData is the Regulatorio import row; a different kind
            // would make this cast throw.
            var regulatoria = (NorroRo.Common.Regulatorio.TB_Inciso_Importacion)(await new IncisoService(NullLogger.Instance, contexto).GetIncisoUI(poliza, id)).RawData;
            Assert.Equal((2.0, 2.0, 10.0, 10.0), (regulatoria.INM_DEDUCIBLE, regulatoria.CONT_DEDUCIBLE, regulatoria.INM_COASEGURO, regulatoria.CONT_COASEGURO));
            regulatoria.NUM_PISOS = 5;
            // Clearing the tracker drops what GetIncisoUI loaded, so the save attaches the edited
            // row as a separate request would.
            contexto.ChangeTracker.Clear();
            DataBaseResponse guardada = await new IncisoService(NullLogger.Instance, contexto).SetIncisoRegulatorio(poliza, regulatoria);
            // On failure, the message lists each FieldValidator's field and text when RawData
            // carries them.
            Assert.True(guardada.dataBaseState == DataBaseState.OK, string.Join("; ", (guardada.RawData as List<FieldValidator>)?.Select(f => f.Campo + " " + f.Mensaje) ?? new string[0]));
            TB_Inciso inciso = contexto.TB_Inciso.AsNoTracking().Single(i => i.Id == id);
            Assert.Equal(((short?)5, 2.0, 10.0), (inciso.NUM_PISOS, inciso.INM_DEDUCIBLE, inciso.INM_COASEGURO));

            // Updated portfolio (its earthquake fields): a changed deductible is stored.
            contexto.ChangeTracker.Clear();
            poliza = Poliza(TIPO_CARTERA.ACTUALIZADA);
            id = poliza.Incisos.Single().Id;
            var actualizada = (NorroRo.Common.Plus.TB_Inciso_Importacion)(await new IncisoService(NullLogger.Instance, contexto).GetIncisoUI(poliza, id)).RawData;
            // The updated portfolio's row shows the stored deductible and coinsurance as its
            // _SISMO fields.
            Assert.Equal((2.0, 10.0), (actualizada.INM_DEDUCIBLE_SISMO, actualizada.INM_COASEGURO_SISMO));
            actualizada.INM_DEDUCIBLE_SISMO = 5;
            contexto.ChangeTracker.Clear();
            guardada = await new IncisoService(NullLogger.Instance, contexto).SetIncisoActualizado(poliza, actualizada);
            Assert.Equal(DataBaseState.OK, guardada.dataBaseState);
            // INM_DEDUCIBLE_SISMO set to 5 is stored in the entity's INM_DEDUCIBLE.
            Assert.Equal(5.0, contexto.TB_Inciso.AsNoTracking().Single(i => i.Id == id).INM_DEDUCIBLE);
        }

        [Fact]
        public async Task ConsequentialPercentagesSurviveTheFormsRoundTrip()
        {
            // Updated portfolio: the row goes to the page as JSON and comes back unchanged; the
            // consequential deductible (10%, 36.5 days) and coinsurance (5%, 18.25 days) stay as stored.
            TB_Poliza poliza = Poliza(TIPO_CARTERA.ACTUALIZADA);
            TB_Inciso guardado = poliza.Incisos.Single();
            (guardado.CONSEC_DEDUCIBLE, guardado.CONSEC_COASEGURO) = (10, 5);
            // Saving the tracked location stores 10 and 5 before it is read for the form.
            contexto.SaveChanges();
            object leida = (await new IncisoService(NullLogger.Instance, contexto).GetIncisoUI(poliza, guardado.Id)).RawData;
            // The round trip through JSON keeps only what serializes, so the consequential values
            // coming back as 10 and 5 show that they travel with the row.
            var devuelta = JsonSerializer.Deserialize<NorroRo.Common.Plus.TB_Inciso_Importacion>(JsonSerializer.Serialize(leida));
            contexto.ChangeTracker.Clear();
            DataBaseResponse guardada = await new IncisoService(NullLogger.Instance, contexto).SetIncisoActualizado(poliza, devuelta);
            Assert.Equal(DataBaseState.OK, guardada.dataBaseState);
            TB_Inciso inciso = contexto.TB_Inciso.AsNoTracking().Single(i => i.Id == guardado.Id);
            Assert.Equal((10.0, 5.0), (inciso.CONSEC_DEDUCIBLE, inciso.CONSEC_COASEGURO));
        }

        [Fact]
        public async Task ALocationOfBothLinesIsSavedAsAPairAndEditedWithItsFloodRow()
        {
            // Collective regulatory AMBOS policy: a new location gives a SISMO row and its HIDRO partner; an
            // edit of the SISMO row updates both, the flood fields kept.
            TB_Poliza poliza = Poliza(TIPO_CARTERA.REGULATORIA);
            (poliza.Ramo, poliza.TipoPoliza) = (RAMO.AMBOS, TIPO_POLIZA.SEMIAGRUPADA);
            // The tracked policy was changed in place, so this save stores its AMBOS line and
            // SEMIAGRUPADA type.
            contexto.SaveChanges();
            var servicio = new IncisoService(NullLogger.Instance, contexto);
            // The existing location's row serves as the template for the new one.
            var nueva = (NorroRo.Common.Regulatorio.TB_Inciso_Importacion)(await servicio.GetIncisoUI(poliza, poliza.Incisos.Single().Id)).RawData;
            (nueva.IncisoId, nueva.IDENTIFICADOR, nueva.CLAVE_ESTADO, nueva.CODIGO_POSTAL, nueva.TIPO_CUBIERTA, nueva.SOBREELEVACION_DESPLANTE) = (null, "I-2", 9, 6000, 1, 2);
            contexto.ChangeTracker.Clear();
            // With IncisoId null, the row is saved as a new location, I-2, under the AMBOS policy.
            DataBaseResponse guardada = await servicio.SetIncisoRegulatorio(poliza, nueva);
            Assert.True(guardada.dataBaseState == DataBaseState.OK, string.Join("; ", (guardada.RawData as List<FieldValidator>)?.Select(f => f.Campo + " " + f.Mensaje) ?? new string[0]));
            TB_Inciso sismo = contexto.TB_Inciso.AsNoTracking().Single(i => i.IDENTIFICADOR == "I-2" && i.RAMO == RAMO.SISMO);
            // The HIDRO row's KeyPair is the Id of the SISMO row saved with it.
            Assert.Equal(sismo.Id, contexto.TB_Inciso.AsNoTracking().Single(i => i.IDENTIFICADOR == "I-2" && i.RAMO == RAMO.HIDRO).KeyPair);

            contexto.ChangeTracker.Clear();
            // The edit starts from the SISMO row alone; its HIDRO partner isn't passed.
            var editada = (NorroRo.Common.Regulatorio.TB_Inciso_Importacion)(await servicio.GetIncisoUI(poliza, sismo.Id)).RawData;
            editada.NUM_PISOS = 5;
            contexto.ChangeTracker.Clear();
            guardada = await servicio.SetIncisoRegulatorio(poliza, editada);
            Assert.Equal(DataBaseState.OK, guardada.dataBaseState);
            // OrderBy RAMO puts the SISMO row first, as the expected tuples show.
            var filas = contexto.TB_Inciso.AsNoTracking().Where(i => i.IDENTIFICADOR == "I-2").OrderBy(i => i.RAMO).ToList();
            // Both rows take NUM_PISOS 5, while the SISMO row keeps KeyPair 0 and the HIDRO row
            // keeps its link.
            Assert.Equal(new[] { ((short?)5, 0), ((short?)5, sismo.Id) }, filas.Select(i => (i.NUM_PISOS, i.KeyPair)));
            // The HIDRO row keeps the SOBREELEVACION_DESPLANTE of 2 set at its creation, and
            // CODIGO_POSTAL 6000 is stored as CODIGO_LOCALIZACION.
            Assert.Equal((2.0, 6000), (filas[1].SOBREELEVACION_DESPLANTE, filas[1].CODIGO_LOCALIZACION));
        }

        [Fact]
        public async Task ACumuloLocationIsSavedInTheRowsOfItsPolicysLines()
        {
            // Cumulo AMBOS policy of two locations, each a SISMO row with its HIDRO partner: an edit of
            // the second writes its own two rows, each keeping its line, and leaves the first alone.
            TB_Poliza poliza = Poliza(TIPO_CARTERA.CUMULOS);
            // The line is changed on the tracked policy and saved together with the rows below.
            poliza.Ramo = RAMO.AMBOS;
            int primero = poliza.Incisos.Single().Id;
            // Builds a row of location I-2 with TIPO_INMUEBLE_AMIS "1" and the given line and
            // KeyPair.
            TB_Inciso Fila(RAMO ramo, int keyPair) => new TB_Inciso { PolizaId = poliza.PolizaId, RAMO = ramo, IDENTIFICADOR = "I-2", KeyPair = keyPair, CLAVE_PAIS = 52, LATITUD = 19.4, LONGITUD = -99.1, TIPO_CONSTRUCCION = "G", TIPO_INMUEBLE_AMIS = "1" };
            TB_Inciso segundo = Fila(RAMO.SISMO, 0);
            // One save adds a HIDRO partner to the first location and the second location's SISMO
            // row, which gets its Id.
            contexto.TB_Inciso.AddRange(Fila(RAMO.HIDRO, primero), segundo);
            contexto.SaveChanges();
            // The second HIDRO row is added only after that save, once segundo.Id can be its
            // KeyPair.
            contexto.TB_Inciso.Add(Fila(RAMO.HIDRO, segundo.Id));
            contexto.SaveChanges();
            var servicio = new IncisoService(NullLogger.Instance, contexto);
            // For a cumulo portfolio, RawData is the Cumulos import row.
            var editada = (NorroRo.Common.Cumulos.TB_Cumulo_Importacion)(await servicio.GetIncisoUI(poliza, segundo.Id)).RawData;
            editada.NUM_CUMULO = "7";
            contexto.ChangeTracker.Clear();
            Assert.Equal(DataBaseState.OK, (await servicio.SetIncisoCumulo(poliza, editada)).dataBaseState);
            // By Id: the first SISMO row without TIPO_INMUEBLE_AMIS, its HIDRO partner still "1",
            // then the second pair. Both rows of that pair are now "7" from the edited NUM_CUMULO,
            // and each keeps its line and KeyPair.
            Assert.Equal(new[] { (RAMO.SISMO, 0, (string)null), (RAMO.HIDRO, primero, "1"), (RAMO.SISMO, 0, "7"), (RAMO.HIDRO, segundo.Id, "7") },
                contexto.TB_Inciso.AsNoTracking().OrderBy(i => i.Id).ToList().Select(i => (i.RAMO, i.KeyPair, i.TIPO_INMUEBLE_AMIS)));

            // The policy as a flood one: a new location is one HIDRO row.
            (poliza.Ramo, editada.IDENTIFICADOR, editada.ACTION_INCISO) = (RAMO.HIDRO, "I-3", 1);
            // With the policy as HIDRO, ACTION_INCISO 1 and the new identifier I-3, the save
            // writes a single row.
            Assert.Equal(DataBaseState.OK, (await servicio.SetIncisoCumulo(poliza, editada)).dataBaseState);
            Assert.Equal(new[] { RAMO.HIDRO }, contexto.TB_Inciso.AsNoTracking().Where(i => i.IDENTIFICADOR == "I-3").Select(i => i.RAMO));
        }

        [Fact]
        public async Task PairedLocationsFillTheirPage()
        {
            // Two locations, each covered for earthquake and flood (a flood row paired to its
            // earthquake row): a page of two lists both, as many as CountIncisos counts.
            TB_Poliza poliza = Poliza(TIPO_CARTERA.REGULATORIA);
            TB_Inciso Fila(RAMO ramo, string identificador, int keyPair) => new TB_Inciso { PolizaId = poliza.PolizaId, RAMO = ramo, IDENTIFICADOR = identificador, KeyPair = keyPair, CLAVE_PAIS = 52, TIPO_CONSTRUCCION = "C2", USO_INMUEBLE = 1, NUM_PISOS = 3 };
            // The HIDRO partner of the seeded location I-1.
            contexto.TB_Inciso.Add(Fila(RAMO.HIDRO, "I-1", poliza.Incisos.Single().Id));
            TB_Inciso segundo = Fila(RAMO.SISMO, "I-2", 0);
            contexto.TB_Inciso.Add(segundo);
            contexto.SaveChanges();
            // Added after that save, once segundo.Id exists for its KeyPair.
            contexto.TB_Inciso.Add(Fila(RAMO.HIDRO, "I-2", segundo.Id));
            contexto.SaveChanges();
            var servicio = new IncisoService(NullLogger.Instance, contexto);
            // A page of two must hold both locations, not two rows of one, with I-2 listed before
            // I-1.
            var pagina = (List<NorroRo.Common.ViewsModels.IncisoViewModel>)servicio.GetAllIncisos(TIPO_CARTERA.REGULATORIA, poliza.PolizaId, 0, 2).RawData;
            Assert.Equal(new[] { "I-2", "I-1" }, pagina.Select(i => i.Identificador));
            // Four rows, two per location, count as 2, so CountIncisos counts locations rather
            // than rows.
            Assert.Equal(2, (int)(await servicio.CountIncisos(poliza.PolizaId)).RawData);
        }
    }
}
