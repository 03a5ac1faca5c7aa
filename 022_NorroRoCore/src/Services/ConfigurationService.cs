/*
 * Reads and writes named application settings, each kept as one text value in a TB_Configuracion
 * row found by its Key. Most getters look up their key and, if the row is missing, insert a
 * default row and save it at once, so later reads find it. Setters change the row in place or add
 * a new one, then save, and return whether any row was written. Some values are stored as
 * serialized lists or objects, some as enum names or booleans, and the store-key and geolocation
 * counters are AES-encrypted with Encrypt before storage and decrypted with Decrypt after reading.
 */
using WELTEZO.WebAuth;
using Microsoft.EntityFrameworkCore;
using Microsoft.Extensions.Logging;
using NorroRo.Common;
using NorroRo.Common.Evaluacion;
using NorroRo.Common.GeoLOC;
using NorroRo.Database.Models;
using NorroRo.Database.Models.Entity;
using System.Security.Cryptography;
using System.Text;

namespace NorroRo.Core.Services
{
    /// <summary>
    /// Each method does its own lookup and save through the inherited _applicationDbContext, so
    /// calls do not depend on each other's order, but every read or write of a value must use the
    /// same Key text and the same serialization or encryption as its counterpart.
    /// </summary>
    public class ConfigurationService : BaseService
    {
        /// <summary>
        /// Used only by the catch blocks of Encrypt and Decrypt.
        /// </summary>
        private readonly ILogger _logger;
        /// <summary>
        /// The context goes to BaseService, and the methods below reach it as
        /// _applicationDbContext.
        /// </summary>
        public ConfigurationService(ILogger logger, ApplicationDbContext applicationDbContext) : base(applicationDbContext)
        {
            _logger = logger;
        }

        /// <summary>
        /// Builds the view model from three separate rows ("Periodo", "Retencion", "ConfigCONSEC"),
        /// creating and saving each missing row with its default before parsing it, so a first call
        /// on an empty table leaves all three rows stored.
        /// </summary>
        public async Task<BasicConfigurationViewModel> GetBasicConfiguration()
        {
            //obtenemos la configuracion del sistema
            TB_Configuracion? configuracion = await _applicationDbContext.TB_Configuracion.FirstOrDefaultAsync(i => i.Key == "Periodo");

            // On a missing row the stored default is the serialized Periodos.GetPeriodosDefault()
            // list, and it is then read back through the same deserialize path as a stored value.
            if (configuracion == null)
            {
                configuracion = new TB_Configuracion
                {
                    Key = "Periodo",
                    Configuration = BasicConfigurationViewModel.SerializePeriodos(Periodos.GetPeriodosDefault())
                };

                // Saving here rather than once at the end means a later failure, such as a parse
                // error on another key, still leaves this default in the table.
                _applicationDbContext.Entry(configuracion).State = EntityState.Added;
                await _applicationDbContext.SaveChangesAsync();
            }

            // The list is taken before the variable is reused for the next key below.
            List<Periodo> periodos = BasicConfigurationViewModel.DeserializePeriodos(configuracion.Configuration);



            // The same variable now holds the "Retencion" row, whose value becomes Recargo in the
            // result.
            configuracion = await _applicationDbContext.TB_Configuracion.FirstOrDefaultAsync(i => i.Key == "Retencion");

            if (configuracion == null)
            {
                configuracion = new TB_Configuracion
                {
                    Key = "Retencion",
                    Configuration = "0"
                };

                _applicationDbContext.Entry(configuracion).State = EntityState.Added;
                await _applicationDbContext.SaveChangesAsync();
            }


            // double.Parse uses the current culture, matching Recargo.ToString() in
            // UpdateBasicConfiguration; the default "0" parses to 0.0 in any culture.
            var recargo = double.Parse(configuracion.Configuration);


            configuracion = await _applicationDbContext.TB_Configuracion.FirstOrDefaultAsync(i => i.Key == "ConfigCONSEC");

            if (configuracion == null)
            {
                configuracion = new TB_Configuracion
                {
                    Key = "ConfigCONSEC",
                    Configuration = ESTATUS.ACTIVO.ToString()
                };

                _applicationDbContext.Entry(configuracion).State = EntityState.Added;
                await _applicationDbContext.SaveChangesAsync();
            }

            // Enum.Parse is case-sensitive by default and throws on a name that is not an ESTATUS
            // member; the stored text comes from ESTATUS.ToString() in this class.
            var estatus = (ESTATUS)Enum.Parse(typeof(ESTATUS), configuracion.Configuration);



            // The stored ESTATUS becomes a bool: only ACTIVO gives true, any other member gives
            // false.
            return new BasicConfigurationViewModel
            {
                Periodos = periodos,
                Recargo = recargo,
                DiasConsecuenciales = estatus == ESTATUS.ACTIVO
            };
        }

