// GalveVio example: connects to a GalbeRia system, prints a DataRef's updates, writes it, and
// prints a station's weather.
//   GalveVio.Example HOST [DATAREF] [VALUE] [STATION]
using System.Globalization;
using GalveVio;
using GalveVio.Weather;

var host = args.Length > 0 ? args[0] : "127.0.0.1";
var name = args.Length > 1 ? args[1] : "mcp.altitude";
var newValue = args.Length > 2 ? args[2] : "10000";
var station = args.Length > 3 ? args[3] : "EDDF";

using var connect = new GalbeRiaConnect();
connect.Connect(host);
Console.WriteLine($"Connected to the GalbeRia system at {host}");

DataRef dataRef = null;
var updated = new SemaphoreSlim(0);
connect.onDataRefsUpdated += () =>
{
    Console.WriteLine($"{name} = {dataRef.value}");
    updated.Release();
};
dataRef = new DataRef(name, 0, connect);
if (!updated.Wait(5000))
{
    Console.WriteLine($"{name}: no value ({dataRef.DataRefState})");
    return 1;
}

// The value is written with the type the system reported.
Console.WriteLine($"Writing {name} = {newValue}");
dataRef.value = Convert.ChangeType(newValue, dataRef.value.GetType(), CultureInfo.InvariantCulture);
updated.Wait(5000);

var weather = new TaskCompletionSource<Observation>();
connect.onWeatherReceived += (requestId, observation) => weather.TrySetResult(observation);
connect.subscribeWeather("example", station, false);
if (!weather.Task.Wait(5000))
{
    Console.WriteLine($"No weather for {station}");
    return 1;
}

var o = weather.Task.Result;
Console.WriteLine($"Weather at {o.Station.Icao}: {o.ToString(MetarFormat.Metar)}");
Console.WriteLine($"  wind {o.SurfaceWind.Direction?.ToString("000") ?? "variable"} at {o.SurfaceWind.SpeedKts} kt, QNH {o.Altimeter.Millibar} hPa");
return 0;
