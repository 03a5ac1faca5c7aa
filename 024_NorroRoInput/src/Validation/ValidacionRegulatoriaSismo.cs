/*
 * Checks one imported insurance record at a time and a table of policy layers, appending every
 * finding as a FieldValidator to the shared list fields instead of throwing or stopping. Valida
 * runs the financial, location, structure and special-column checks in turn on the reader's
 * current row and returns the summed insurable value that ValidaFinanciero builds. ValidaCapas
 * works separately on a DataTable of layers and compares their limits against an insurable value
 * passed in by the caller. The injected TypeImportDB picks which rules apply, through its Capas
 * flag and its Ramo branch. CamposEspeciales is filled once from the first reader seen and then
 * reused.
 */
using System.Data.Common;
using System.Linq;

using NorroRo.Common;
using Microsoft.Extensions.Logging;
using System.Collections.Generic;
using System.Data;
using NorroRo.Locale;
using System;

namespace NorroRo.Input.Validation
{
	/// <summary>
	/// Reglas de negocio generales, no se basan en un clausulado o archivo Xbrl especifico, </br>
	/// fueron definidos por el area de sistemas.
	/// </summary>
	public class ValidacionRegulatoriaSismo : IAccessValidador
	{
		/// <summary>
		/// Accumulates the findings of every call on this instance, across records and across
		/// ValidaCapas; nothing here clears it, so one instance holds all results of a run.
		/// </summary>
		public List<FieldValidator> fields;
		private readonly ILogger _logger;
		/// <summary>
		/// Its Capas flag turns the first-risk limit checks off, and its Ramo value enables the
		/// SOBREELEVACION_DESPLANTE and OCUPANTES checks.
		/// </summary>
		TypeImportDB _typeAccess;

		/// <summary>
		/// Stays null until the first ValidaEspeciales call, which fills it from that reader's
		/// column names; it is not rebuilt later, so every later reader is assumed to have the same
		/// columns.
		/// </summary>
		public List<string> CamposEspeciales;

		/// <summary>
		/// Starts with an empty findings list.
		/// </summary>
		public ValidacionRegulatoriaSismo(ILogger _logger, TypeImportDB _typeAccess)
		{
			this._logger = _logger;
			this._typeAccess = _typeAccess;
			fields = new List<FieldValidator>();
		}

		/// <summary>
		/// Returns the live list rather than a copy, so entries added afterwards also show up in
		/// it.
		/// </summary>
		public List<FieldValidator> GetFields()
		{
			return fields;
		}

		/// <summary>
		/// Only ValidaFinanciero produces a value; the other three steps only add entries. For
		/// example, INM 100, CONT 50, an empty CONVENIO and CONSEC 20 return 170 and add one
		/// warning.
		/// </summary>
		public double Valida(DbDataReader data, int numReg)
		{
			double asegurable = ValidaFinanciero(data, numReg);
			ValidaLocalizacion(data, numReg);
			ValidaEstructura(data, numReg);
			ValidaEspeciales(data, numReg);

			return asegurable;
		}

		/// <summary>
		/// One row of the layer table; the numbers are nullable so that an empty cell stays apart
		/// from a real 0.
		/// </summary>
		class Capa
		{
			public string? NumeroPoliza { get; set; }
			public string? NumeroCapa { get; set; }
			public double? Retencion { get; set; }
			public double? Coaseguro { get; set; }
			public double? LimiteMaximo { get; set; }
		}