        /// <summary>
        /// Stages all three rows (periods, surcharge, consecutive-days flag) and writes them in a
        /// single SaveChangesAsync, so nothing is saved until the last row is staged.
        /// </summary>
        public async Task<bool> UpdateBasicConfiguration(BasicConfigurationViewModel basicConfiguration)
        {
            //obtenemos la configuracion del sistema
            TB_Configuracion? configuracion = await _applicationDbContext.TB_Configuracion.FirstOrDefaultAsync(i => i.Key == "Periodo");

            if (configuracion == null)
            {
                configuracion = new TB_Configuracion
                {
                    Key = "Periodo",
                    Configuration = BasicConfigurationViewModel.SerializePeriodos(basicConfiguration.Periodos)
                };
                _applicationDbContext.Entry(configuracion).State = EntityState.Added;
            }
            else
            {
                // Setting State to Modified marks every property as changed, so EF issues an
                // update even when the serialized text is unchanged.
                configuracion.Configuration = BasicConfigurationViewModel.SerializePeriodos(basicConfiguration.Periodos);
                _applicationDbContext.Entry(configuracion).State = EntityState.Modified;
            }

            //obtenemos la configuracion del sistema
            TB_Configuracion? configuracionRetencion = await _applicationDbContext.TB_Configuracion.FirstOrDefaultAsync(i => i.Key == "Retencion");

            if (configuracionRetencion == null)
            {
                configuracionRetencion = new TB_Configuracion
                {
                    Key = "Retencion",
                    Configuration = basicConfiguration.Recargo.ToString()
                };

                _applicationDbContext.Entry(configuracionRetencion).State = EntityState.Added;

            }
            else
            {
                // Stored with the current culture's format; GetBasicConfiguration reads it back
                // with double.Parse in the same culture.
                configuracionRetencion.Configuration = basicConfiguration.Recargo.ToString();
                _applicationDbContext.Entry(configuracionRetencion).State = EntityState.Modified;

            }

            //obtenemos la configuracion del sistema
            TB_Configuracion? consecuancialesRetencion = await _applicationDbContext.TB_Configuracion.FirstOrDefaultAsync(i => i.Key == "ConfigCONSEC");

            if (consecuancialesRetencion == null)
            {
                consecuancialesRetencion = new TB_Configuracion
                {
                    Key = "ConfigCONSEC",
                    Configuration = basicConfiguration.DiasConsecuenciales ? ESTATUS.ACTIVO.ToString() : ESTATUS.INACTIVO.ToString()
                };

                _applicationDbContext.Entry(consecuancialesRetencion).State = EntityState.Added;

            }
            else
            {
                // The bool is stored as an ESTATUS name, ACTIVO for true and INACTIVO for false,
                // so GetConfigConsec and GetBasicConfiguration read it the same way.
                consecuancialesRetencion.Configuration = basicConfiguration.DiasConsecuenciales ? ESTATUS.ACTIVO.ToString() : ESTATUS.INACTIVO.ToString();
                _applicationDbContext.Entry(consecuancialesRetencion).State = EntityState.Modified;

            }




            // SaveChangesAsync returns the number of state entries written; with three rows staged
            // as Added or Modified this is normally 3, so true.
            return await _applicationDbContext.SaveChangesAsync() > 0;



        }

        /// <summary>
        /// Stores the enum name under "ConfigProcess", the key GetCoreType reads back with
        /// Enum.Parse.
        /// </summary>
        public async Task<bool> SetCoreType(CORE_EVALUACION configuration)
        {
            //obtenemos la configuracion del sistema
            TB_Configuracion? configuracion = await _applicationDbContext.TB_Configuracion.FirstOrDefaultAsync(i => i.Key == "ConfigProcess");

            if (configuracion == null)
            {
                configuracion = new TB_Configuracion
                {
                    Key = "ConfigProcess",
                    Configuration = configuration.ToString()
                };
                _applicationDbContext.Entry(configuracion).State = EntityState.Added;
            }
            else
            {
                configuracion.Configuration = configuration.ToString();
                _applicationDbContext.Entry(configuracion).State = EntityState.Modified;
            }

            return await _applicationDbContext.SaveChangesAsync() > 0;
        }

