/*
 * Loads a saved project file into RH_Mex.Utils.Utils, sets its layers from each limit and
 * retention, and turns the tables and curves it returns into view models. InitXLService builds the
 * project path from an MD5 hash of the evaluation id, and InitXLServiceRCore then creates the
 * Utils instance, loads the file and applies the layers. ProcessService and the Recupera methods
 * read results back from that same _utils instance, so they need a successful init on the same
 * service object first. Init failures come back through Sucess and Mensaje instead of being
 * thrown.
 */
using System;
using System.Collections.Generic;
using System.IO;

using System.Data;

using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Configuration;

using RH_Mex.Utils;
using NorroRo.Common;

using NorroRo.Common.ViewsModels;

namespace NorroRo.Core.Services;
public class RHXLService : IXLService
{
    private readonly ILogger _logger;
    private readonly IConfiguration configuration;
    public TIPO_CARTERA tipo_cartera = TIPO_CARTERA.NA;

    /// <summary>
    /// Created anew by each InitXLServiceRCore call and shared by every retrieval method; it is
    /// null until then, so reading results before init throws NullReferenceException.
    /// </summary>
    private RH_Mex.Utils.Utils _utils;
     
    private bool isLoadedProject; 
    /// <summary>
    /// This constructor leaves configuration null, so InitXLService fails inside its catch and
    /// InitXLServiceRCore throws; only the two-argument constructor supports init.
    /// </summary>
    public RHXLService(ILogger logger)
    {
        _logger = logger;
    }
    public RHXLService(ILogger logger, IConfiguration configuration)
    {
        this.configuration = configuration;
        _logger = logger;
    }

    public XLResponseViewModel InitXLService(XLViewModel xlViewModel)
    { 

        var response = new XLResponseViewModel();
        try
        {
            // Crear Hash para probyecto. 
            string hash = HashHelper.CreateMD5(xlViewModel.EvaluacionId.ToString());
            // Recuperar Path :  Cargar ProjectoRS RiskPack
            string pathProyecto = Path.Combine(configuration.GetSection("TMP_SISTEMA").Value, "Store", hash); 
            // For evaluation id 42 the path is TMP_SISTEMA/Store/<MD5 of
            // "42">/ProyectoResultado.resrh, so each evaluation has its own folder.
            string pathFile= Path.Combine(pathProyecto, "ProyectoResultado.resrh");

            // A missing file returns a localized failure before any Utils instance is created, so
            // an earlier _utils stays in place.
            if(!File.Exists(pathFile)) return new XLResponseViewModel 
            {
                Sucess=false, 
                Mensaje=Locale.CultureHelper.GetValue("PML_Archivos_Inexistentes")
            };   
            
            response = InitXLServiceRCore(xlViewModel, pathFile);
        }
        catch (Exception ex)
        {
            // Any exception, including ones thrown from InitXLServiceRCore, is logged and its
            // message is returned with Sucess false.
            _logger.LogError(ex, nameof(InitXLService));
            response.Sucess = false;
            response.Mensaje = ex.Message;
        }

        return response;
    }

    public XLResponseViewModel InitXLServiceRCore(XLViewModel xlViewModel, string pathFile)
    {
        var response = new XLResponseViewModel(); 

        string pathRcore=Path.Combine(configuration.GetSection("PATM").Value,"R-Core_RHMEX");
        // Replacing _utils here means each init starts from a freshly loaded project instead of
        // layering onto earlier state.
        _utils = new RH_Mex.Utils.Utils(pathRcore);

        LoadProject(pathFile);
        // Load failure and layer failure return the same message, so only the log tells them
        // apart.
        if (!isLoadedProject) return new XLResponseViewModel{Sucess=false, Mensaje="Error al iniciar XL Service."};

        bool exitoCarga =  CargaCapas(xlViewModel.Modelo, xlViewModel.Capas);
        
        if (exitoCarga) response =  new XLResponseViewModel{Sucess=true};
        else response = new XLResponseViewModel{Sucess=false, Mensaje="Error al iniciar XL Service."};   
        
        return response; 
    }

     
    /// <summary>
    /// Load failures are only logged. isLoadedProject is true only when LoadResRH returns true
    /// without throwing, and the caller does not set up layers otherwise.
    /// </summary>
    private void LoadProject(string path){

        isLoadedProject=false;
        try
        {
            bool exito =  _utils.LoadResRH(path);
            isLoadedProject=exito;  
        }
        catch (Exception ex)
        {
            _logger.LogError(ex, nameof(LoadProject));
        } 
        
    }

    public bool CargaCapas(NorroRo.Common.RAMO ramo, List<LayerViewModel> capas)	{
			
		try
		{
			// An empty list changes nothing and still returns true, leaving the project's existing
			// layers as loaded. With three items, the first overwrites layer 1 through
			// ActualizaCapa and the other two go to AgregaCapa in list order.
			if (capas.Count>0) {
				bool primeraCapa = true;
				foreach (LayerViewModel item in capas) {
                    if (primeraCapa){
                        _utils.ActualizaCapa(1, item.LimiteMaximo, item.Retencion);
                        primeraCapa = false;
                    }
                    else
                    {
                        _utils.AgregaCapa(item.LimiteMaximo, item.Retencion);                  
                    }                    

				}
			}
                    			
			return true;
		}
		catch (Exception ex)
		{
            // A null list or a failure partway through lands here; layers applied before the
            // failure stay in _utils.
            _logger.LogError(ex, nameof(CargaCapas)); 	
			return false;
		}			
	}