		/// <summary>
		/// Each row must have the columns NumeroPoliza, NumeroCapa, Retencion, Coaseguro and
		/// LimiteMaximo, or the DataRow indexer throws. Findings here carry no record number,
		/// unlike those from the reader checks.
		/// </summary>
		public void ValidaCapas(DataTable data, double ValorAsegurable)
		{
			List<Capa> capas = new List<Capa>();
			foreach (DataRow row in data.Rows)
			{
				// A DBNull or empty value (an empty cell of a converted workbook) becomes null; a
				// value that is present but not numeric makes double.Parse throw a FormatException
				// rather than add a validation entry.
				capas.Add(new Capa
				{
					NumeroPoliza = row["NumeroPoliza"]?.ToString(),
					NumeroCapa = row["NumeroCapa"]?.ToString(),
					Retencion = row["Retencion"] != null && !row["Retencion"].Equals(DBNull.Value) && !row["Retencion"].Equals("") ? double.Parse(row["Retencion"].ToString()!) : null,
					Coaseguro = row["Coaseguro"] != null && !row["Coaseguro"].Equals(DBNull.Value) && !row["Coaseguro"].Equals("") ? double.Parse(row["Coaseguro"].ToString()!) : null,
					LimiteMaximo = row["LimiteMaximo"] != null && !row["LimiteMaximo"].Equals(DBNull.Value) && !row["LimiteMaximo"].Equals("") ? double.Parse(row["LimiteMaximo"].ToString()!) : null,
				});
			}
			//Orden ASC
			capas = capas.OrderBy(i => i.LimiteMaximo).ToList();
			//buscamos el Deducible
			Capa capaInicial = capas.First();
			// Layers are sorted ascending by LimiteMaximo, so the first one is the lowest limit;
			// null limits sort ahead of every value. An empty table makes First throw
			// InvalidOperationException. The policy is treated as AGRUPADA unless that lowest
			// layer carries a Retencion, in which case it is SEMIAGRUPADA.
			TIPO_POLIZA tipoPoliza = TIPO_POLIZA.AGRUPADA;
			if (capaInicial.Retencion != null)
			{
				tipoPoliza = TIPO_POLIZA.SEMIAGRUPADA;
			}

			// Stays 0 for SEMIAGRUPADA, where it is never read.
			double Deducible = 0;
			if (tipoPoliza == TIPO_POLIZA.AGRUPADA)
			{
				if (string.IsNullOrEmpty(capaInicial.NumeroPoliza))
				{
					fields.Add(new FieldValidator("NumeroPoliza", "El campo se encuentra vacío.", RVALIDACION.WARNING));
				}
				if (string.IsNullOrEmpty(capaInicial.NumeroCapa))
				{
					fields.Add(new FieldValidator("NumeroCapa", string.Format("El campo se encuentra vacío, Póliza {0}.", capaInicial.NumeroCapa), RVALIDACION.WARNING));
				}

				//El limite maximo de la capa inicial es igual o inferior  el asegurable
				if (capaInicial.LimiteMaximo > ValorAsegurable)
				{
					// Comparisons with a null LimiteMaximo are false, so a lowest layer with no
					// limit passes this check.
					fields.Add(new FieldValidator("Capa0", "El deducible no puede ser mayor al Valor Asegurable de la Póliza.", RVALIDACION.ERROR));
					// Stops at once, so none of the later layers are checked after this error.
					return;
				}

				// A null limit gives a deductible of 0, so any positive limit on the next layer
				// passes the check against it.
				Deducible = capaInicial.LimiteMaximo ?? 0;
				//Eliminamos la cap inicial que siempre tendra valores de pimas como 0,0,0,0
				capas.Remove(capaInicial);
			}


			//Hacemos las validaciones de cada una de la capas

			for (int i = 0; i < capas.Count; i++)
			{
				// For AGRUPADA this list no longer holds the deductible layer; for SEMIAGRUPADA
				// every layer is checked, the lowest one included.
				Capa capa = capas[i];
				if (string.IsNullOrEmpty(capa.NumeroPoliza))
				{
					fields.Add(new FieldValidator("NumeroPoliza", "El campo se encuentra vacío.", RVALIDACION.WARNING));
				}
				if (string.IsNullOrEmpty(capa.NumeroCapa))
				{
					fields.Add(new FieldValidator("NumeroCapa", string.Format("El campo se encuentra vacío, Póliza {0}.", capa.NumeroPoliza), RVALIDACION.WARNING));
				}

				// Coaseguro is required only for AGRUPADA; SEMIAGRUPADA layers are never checked
				// for it.
				if (tipoPoliza == TIPO_POLIZA.AGRUPADA)
				{
					if (!capa.Coaseguro.HasValue)
					{
						fields.Add(new FieldValidator("Coaseguro", string.Format("El campo se encuentra vacío, Póliza {0}.", capa.NumeroPoliza), RVALIDACION.WARNING));
					}
					else
					{
						if (capa.Coaseguro < 0 || capa.Coaseguro > 100)
						{
							fields.Add(new FieldValidator("Coaseguro", string.Format("El valor del campo no puede ser menor a 0 o mayor a 100, Póliza {0},Capa {1}.", capa.NumeroPoliza, capa.NumeroCapa), RVALIDACION.ERROR));
						}
					}
				}
				// Checked for both policy types; the range 0 to 100 is inclusive, so 100 passes
				// and 100.5 is an error.
				if (!capa.Retencion.HasValue)
				{
					fields.Add(new FieldValidator("Retencion", string.Format("El campo se encuentra vacío, Póliza {0}.", capa.NumeroCapa), RVALIDACION.WARNING));
				}
				else
				{
					if (capa.Retencion < 0 || capa.Retencion > 100)
					{
						fields.Add(new FieldValidator("Retencion", string.Format("El valor del campo no puede ser menor a 0 o mayor a 100, Póliza {0},Capa {1}.", capa.NumeroPoliza, capa.NumeroCapa), RVALIDACION.ERROR));
					}
				}
				// Index 0 here is the first real layer, because the deductible layer was already
				// removed for AGRUPADA. For example, a deductible of 500000 means this layer's
				// limit must be above 500000.
				if (i == 0 && tipoPoliza == TIPO_POLIZA.AGRUPADA)
				{
					if (capa.LimiteMaximo <= Deducible)
					{
						fields.Add(new FieldValidator("LimiteMaximo", string.Format("El Límite Máximo de la capa no puede ser igual o menor al deducible, Póliza {0}, Capa {1}.", capa.NumeroPoliza, capa.NumeroCapa), RVALIDACION.ERROR));
					}
				}

				// The last layer has no next layer, and this bound keeps capas[i + 1] inside the
				// list.
				if (i < capas.Count - 1)
				{
					if (capa.LimiteMaximo > capas[i + 1].LimiteMaximo)
					{
						fields.Add(new FieldValidator("LimiteMaximo", string.Format("El Límite Máximo de la capa no puede ser igual o mayor Limite Máximo de la siguiente capa., Póliza Póliza {0}, Capa {1}.", capa.NumeroPoliza, capa.NumeroCapa), RVALIDACION.ERROR));
					}
				}
				// Every remaining layer must stay at or below the insurable value; for example
				// 2000000 against an insurable 1500000 adds an error, while a null limit adds
				// nothing.
				if (capa.LimiteMaximo > ValorAsegurable)
				{
					fields.Add(new FieldValidator("LimiteMaximo", string.Format("El Límite Máximo de la capa no puede ser igual o menor al Valor Asegurable de la Póliza, Póliza Póliza {0}, Capa {1}.", capa.NumeroPoliza, capa.NumeroCapa), RVALIDACION.ERROR));
				}


			}
		}