        /// <summary>
        /// A missing row is created with CORE_EVALUACION.PATM and saved, so the first call returns
        /// PATM.
        /// </summary>
        public async Task<CORE_EVALUACION> GetCoreType()
        {
            //obtenemos la configuracion del sistema
            TB_Configuracion? configuracion = await _applicationDbContext.TB_Configuracion.FirstOrDefaultAsync(i => i.Key == "ConfigProcess");

            if (configuracion == null)
            {
                configuracion = new TB_Configuracion
                {
                    Key = "ConfigProcess",
                    Configuration = CORE_EVALUACION.PATM.ToString()
                };

                _applicationDbContext.Entry(configuracion).State = EntityState.Added;
                await _applicationDbContext.SaveChangesAsync();
            }

            // Throws if the stored text is not a member name of CORE_EVALUACION.
            return (CORE_EVALUACION)Enum.Parse(typeof(CORE_EVALUACION), configuracion.Configuration);
        }

        /// <summary>
        /// Writes the same "ConfigCONSEC" row that GetBasicConfiguration reads as
        /// DiasConsecuenciales, so either path changes the other's result.
        /// </summary>
        public async Task<bool> SetConfigConsec(ESTATUS estatus)
        {
            //obtenemos la configuracion del sistema
            TB_Configuracion? configuracion = await _applicationDbContext.TB_Configuracion.FirstOrDefaultAsync(i => i.Key == "ConfigCONSEC");

            if (configuracion == null)
            {
                configuracion = new TB_Configuracion
                {
                    Key = "ConfigCONSEC",
                    Configuration = estatus.ToString()
                };
                _applicationDbContext.Entry(configuracion).State = EntityState.Added;
            }
            else
            {
                configuracion.Configuration = estatus.ToString();
                _applicationDbContext.Entry(configuracion).State = EntityState.Modified;
            }

            return await _applicationDbContext.SaveChangesAsync() > 0;
        }

        /// <summary>
        /// Default on a missing row is ACTIVO, the same default GetBasicConfiguration uses for this
        /// key.
        /// </summary>
        public async Task<ESTATUS> GetConfigConsec()
        {
            //obtenemos la configuracion del sistema
            TB_Configuracion? configuracion = await _applicationDbContext.TB_Configuracion.FirstOrDefaultAsync(i => i.Key == "ConfigCONSEC");

            if (configuracion == null)
            {
                configuracion = new TB_Configuracion
                {
                    Key = "ConfigCONSEC",
                    Configuration = ESTATUS.ACTIVO.ToString()
                };

                _applicationDbContext.Entry(configuracion).State = EntityState.Added;
                await _applicationDbContext.SaveChangesAsync();
            }

            return (ESTATUS)Enum.Parse(typeof(ESTATUS), configuracion.Configuration);
        }


        /// <summary>
        /// Same pattern as SetCoreType but under "ConfigRHProcess", so the two evaluation types are
        /// stored independently.
        /// </summary>
        public async Task<bool> SetRHCoreType(CORE_EVALUACION configuration)
        {
            //obtenemos la configuracion del sistema
            TB_Configuracion? configuracion = await _applicationDbContext.TB_Configuracion.FirstOrDefaultAsync(i => i.Key == "ConfigRHProcess");

            if (configuracion == null)
            {
                configuracion = new TB_Configuracion
                {
                    Key = "ConfigRHProcess",
                    Configuration = configuration.ToString()
                };
                _applicationDbContext.Entry(configuracion).State = EntityState.Added;
            }
            else
            {
                configuracion.Configuration = configuration.ToString();
                _applicationDbContext.Entry(configuracion).State = EntityState.Modified;
            }

            return await _applicationDbContext.SaveChangesAsync() > 0;
        }

        /// <summary>
        /// Default is PATM, like GetCoreType, but in its own row.
        /// </summary>
        public async Task<CORE_EVALUACION> GetRHCoreType()
        {
            //obtenemos la configuracion del sistema
            TB_Configuracion? configuracion = await _applicationDbContext.TB_Configuracion.FirstOrDefaultAsync(i => i.Key == "ConfigRHProcess");

            if (configuracion == null)
            {
                configuracion = new TB_Configuracion
                {
                    Key = "ConfigRHProcess",
                    Configuration = CORE_EVALUACION.PATM.ToString()
                };

                _applicationDbContext.Entry(configuracion).State = EntityState.Added;
                await _applicationDbContext.SaveChangesAsync();
            }

            return (CORE_EVALUACION)Enum.Parse(typeof(CORE_EVALUACION), configuracion.Configuration);
        }