    public XLResponseViewModel ProcessService(XLViewModel xlViewModel)
    {
        var response= new XLResponseViewModel();

        // No try/catch here, so errors from _utils reach the caller, and Sucess is set true
        // whenever both reads return.
        var tablaPML = RecuperaTablaPML();
        response.TablaPML = tablaPML;
        response.Curvas = RecuperaCurvas(xlViewModel.Modelo, xlViewModel);
        response.Sucess=true; 
        return response; 
        
    }    

    public List<ItemTablaPrima> RecuperaTablaPrimas()
	{	        
	    DataTable dataTablePrimas = _utils.getPrimas();

        DataTable dataTablePML = _utils.getDataTablePML();
        return RecuperaTabla( dataTablePrimas);
	}	

    public List<ItemTablaPML> RecuperaTablaPML()
	{	        
	    DataTable dataTable = _utils.getDataTablePML();
        return RecuperaTablaPML(dataTable);	
	}
    
    public Curvas RecuperaCurvas(RAMO ramo, XLViewModel xlViewModel)
	{	        

        // Each curve is a two-column array: per row, column 0 becomes X and column 1 becomes Y,
        // kept in row order.
        double[,] curveTasaBruta = _utils.getXLCurveTasas();
        double[,] curveTasaNeta = _utils.getXLCurveTrs();

        List<Curva> lstPerdidasBruta = new List<Curva>();
        for (int i = 0; i < curveTasaBruta.GetLength(0); i++)
        {
            lstPerdidasBruta.Add(new Curva
            {
                X= curveTasaBruta[i,0],
                Y=curveTasaBruta[i,1]
            });
        }

        List<Curva> lstPerdidasNeta = new List<Curva>();
        for (int i = 0; i < curveTasaNeta.GetLength(0); i++)
        {
            lstPerdidasNeta.Add(new Curva
            {
                X= curveTasaNeta[i,0],
                Y=curveTasaNeta[i,1]
            });
        }
        
        var response = new Curvas
        {
            PerdidasBruta = lstPerdidasBruta,
            PerdidasNeta = lstPerdidasNeta
        };

        return response ; 
	}

    public List<ItemTablaPrima> RecuperaTabla(DataTable dataTable)
	{
		List<ItemTablaPrima> lstSummary = new List<ItemTablaPrima>();
		
		foreach (DataRow dtRow in dataTable.Rows)
		{
			ItemTablaPrima prima = new ItemTablaPrima();
			prima.Legenda = dtRow[0].ToString();			
			// Dollar signs and commas are stripped before parsing, so "$1,234.50" becomes 1234.5
			// and is then formatted with C2 in the current culture; a NaN value becomes "0".
			prima.PrimaNeta= Double.IsNaN(Convert.ToDouble( dtRow[1].ToString().Replace("$", "").Replace(",", "")))?"0" : Convert.ToDouble( dtRow[1].ToString().Replace("$", "").Replace(",", "")).ToString("C2");
			// DBNull in the layer-loss, ROL or reinstatement columns (XL.Calcula leaves them empty
			// when the loss curve can't be simulated) leaves the item's default value.
			if(!dtRow[2].Equals(DBNull.Value))
			    prima.PrimaBruta= Double.IsNaN(Convert.ToDouble(dtRow[2].ToString().Replace("$", "").Replace(",", "")))?"0" : Convert.ToDouble(dtRow[2].ToString().Replace("$", "").Replace(",", "")).ToString("C2");
			
			// ROL and NoReinst are stored as plain numbers, not currency strings, with NaN mapped
			// to 0.
			if(!dtRow[3].Equals(DBNull.Value))			
			    prima.ROL = Double.IsNaN(Convert.ToDouble(dtRow[3].ToString().Replace("$", "").Replace(",", "")))? 0 : Convert.ToDouble(dtRow[3].ToString().Replace("$", "").Replace(",", "")) ;
			
			if(!dtRow[4].Equals(DBNull.Value))																	
			    prima.NoReinst= Double.IsNaN(Convert.ToDouble(dtRow[4].ToString().Replace("$", "").Replace(",", "")))?0 : Convert.ToDouble(dtRow[4].ToString().Replace("$", "").Replace(",", ""));
						
			lstSummary.Add(prima);
		}
        return lstSummary;
	}

       
    public List<ItemTablaPML> RecuperaTablaPML(DataTable dataTable)
	{
		List<ItemTablaPML> lstSummary = new List<ItemTablaPML>();
		
		foreach (DataRow dtRow in dataTable.Rows)
		{
			ItemTablaPML prima = new ItemTablaPML();
			// Year, BeforePML and AfterPML are copied as text; only column 3 is parsed and
			// reformatted as currency, with NaN shown as "0".
			prima.Year= dtRow[0].ToString();
			prima.BeforePML= dtRow[1].ToString();
			prima.AfterPML= dtRow[2].ToString();
					
			prima.Value= Double.IsNaN(Convert.ToDouble(dtRow[3].ToString().Replace("$", "").Replace(",", "")))?"0":Convert.ToDouble(dtRow[3].ToString().Replace("$", "").Replace(",", "")).ToString("C2");
			
						
			lstSummary.Add(prima);
		}

        return lstSummary;
	}
}