		/// <summary>
		/// Adds up the four insurable values. A DBNull reads as an empty string and gets the
		/// required-field warning, while text that does not parse gets the format warning and adds
		/// nothing to the sum. Parsing uses the current culture's number format.
		/// </summary>
		public double ValidaFinanciero(DbDataReader data, int numReg)
		{
			double ValAse = 0;

			if (string.IsNullOrEmpty(data["INM_VALOR_ASEGURABLE"].ToString()))
			{
				fields.Add(new FieldValidator("INM_VALOR_ASEGURABLE", "El campo es obligatorio.", numReg, RVALIDACION.WARNING));
			}
			else
			{
				double ValInmueble = 0;
				if (double.TryParse(data["INM_VALOR_ASEGURABLE"].ToString(), out ValInmueble))
				{
					ValAse += ValInmueble;
				}
				else
				{
					fields.Add(new FieldValidator("INM_VALOR_ASEGURABLE", "El formato del campo es incorrecto.", numReg, RVALIDACION.WARNING));
				}
			}
			if (string.IsNullOrEmpty(data["CONT_VALOR_ASEGURABLE"].ToString()))
			{
				fields.Add(new FieldValidator("CONT_VALOR_ASEGURABLE", "El campo es obligatorio.", numReg, RVALIDACION.WARNING));
			}
			else
			{
				double ValContenidos = 0;
				if (double.TryParse(data["CONT_VALOR_ASEGURABLE"].ToString(), out ValContenidos))
				{
					ValAse += ValContenidos;
				}
				else
				{
					fields.Add(new FieldValidator("CONT_VALOR_ASEGURABLE", "El formato del campo es incorrecto.", numReg, RVALIDACION.WARNING));
				}
			}
			if (string.IsNullOrEmpty(data["CONVENIO_VALOR_ASEGURABLE"].ToString()))
			{
				fields.Add(new FieldValidator("CONVENIO_VALOR_ASEGURABLE", "El campo es obligatorio.", numReg, RVALIDACION.WARNING));
			}
			else
			{
				double ValConvenio = 0;
				if (double.TryParse(data["CONVENIO_VALOR_ASEGURABLE"].ToString(), out ValConvenio))
				{
					ValAse += ValConvenio;
				}
				else
				{
					fields.Add(new FieldValidator("CONVENIO_VALOR_ASEGURABLE", "El formato del campo es incorrecto.", numReg, RVALIDACION.WARNING));
				}
			}
			if (string.IsNullOrEmpty(data["CONSEC_VALOR_ASEGURABLE"].ToString()))
			{
				fields.Add(new FieldValidator("CONSEC_VALOR_ASEGURABLE", "El campo es obligatorio.", numReg, RVALIDACION.WARNING));
			}
			else
			{
				double ValConsec = 0;
				if (double.TryParse(data["CONSEC_VALOR_ASEGURABLE"].ToString(), out ValConsec))
				{
					ValAse += ValConsec;
				}
				else
				{
					fields.Add(new FieldValidator("CONSEC_VALOR_ASEGURABLE", "El formato del campo es incorrecto.", numReg, RVALIDACION.WARNING));
				}
			}

			//Validaciones de Calculos que son exclusivo de polizas con Primeros Riesgos
			if (!_typeAccess.Capas)
			{
				// These checks run only when the import is not layered; PORCENTAJE_RETENCION is
				// only checked for presence.
				if (string.IsNullOrEmpty(data["PORCENTAJE_RETENCION"].ToString()))
				{
					fields.Add(new FieldValidator("PORCENTAJE_RETENCION", "El campo es obligatorio.", numReg, RVALIDACION.WARNING));
				}
				if (string.IsNullOrEmpty(data["TIPO_PRIMER_RIESGO"].ToString()))
				{
					fields.Add(new FieldValidator("TIPO_PRIMER_RIESGO", "El campo de tipo primer riesgo se encuentra", numReg, RVALIDACION.WARNING));
				}
				else
				{
					// Each of the four characters stands for one coverage, and '0' at a position
					// turns on its limit check: 0 is INM, 1 is CONT, 2 is CONSEC and 3 is
					// CONVENIO. For example "0101" checks INM and CONSEC.
					string TIPO_PRIMER_RIESGO = data["TIPO_PRIMER_RIESGO"].ToString()!;

					//Se asegura que es este cumpliendo con el formato 4 digitos
					if (TIPO_PRIMER_RIESGO.Length != 4)
					{
						fields.Add(new FieldValidator("TIPO_PRIMER_RIESGO", "El formato del campo es incorrecto.", numReg, RVALIDACION.WARNING));
						// The sum is already complete at this point, so returning early only skips
						// the limit checks.
						return ValAse;
					}
					if (TIPO_PRIMER_RIESGO.ElementAt(0) == '0')
					{
						// If the insurable value does not parse, that was already reported above
						// and the limit is not checked; an empty limit fails TryParse and gets the
						// format warning.
						if (double.TryParse(data["INM_VALOR_ASEGURABLE"].ToString(), out double ValInmueble))
						{
							if (double.TryParse(data["INM_LIMITE_MAXIMO"].ToString(), out double LimiteMaximo))
							{
								if (LimiteMaximo > ValInmueble)
								{
									fields.Add(new FieldValidator("INM_LIMITE_MAXIMO", string.Format("El limite máximo ({0}) no pueder ser mayor al asegurable ({1}).", LimiteMaximo, ValInmueble), numReg, RVALIDACION.ERROR));
								}
							}
							else
							{
								fields.Add(new FieldValidator("INM_LIMITE_MAXIMO", "El formato del campo es incorrecto.", numReg, RVALIDACION.WARNING));
							}
						}
					}
					if (TIPO_PRIMER_RIESGO.ElementAt(1) == '0')
					{
						if (double.TryParse(data["CONT_VALOR_ASEGURABLE"].ToString(), out double ValContenido))
						{
							if (double.TryParse(data["CONT_LIMITE_MAXIMO"].ToString(), out double LimiteMaximo))
							{
								if (LimiteMaximo > ValContenido)
								{
									fields.Add(new FieldValidator("CONT_LIMITE_MAXIMO", string.Format("El limite máximo ({0}) no pueder ser mayor al asegurable ({1}).", LimiteMaximo, ValContenido), numReg, RVALIDACION.ERROR));
								}
							}
							else
							{
								fields.Add(new FieldValidator("CONT_LIMITE_MAXIMO", "El formato del campo es incorrecto.", numReg, RVALIDACION.WARNING));
							}
						}
					}
					// Position 3 is handled before position 2; the checks do not depend on each
					// other, so the order only changes the order of the entries.
					if (TIPO_PRIMER_RIESGO.ElementAt(3) == '0')
					{
						if (double.TryParse(data["CONVENIO_VALOR_ASEGURABLE"].ToString(), out double ValConvenio))
						{
							if (double.TryParse(data["CONVENIO_LIMITE_MAXIMO"].ToString(), out double LimiteMaximo))
							{
								if (LimiteMaximo > ValConvenio)
								{
									fields.Add(new FieldValidator("CONVENIO_LIMITE_MAXIMO", string.Format("El limite máximo ({0}) no pueder ser mayor al asegurable ({1}).", LimiteMaximo, ValConvenio), numReg, RVALIDACION.ERROR));
								}
							}
							else
							{
								fields.Add(new FieldValidator("CONVENIO_LIMITE_MAXIMO", "El formato del campo es incorrecto.", numReg, RVALIDACION.WARNING));
							}

						}

					}
					if (TIPO_PRIMER_RIESGO.ElementAt(2) == '0')
					{
						if (double.TryParse(data["CONSEC_VALOR_ASEGURABLE"].ToString(), out double ValConsecuenciales))
						{
							if (double.TryParse(data["CONSEC_LIMITE_MAXIMO"].ToString(), out double LimiteMaximo))
							{
								if (LimiteMaximo > ValConsecuenciales)
								{
									fields.Add(new FieldValidator("CONSEC_LIMITE_MAXIMO", string.Format("El limite máximo ({0}) no pueder ser mayor al asegurable ({1}).", LimiteMaximo, ValConsecuenciales), numReg, RVALIDACION.ERROR));
								}
							}
							else
							{
								fields.Add(new FieldValidator("CONSEC_LIMITE_MAXIMO", "El formato del campo es incorrecto.", numReg, RVALIDACION.WARNING));
							}
						}
					}
				}
			}

			return ValAse;
		}