        /// <summary>
        /// The list is serialized, then encrypted; a missing row is created from an encrypted empty
        /// list so that Decrypt always gets text produced by Encrypt.
        /// </summary>
        public async Task<List<StoreKeys>> GetStoreKeys()
        {
            //obtenemos la configuracion del sistema
            TB_Configuracion? configuracion = await _applicationDbContext.TB_Configuracion.FirstOrDefaultAsync(i => i.Key == "StoreKeys");

            if (configuracion == null)
            {
                configuracion = new TB_Configuracion
                {
                    Key = "StoreKeys",
                    Configuration = this.Encrypt(StoreKeys.SerializeStoreKeys(new List<StoreKeys>()))
                };

                _applicationDbContext.Entry(configuracion).State = EntityState.Added;
                await _applicationDbContext.SaveChangesAsync();
            }

            // Decrypt returns null on any failure, and that null goes straight to
            // DeserializeStoreKeys.
            return StoreKeys.DeserializeStoreKeys(this.Decrypt(configuracion.Configuration));
        }

        /// <summary>
        /// Takes the whole list and replaces the stored value; there is no merge with what was
        /// stored before.
        /// </summary>
        public async Task<bool> SetStoreKeys(List<StoreKeys> storeKeys)
        {
            //obtenemos la configuracion del sistema
            TB_Configuracion? configuracion = await _applicationDbContext.TB_Configuracion.FirstOrDefaultAsync(i => i.Key == "StoreKeys");

            if (configuracion == null)
            {
                configuracion = new TB_Configuracion
                {
                    Key = "StoreKeys",
                    Configuration = this.Encrypt(StoreKeys.SerializeStoreKeys(storeKeys))
                };

                _applicationDbContext.Entry(configuracion).State = EntityState.Added;
                await _applicationDbContext.SaveChangesAsync();
            }

            // Reached for both new and existing rows: the value is encrypted again and the row is
            // marked Modified before the final save.
            configuracion.Configuration = this.Encrypt(StoreKeys.SerializeStoreKeys(storeKeys));

            _applicationDbContext.Entry(configuracion).State = EntityState.Modified;

            return await _applicationDbContext.SaveChangesAsync() > 0;
        }

        /// <summary>
        /// Reads the limit ("GeoLOC_Max") and the current count ("GeoLOC_Actual"), both stored as
        /// encrypted integer text, creating each with its default if missing.
        /// </summary>
        public async Task<GeoLocInformation> GetTotalInfoGeoloc()
        {
            GeoLocInformation geoLoc = new GeoLocInformation();

            //obtenemos la configuracion del sistema
            TB_Configuracion? configuracion = await _applicationDbContext.TB_Configuracion.FirstOrDefaultAsync(i => i.Key == "GeoLOC_Max");

            if (configuracion == null)
            {
                // The default limit is 10, stored through Encrypt like every later value of this
                // key.
                configuracion = new TB_Configuracion
                {
                    Key = "GeoLOC_Max",
                    Configuration = this.Encrypt("10")
                };

                _applicationDbContext.Entry(configuracion).State = EntityState.Added;
                await _applicationDbContext.SaveChangesAsync();
            }

            // If Decrypt fails it returns null, and int.Parse then throws instead of giving a
            // number.
            geoLoc.TotalItems = int.Parse(this.Decrypt(configuracion.Configuration));



            //obtenemos la configuracion del sistema
           configuracion = await _applicationDbContext.TB_Configuracion.FirstOrDefaultAsync(i => i.Key == "GeoLOC_Actual");

            if (configuracion == null)
            {
                // The current count starts at 0 when the row does not exist.
                configuracion = new TB_Configuracion
                {
                    Key = "GeoLOC_Actual",
                    Configuration = this.Encrypt("0")
                };

                _applicationDbContext.Entry(configuracion).State = EntityState.Added;
                await _applicationDbContext.SaveChangesAsync();
            }

            geoLoc.ActualItems = int.Parse(this.Decrypt(configuracion.Configuration));

            return geoLoc;

        }

        /// <summary>
        /// Encrypts both numbers from the argument and saves them together in one SaveChangesAsync;
        /// true when at least one row was written.
        /// </summary>
        public async Task<bool> UpdateInfoGeoLoc(GeoLocInformation geoLoc)
        {
            //obtenemos la configuracion del sistema
            TB_Configuracion? configuracion = await _applicationDbContext.TB_Configuracion.FirstOrDefaultAsync(i => i.Key == "GeoLOC_Max");

            if (configuracion == null)
            {
                configuracion = new TB_Configuracion
                {
                    Key = "GeoLOC_Max",
                    Configuration = this.Encrypt(geoLoc.TotalItems.ToString())
                };

                _applicationDbContext.Entry(configuracion).State = EntityState.Added;
            }
            else
            {
                configuracion.Configuration = this.Encrypt(geoLoc.TotalItems.ToString());

                _applicationDbContext.Entry(configuracion).State = EntityState.Modified;
            }



            //obtenemos la configuracion del sistema
            configuracion = await _applicationDbContext.TB_Configuracion.FirstOrDefaultAsync(i => i.Key == "GeoLOC_Actual");

            if (configuracion == null)
            {
                configuracion = new TB_Configuracion
                {
                    Key = "GeoLOC_Actual",
                    Configuration = this.Encrypt(geoLoc.ActualItems.ToString())
                };

                _applicationDbContext.Entry(configuracion).State = EntityState.Added;
            }
            else
            {
                configuracion.Configuration = this.Encrypt(geoLoc.ActualItems.ToString());

                _applicationDbContext.Entry(configuracion).State = EntityState.Modified;
            }

            return await _applicationDbContext.SaveChangesAsync() > 0;
        }

