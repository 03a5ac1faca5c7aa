// Stand-in for the GEOLOC service: the outside HTTP geocoding service that 022's ApiGeoLocService
// calls at the address of the setting GEOLOC:URI. It listens on 127.0.0.1 at the port of its
// setting Puerto (appsettings.json, or --Puerto N on the command line) and answers only the routes
// that service calls, in the shapes it reads. Each single address or uploaded CSV file becomes a
// numbered job of the user id u; its places are looked up at once through the GeolocDLL stand-in,
// so a job is "finished" as soon as it exists. A job id that the user does not hold gets 404.
using System.Collections.Concurrent;
using System.Data;
using System.Globalization;
using System.Text;
using GeolocDLL;
using Microsoft.VisualBasic.FileIO;

var builder = WebApplication.CreateBuilder(new WebApplicationOptions { Args = args, ContentRootPath = AppContext.BaseDirectory });
// Property names as the caller's classes spell them (ID, Status, resp, datCP, ...).
builder.Services.ConfigureHttpJsonOptions(o => o.SerializerOptions.PropertyNamingPolicy = null);
var app = builder.Build();
app.Urls.Add($"http://127.0.0.1:{app.Configuration["Puerto"]}");

var trabajos = new ConcurrentDictionary<int, Trabajo>();
int ultimo = 0;

int NuevoTrabajo(int usuario, DataTable resultados)
{
    int id = Interlocked.Increment(ref ultimo);
    trabajos[id] = new Trabajo(usuario, resultados);
    return id;
}

Trabajo Busca(int u, int id) => trabajos.TryGetValue(id, out Trabajo trabajo) && trabajo.Usuario == u ? trabajo : null;

// One address; q is "ID*address".
app.MapGet("/GEO_DIR", (int u, string q) =>
{
    string[] partes = q.Split('*', 2);
    var informacion = new string[,] { { partes.Length == 2 ? partes[0] : "1", partes[^1] } };
    return Results.Ok(new { ID = NuevoTrabajo(u, new Geoloc().FuncObtenerCoordenadasGoogle(informacion, true, "")) });
});

// A CSV file (form field "file") with a DIRECCION or a COORDENADAS ("latitude,longitude") column.
app.MapPost("/GEO_UP_DIR", (int u, HttpRequest request) => Sube(u, request, "DIRECCION"));
app.MapPost("/GEO_UP_COORD", (int u, HttpRequest request) => Sube(u, request, "COORDENADAS"));

app.MapGet("/GEO_STATUS", (int u, int id) => Busca(u, id) == null ? Results.NotFound() : Results.Ok(new { Status = "finished" }));

// The places found (rows not found are left out).
app.MapGet("/GEO_RESULT", (int u, int id) =>
{
    Trabajo trabajo = Busca(u, id);
    if (trabajo == null)
        return Results.NotFound();
    var resp = trabajo.Resultados.Rows.Cast<DataRow>().Where(r => (string)r["Latitud"] != "*").Select(r => new
    {
        datID = int.TryParse((string)r["ID"], out int fila) ? fila : 0,
        datCP = int.TryParse((string)r["CP"], out int cp) ? cp : 0,
        datCatalle = r["Calle"],
        datColonia = r["Colonia"],
        datEstado = r["Estado"],
        datExactitud = r["Confiabilidad"],
        datFormattedAddress = r["Direccion"],
        datMunicipio = r["Localidad"],
        datNumero = r["Numero"],
        datPais = r["Pais"],
        datLatitude = double.Parse((string)r["Latitud"], CultureInfo.InvariantCulture),
        datLongitude = double.Parse((string)r["Longitud"], CultureInfo.InvariantCulture),
    });
    return Results.Ok(new { resp });
});

// Every row of the user's jobs, in job order, as CSV.
app.MapGet("/GEO_DOWNLOAD", (int u) =>
{
    var csv = new StringBuilder("ID,Direccion,Latitud,Longitud,Calle,Numero,Colonia,CP,Localidad,Estado,Pais,Confiabilidad\n");
    foreach (var trabajo in trabajos.Where(t => t.Value.Usuario == u).OrderBy(t => t.Key))
        foreach (DataRow fila in trabajo.Value.Resultados.Rows)
            csv.Append(string.Join(",", fila.ItemArray.Select(v => "\"" + v.ToString().Replace("\"", "\"\"") + "\""))).Append('\n');
    return Results.File(Encoding.UTF8.GetBytes(csv.ToString()), "text/csv", "Resultado.csv");
});

app.MapGet("/GEO_ELIMINAR", (int u, int id) => Busca(u, id) != null && trabajos.TryRemove(id, out _) ? Results.Ok(new { resp = "ok" }) : Results.NotFound());

app.MapGet("/GEO_ELIMINAR_TODOS", (int u) =>
{
    int eliminados = trabajos.Keys.Count(id => Busca(u, id) != null && trabajos.TryRemove(id, out _));
    return Results.Ok(new { resp = eliminados.ToString() });
});

app.Run();

async Task<IResult> Sube(int u, HttpRequest request, string columna)
{
    IFormFile archivo = (await request.ReadFormAsync()).Files["file"];
    if (archivo == null)
        return Results.BadRequest();
    var valores = new List<string>();
    using (var lector = new TextFieldParser(archivo.OpenReadStream(), Encoding.UTF8) { HasFieldsEnclosedInQuotes = true })
    {
        lector.SetDelimiters(",");
        int indice = Array.IndexOf(lector.ReadFields() ?? Array.Empty<string>(), columna);
        if (indice < 0)
            return Results.BadRequest();
        while (!lector.EndOfData)
        {
            string[] campos = lector.ReadFields();
            if (indice < campos.Length && campos[indice] != "")
                valores.Add(campos[indice]);
        }
    }
    var informacion = new string[valores.Count, 2];
    for (int i = 0; i < valores.Count; i++)
    {
        informacion[i, 0] = (i + 1).ToString();
        informacion[i, 1] = valores[i];
    }
    var geo = new Geoloc();
    DataTable resultados = columna == "DIRECCION" ? geo.FuncObtenerCoordenadasGoogle(informacion, true, "") : geo.FuncObtenerDireccionGoogle(informacion, "", true);
    return Results.Ok(new { resp = new[] { new { ID = NuevoTrabajo(u, resultados) } } });
}

record Trabajo(int Usuario, DataTable Resultados);