		public void ValidaLocalizacion(DbDataReader data, int numReg)
		{
			// The message text comes from the CAMPO_OBLIGATORIO resource, formatted with the
			// column name.
			if (string.IsNullOrEmpty(data["CLAVE_PAIS"].ToString()))
			{
				fields.Add(new FieldValidator("CLAVE_PAIS", string.Format(CultureHelper.GetValue("CAMPO_OBLIGATORIO"), "CLAVE_PAIS"), numReg, RVALIDACION.WARNING));
			}

			// The foundation elevation is checked only for branches HIDRO and AMBOS and only when present,
			// within the range -10 to 10.
			if (_typeAccess.Ramo == RAMO.HIDRO || _typeAccess.Ramo == RAMO.AMBOS)
			{
				if (!string.IsNullOrEmpty(data["SOBREELEVACION_DESPLANTE"].ToString()))
				{
					if (double.TryParse(data["SOBREELEVACION_DESPLANTE"].ToString(), out double Numero))
					{
						if (Numero < -10 || Numero > 10)
						{
							fields.Add(new FieldValidator("SOBREELEVACION_DESPLANTE", "El campo no puede ser menor a -10 o mayor a 10.", numReg, RVALIDACION.WARNING));
						}
					}
					else
					{
						fields.Add(new FieldValidator("SOBREELEVACION_DESPLANTE", "El valor es incorrecto.", numReg, RVALIDACION.WARNING));
					}
				}
			}

			// When either coordinate is missing, CODIGO_LOCALIZACION becomes required, since only
			// it can supply the coordinates.
			if (string.IsNullOrEmpty(data["LONGITUD"].ToString()) || string.IsNullOrEmpty(data["LATITUD"].ToString()))
			{
				if (string.IsNullOrEmpty(data["CODIGO_LOCALIZACION"].ToString()))
				{
					fields.Add(new FieldValidator("CODIGO_LOCALIZACION", "El campo se encuentra vacío. Imposible de asingar coordendas.", numReg, RVALIDACION.WARNING));
				}

			}

		}