        /// <summary>
        /// Reads both counters, refuses once the count has reached the limit, otherwise adds one
        /// and stores both values through UpdateInfoGeoLoc.
        /// </summary>
        public async Task<bool> AddItemInfoGeoLoc()
        {
            var geoLoc = await GetTotalInfoGeoloc();

            // With limit 10: count 9 passes, becomes 10 and is saved; the next call sees 10 >= 10
            // and returns false without saving.
            if(geoLoc.ActualItems >= geoLoc.TotalItems) return false;

            geoLoc.ActualItems += 1;

            return await UpdateInfoGeoLoc(geoLoc);

        }

        /// <summary>
        /// Same as the overload above, but adds the given amount instead of one.
        /// </summary>
        public async Task<bool> AddItemInfoGeoLoc(int total)
        {
            var geoLoc = await GetTotalInfoGeoloc();

            if (geoLoc.ActualItems >= geoLoc.TotalItems) return false;

            // The check above compares only the count before adding; with limit 10 and count 3,
            // total 2 stores 5.
            geoLoc.ActualItems += total;

            return await UpdateInfoGeoLoc(geoLoc);

        }

        /// <summary>
        /// True means the limit is reached or passed, the same condition under which
        /// AddItemInfoGeoLoc refuses.
        /// </summary>
        public async Task<bool> CheckItemInfoGeoLoc()
        {
            var geoLoc = await GetTotalInfoGeoloc();

            return geoLoc.ActualItems >= geoLoc.TotalItems;
        }

        /// <summary>
        /// Returns base64 text of the AES-encrypted UTF-16 bytes, or null if anything throws;
        /// Decrypt must derive the same key and IV to read it back.
        /// </summary>
        public string Encrypt(string clearText)
        {
            try
            {
                string EncryptionKey = "ENCRYPTION_KEY_PLACEHOLDER";
                // Encoding.Unicode is UTF-16, two bytes per character, and Decrypt decodes with
                // the same encoding.
                byte[] clearBytes = Encoding.Unicode.GetBytes(clearText);
                using (Aes encryptor = Aes.Create())
                {
                    // The key and IV come from a fixed passphrase and fixed salt with the
                    // constructor's default iteration count and hash, so every call derives the
                    // same values.
                    Rfc2898DeriveBytes pdb = new Rfc2898DeriveBytes(EncryptionKey, new byte[] { 1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13 });
                    encryptor.Key = pdb.GetBytes(32);
                    // The IV is the next 16 bytes from the same derivation after the 32-byte key;
                    // Decrypt asks in the same order, and swapping the two calls would give
                    // different values.
                    encryptor.IV = pdb.GetBytes(16);
                    using (MemoryStream ms = new MemoryStream())
                    {
                        using (CryptoStream cs = new CryptoStream(ms, encryptor.CreateEncryptor(), CryptoStreamMode.Write))
                        {
                            cs.Write(clearBytes, 0, clearBytes.Length);
                            // Closing the CryptoStream writes the last padded block into ms, so
                            // ms.ToArray() must come after this.
                            cs.Close();
                        }
                        // Example: "10" is 4 UTF-16 bytes, padded to one 16-byte AES block, which
                        // base64 turns into 24 characters.
                        clearText = Convert.ToBase64String(ms.ToArray());
                    }
                }
                return clearText;
            }
            catch (Exception ex)
            {
                _logger.LogDebug("Decrypt", ex);
                // Callers receive null instead of an exception, and the exception goes to the
                // debug log.
                return null;
            }
        }

