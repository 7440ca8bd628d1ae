// Stand-in for the RENROVAN API, which can't be had. POST /api/login checks the user and password
// against this program's settings (Usuario, Password) and answers a JSON string token; every other
// call needs "Authorization: Bearer <token>", else 401. GET /api/<path> answers the JSON file
// <Datos>/<path>.json, else 404. Errors carry a JSON body with Message and MessageDetail.
// Start: dotnet ApiStandIn.dll --urls http://127.0.0.1:5080 [--Datos folder] [--Password ...]
using System.Collections.Concurrent;
using System.Text.Json;

var app = WebApplication.CreateBuilder(new WebApplicationOptions { Args = args, ContentRootPath = AppContext.BaseDirectory }).Build();
var datos = Path.Combine(app.Environment.ContentRootPath, app.Configuration["Datos"] ?? "datos");
var tokens = new ConcurrentDictionary<string, bool>();
var formato = new JsonSerializerOptions();

IResult Falla(int status, string message, string detail) =>
    Results.Json(new { Message = message, MessageDetail = detail }, formato, statusCode: status);

app.MapPost("/api/login", (Credenciales credenciales) =>
{
    if (credenciales.UserName != app.Configuration["Usuario"] || credenciales.Password != app.Configuration["Password"])
        return Falla(401, "Usuario o contraseña incorrectos", $"El usuario '{credenciales.UserName}' no pudo autenticarse");
    var token = Guid.NewGuid().ToString("N");
    tokens[token] = true;
    return Results.Json(token, formato);
});

app.MapGet("/api/{**ruta}", (string ruta, HttpRequest request) =>
{
    var autorizacion = request.Headers.Authorization.ToString();
    if (!autorizacion.StartsWith("Bearer ") || !tokens.ContainsKey(autorizacion[7..]))
        return Falla(401, "Authorization has been denied for this request.", "Falta el token de la sesión o no es válido");
    var archivo = Path.Combine(datos, ruta + ".json");
    return File.Exists(archivo) ? Results.Text(File.ReadAllText(archivo), "application/json") : Falla(404, "No se encontró el recurso", $"/api/{ruta}");
});

app.Run();

record Credenciales(string UserName, string Password);