		/// <summary>
		/// Reads the optional columns OCUPANTES and RESERVA only when the reader actually has them,
		/// so readers without these columns do not fail on the indexer.
		/// </summary>
		public void ValidaEspeciales(DbDataReader data, int numReg)
		{
			if (CamposEspeciales == null)
			{
				CamposEspeciales = new List<string>();
				for (int i = 0; i < data.FieldCount; i++)
				{
					// The match is exact and case-sensitive, so "Ocupantes" would not count as the
					// column.
					if (data.GetName(i).Equals("OCUPANTES"))
					{
						CamposEspeciales.Add("OCUPANTES");
					}
					if (data.GetName(i).Equals("RESERVA"))
					{
						CamposEspeciales.Add("RESERVA");
					}
				}
			}
			//Ocupantes solo viene en doméstica
			if (_typeAccess.Ramo == RAMO.SISMO || _typeAccess.Ramo == RAMO.AMBOS)
			{
				// Occupants are checked only for branches SISMO and AMBOS and only when the column exists;
				// a DBNull or empty value is accepted.
				if (CamposEspeciales.Contains("OCUPANTES"))
				{
					if (!data["OCUPANTES"].Equals(DBNull.Value) && !data["OCUPANTES"].Equals(""))
					{
						if (!int.TryParse(data["OCUPANTES"].ToString(), out _))
						{
							fields.Add(new FieldValidator("OCUPANTES", "El formato del campo es incorrecto.", numReg, RVALIDACION.WARNING));
						}
					}
				}
			}
			//Preguntas si Reserva esta presente
			if (CamposEspeciales.Contains("RESERVA"))
			{
				if (!data["RESERVA"].Equals(DBNull.Value) && !data["RESERVA"].Equals(""))
				{
					// Must be the integer 0 or 1: "2" is an error, and "1.0" fails int.TryParse
					// and gets the format warning instead.
					if (int.TryParse(data["RESERVA"].ToString(), out int reserva))
					{
						if (reserva < 0 || reserva > 1)
						{
							fields.Add(new FieldValidator("RESERVA", "El valor del campo es 0 o 1.", numReg, RVALIDACION.ERROR));
							// This is already the last step, so the return changes nothing else.
							return;
						}
					}
					else
					{
						fields.Add(new FieldValidator("RESERVA", "El formato del campo es incorrecto.", numReg, RVALIDACION.WARNING));
					}
				}
			}
		}