        /// <summary>
        /// Reverses Encrypt: base64-decodes, decrypts with the same derived key and IV, and decodes
        /// the bytes as UTF-16; returns null on any failure.
        /// </summary>
        public string Decrypt(string cipherText)
        {


            try
            {
                string EncryptionKey = "ENCRYPTION_KEY_PLACEHOLDER";
                // Text that is not valid base64 throws a FormatException here, which the catch
                // turns into null.
                byte[] cipherBytes = Convert.FromBase64String(cipherText);
                using (Aes encryptor = Aes.Create())
                {
                    Rfc2898DeriveBytes pdb = new Rfc2898DeriveBytes(EncryptionKey, new byte[] { 1, 2, 3, 4, 5, 6, 7, 8, 9, 10, 11, 12, 13 });
                    encryptor.Key = pdb.GetBytes(32);
                    encryptor.IV = pdb.GetBytes(16);
                    using (MemoryStream ms = new MemoryStream())
                    {
                        // The decryptor writes plaintext into ms; a wrong key or damaged
                        // ciphertext usually fails at the padding check when the stream closes,
                        // and is caught below.
                        using (CryptoStream cs = new CryptoStream(ms, encryptor.CreateDecryptor(), CryptoStreamMode.Write))
                        {
                            cs.Write(cipherBytes, 0, cipherBytes.Length);
                            cs.Close();
                        }
                        // Must use the same encoding as Encrypt, or the characters come out wrong
                        // even though decryption succeeded.
                        cipherText = Encoding.Unicode.GetString(ms.ToArray());
                    }
                }
                return cipherText;
            }
            catch (Exception ex)
            {
                _logger.LogDebug("Decrypt", ex);
                return null;
            }

        }


        /// <summary>
        /// Returns the hazard colour scales stored under "HazzardScales"; if missing, builds and
        /// saves a default collection first.
        /// </summary>
        public async Task<HazardColection> GetHazzardInfo()
        {
            //obtenemos la configuracion del sistema
            TB_Configuracion? configuracion = await _applicationDbContext.TB_Configuracion.FirstOrDefaultAsync(i => i.Key == "HazzardScales");

            if (configuracion == null)
            {

                HazardColection hazards = new HazardColection();

                // The default seismic scale has three levels with MaxValue 2, 3 and 6; each level
                // gets a new GUID as IdConf.
                hazards.Sismo = new List<Hazard>()
            {
                new Hazard()
                {
                    ColorScale = "#fffff",
                    IdConf = Guid.NewGuid().ToString(),
                    Label = "Bajo",
                    MaxValue = 2
                },
                new Hazard()
                {
                    ColorScale = "#a43232",
                    IdConf = Guid.NewGuid().ToString(),
                    Label = "Medio",
                    MaxValue = 3
                },
                new Hazard()
                {
                    ColorScale = "#fd0d0d",
                    IdConf = Guid.NewGuid().ToString(),
                    Label = "Alto",
                    MaxValue = 6
                },
            };


                // The hydrological scale gets the same three levels and values but its own new
                // GUIDs.
                hazards.Hidro = new List<Hazard>()
            {
                new Hazard()
                {
                    ColorScale = "#fffff",
                    IdConf = Guid.NewGuid().ToString(),
                    Label = "Bajo",
                    MaxValue = 2
                },
                new Hazard()
                {
                    ColorScale = "#a43232",
                    IdConf = Guid.NewGuid().ToString(),
                    Label = "Medio",
                    MaxValue = 3
                },
                new Hazard()
                {
                    ColorScale = "#fd0d0d",
                    IdConf = Guid.NewGuid().ToString(),
                    Label = "Alto",
                    MaxValue = 6
                },
            };

                configuracion = new TB_Configuracion
                {
                    Key = "HazzardScales",
                    Configuration = HazardColection.SerializeHazards(hazards)
                };

                _applicationDbContext.Entry(configuracion).State = EntityState.Added;
                await _applicationDbContext.SaveChangesAsync();
            }

            // Stored defaults keep the GUIDs made on first creation, so later reads return the
            // same IdConf values.
            return HazardColection.DeserializeHazards(configuracion.Configuration);

        }

         /// <summary>
         /// Replaces the whole collection with the serialized argument.
         /// </summary>
         public async Task<bool> UpdateHazzardInfo(HazardColection hazards)
        {
            //obtenemos la configuracion del sistema
            TB_Configuracion? configuracion = await _applicationDbContext.TB_Configuracion.FirstOrDefaultAsync(i => i.Key == "HazzardScales");

            if (configuracion == null)
            {
                configuracion = new TB_Configuracion
                {
                    Key = "HazzardScales",
                    Configuration = HazardColection.SerializeHazards(hazards)
                };

                _applicationDbContext.Entry(configuracion).State = EntityState.Added;
            }
            else
            {
                configuracion.Configuration = HazardColection.SerializeHazards(hazards);
                _applicationDbContext.Entry(configuracion).State = EntityState.Modified;

            }

            return await _applicationDbContext.SaveChangesAsync() > 0;

        }



        /// <summary>
        /// A missing row is stored as a serialized empty list, so the first call returns an empty
        /// list.
        /// </summary>
        public async Task<List<ZonasAgrupacion>> GetZonasAgrupacion()
        {
            //obtenemos la configuracion del sistema
            TB_Configuracion? configuracion = await _applicationDbContext.TB_Configuracion.FirstOrDefaultAsync(i => i.Key == "ZonasAgrupacion");

            if (configuracion == null)
            {
                configuracion = new TB_Configuracion
                {
                    Key = "ZonasAgrupacion",
                    Configuration = ZonasAgrupacion.SerializeZonas(new List<ZonasAgrupacion>())
                };

                _applicationDbContext.Entry(configuracion).State = EntityState.Added;
                await _applicationDbContext.SaveChangesAsync();
            }

            // Deserialization goes through ZonasAgrupacion, matching SerializeZonas used when
            // writing.
            return ZonasAgrupacion.DeserializeZonas(configuracion.Configuration);

        }

        /// <summary>
        /// Overwrites the stored list as a whole with the serialized argument.
        /// </summary>
        public async Task<bool> UpdateZonasAgrupacion(List<ZonasAgrupacion> zonasAgrupacions)
        {
            //obtenemos la configuracion del sistema
            TB_Configuracion? configuracion = await _applicationDbContext.TB_Configuracion.FirstOrDefaultAsync(i => i.Key == "ZonasAgrupacion");

            if (configuracion == null)
            {
                configuracion = new TB_Configuracion
                {
                    Key = "ZonasAgrupacion",
                    Configuration = ZonasAgrupacion.SerializeZonas(zonasAgrupacions)
                };

                _applicationDbContext.Entry(configuracion).State = EntityState.Added;
            }
            else
            {
                configuracion.Configuration = ZonasAgrupacion.SerializeZonas(zonasAgrupacions);
                _applicationDbContext.Entry(configuracion).State = EntityState.Modified;

            }

            return await _applicationDbContext.SaveChangesAsync() > 0;

        }


        /// <summary>
        /// Looks up any caller-supplied key; unlike the other getters, a missing row is not
        /// created, and a new ConfiguracionEspecial is returned without being saved.
        /// </summary>
        public async Task<ConfiguracionEspecial> GetEvaluationConfg(string key)
        {
            //obtenemos la configuracion del sistema
            TB_Configuracion? configuracion = await _applicationDbContext.TB_Configuracion.FirstOrDefaultAsync(i => i.Key == key);

            //si no existe se regresa la configuración por defecto
            if (configuracion != null)
            {
                var configuracion_ = ConfiguracionEspecial.Deserialize(configuracion.Configuration);
                // Copies the row's ConfiguracionId onto the deserialized object, since the
                // serialized text is not where that id comes from.
                configuracion_.ConfiguracionId = configuracion.ConfiguracionId;
                return configuracion_;
            }

            // Reached only when no row has this key.
            return new ConfiguracionEspecial();


        }

        /// <summary>
        /// Creates or overwrites the row for the given key with the serialized object; the object's
        /// ConfiguracionId is not used to find the row, only the key.
        /// </summary>
        public async Task<bool> UpdateEvaluationConfig(ConfiguracionEspecial configuracionEspecial, string key)
        {
            //obtenemos la configuracion del sistema
            TB_Configuracion? configuracion = await _applicationDbContext.TB_Configuracion.FirstOrDefaultAsync(i => i.Key == key);

            if (configuracion == null)
            {
                configuracion = new TB_Configuracion
                {
                    Key = key,
                    Configuration = ConfiguracionEspecial.Serialize(configuracionEspecial)
                };

                _applicationDbContext.Entry(configuracion).State = EntityState.Added;
            }
            else
            {
                configuracion.Configuration = ConfiguracionEspecial.Serialize(configuracionEspecial);
                _applicationDbContext.Entry(configuracion).State = EntityState.Modified;

            }

            return await _applicationDbContext.SaveChangesAsync() > 0;

        }

        /// <summary>
        /// bool.ToString() stores "True" or "False", which GetConfigDeletePortfolio reads back with
        /// Convert.ToBoolean.
        /// </summary>
        public async Task<bool> SetConfigDeletePortfolio(bool portfolioDelete)
        {
            //obtenemos la configuracion del sistema
            TB_Configuracion? configuracion = await _applicationDbContext.TB_Configuracion.FirstOrDefaultAsync(i => i.Key == "DeletePortfolio");

            if (configuracion == null)
            {
                configuracion = new TB_Configuracion
                {
                    Key = "DeletePortfolio",
                    Configuration = portfolioDelete.ToString()
                };
                _applicationDbContext.Entry(configuracion).State = EntityState.Added;
            }
            else
            {
                configuracion.Configuration = portfolioDelete.ToString();
                _applicationDbContext.Entry(configuracion).State = EntityState.Modified;
            }

            return await _applicationDbContext.SaveChangesAsync() > 0;
        }