		public void ValidaEstructura(DbDataReader data, int numReg)
		{
			// All three columns are only checked for presence, with the localized required-field
			// message.
			if (string.IsNullOrEmpty(data["USO_INMUEBLE"].ToString()))
			{
				fields.Add(new FieldValidator("USO_INMUEBLE", string.Format(CultureHelper.GetValue("CAMPO_OBLIGATORIO"), "USO_INMUEBLE"), numReg, RVALIDACION.WARNING));
			}
			if (string.IsNullOrEmpty(data["CLASE_SISMO"].ToString()))
			{
				fields.Add(new FieldValidator("CLASE_SISMO", string.Format(CultureHelper.GetValue("CAMPO_OBLIGATORIO"), "CLASE_SISMO"), numReg, RVALIDACION.WARNING));
			}
			if (string.IsNullOrEmpty(data["NUM_PISOS"].ToString()))
			{
				fields.Add(new FieldValidator("NUM_PISOS", string.Format(CultureHelper.GetValue("CAMPO_OBLIGATORIO"), "NUM_PISOS"), numReg, RVALIDACION.WARNING));
			}
		}


		/// <summary>
		/// Has an empty body, so a call to it adds no entries.
		/// </summary>
		public void ValidaGeneral(DbDataReader data, int numReg)
		{
		}
	}
}