        /// <summary>
        /// A missing row is created with "true", so deleting portfolios counts as enabled until set
        /// otherwise.
        /// </summary>
        public async Task<bool> GetConfigDeletePortfolio()
        {
            TB_Configuracion? configuracion = await _applicationDbContext.TB_Configuracion.FirstOrDefaultAsync(i => i.Key == "DeletePortfolio");

            if (configuracion == null)
            {
                configuracion = new TB_Configuracion
                {
                    Key = "DeletePortfolio",
                    Configuration = "true"
                };

                _applicationDbContext.Entry(configuracion).State = EntityState.Added;
                await _applicationDbContext.SaveChangesAsync();
            }

            // Convert.ToBoolean ignores case, so the lowercase default and the "True"/"False"
            // written by the setter both parse; other text throws.
            return Convert.ToBoolean(configuracion.Configuration);
        }


        /// <summary>
        /// Defaults to false and saves that default when the row is missing.
        /// </summary>
        public async Task<bool> GetConfigValidateExhaustive()
        {
            TB_Configuracion? configuracion = await _applicationDbContext.TB_Configuracion.FirstOrDefaultAsync(i => i.Key == "ValidateExhaustive");

            if (configuracion == null)
            {
                configuracion = new TB_Configuracion
                {
                    Key = "ValidateExhaustive",
                    Configuration = "false"
                };

                _applicationDbContext.Entry(configuracion).State = EntityState.Added;
                await _applicationDbContext.SaveChangesAsync();
            }

            return Convert.ToBoolean(configuracion.Configuration);
        }

        /// <summary>
        /// Defaults to false in the same way as GetConfigValidateExhaustive, under its own key.
        /// </summary>
        public async Task<bool> GetConfigAssignCoordinates()
        {
            TB_Configuracion? configuracion = await _applicationDbContext.TB_Configuracion.FirstOrDefaultAsync(i => i.Key == "AssignCoordinates");

            if (configuracion == null)
            {
                configuracion = new TB_Configuracion
                {
                    Key = "AssignCoordinates",
                    Configuration = "false"
                };

                _applicationDbContext.Entry(configuracion).State = EntityState.Added;
                await _applicationDbContext.SaveChangesAsync();
            }

            return Convert.ToBoolean(configuracion.Configuration);
        }


        /// <summary>
        /// Writes the row read by GetConfigValidateExhaustive.
        /// </summary>
        public async Task<bool> SetConfigValidateExhaustive(bool validateExhaustive)
        {
            //obtenemos la configuracion del sistema
            TB_Configuracion? configuracion = await _applicationDbContext.TB_Configuracion.FirstOrDefaultAsync(i => i.Key == "ValidateExhaustive");

            if (configuracion == null)
            {
                configuracion = new TB_Configuracion
                {
                    Key = "ValidateExhaustive",
                    Configuration = validateExhaustive.ToString()
                };
                _applicationDbContext.Entry(configuracion).State = EntityState.Added;
            }
            else
            {
                configuracion.Configuration = validateExhaustive.ToString();
                _applicationDbContext.Entry(configuracion).State = EntityState.Modified;
            }

            return await _applicationDbContext.SaveChangesAsync() > 0;
        }

        /// <summary>
        /// Writes the row read by GetConfigAssignCoordinates; as with the other setters, true means
        /// at least one row was written.
        /// </summary>
        public async Task<bool> SetConfigAssignCoordinates(bool assignCoordinates)
        {
            //obtenemos la configuracion del sistema
            TB_Configuracion? configuracion = await _applicationDbContext.TB_Configuracion.FirstOrDefaultAsync(i => i.Key == "AssignCoordinates");

            if (configuracion == null)
            {
                configuracion = new TB_Configuracion
                {
                    Key = "AssignCoordinates",
                    Configuration = assignCoordinates.ToString()
                };
                _applicationDbContext.Entry(configuracion).State = EntityState.Added;
            }
            else
            {
                configuracion.Configuration = assignCoordinates.ToString();
                _applicationDbContext.Entry(configuracion).State = EntityState.Modified;
            }

            return await _applicationDbContext.SaveChangesAsync() > 0;
        }



    }
}
