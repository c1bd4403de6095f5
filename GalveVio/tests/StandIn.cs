using System.Diagnostics;
using System.Net.Sockets;
using System.Reflection;

namespace GalveVio.Tests;

/// <summary>
/// Starts the GalbeRia system stand-in with mono on 127.0.0.1:8082 (the port GalbeRiaConnect
/// uses), seeded from files written here; more can be started on other loopback addresses.
/// </summary>
public sealed class StandIn : IDisposable
{
    /// <summary>
    /// The program path comes from the assembly metadata attribute keyed StandIn. If the test
    /// assembly lacks it, First throws while the type initialises.
    /// </summary>
    private static readonly string Exe = typeof(StandIn).Assembly.GetCustomAttributes<AssemblyMetadataAttribute>().First(a => a.Key == "StandIn").Value;
    public readonly string Dir = Directory.CreateTempSubdirectory("galberia").FullName;
    public string Database => Path.Combine(Dir, "nav.db");
    private readonly Process _main;

    public StandIn()
    {
        File.WriteAllText(Path.Combine(Dir, "datarefs.txt"), """
            aircraft.latitude = 50.0
            aircraft.longitude = 8.0
            aircraft.altitude = 1000.0
            mcp.altitude = 5000
            mcp.speed = 210
            fms.origin = EDDF
            activesky.enabled = false
            activesky.running = true
            dcdu.downlink =
            """);
        File.WriteAllText(Path.Combine(Dir, "metars.txt"), "EDDF 121250Z 25012KT 220V280 9999 FEW035 BKN250 18/09 Q1015\n");
        File.WriteAllText(Path.Combine(Dir, "failures.txt"), "eng1.fire Engine 1 fire\nhyd.a.pump Hydraulic system A pump\n");
        _main = Start("127.0.0.1");
    }

    /// <summary>
    /// Blocks for up to 30 seconds, probing port 8082 on host every 100 ms. The caller owns the
    /// returned process, since Dispose stops only the main one. Because the probed port is fixed,
    /// each extra instance needs its own loopback address.
    /// </summary>
    public Process Start(string host, uint version = 3)
    {
        var info = new ProcessStartInfo("mono") { ArgumentList = { Exe, "--host", host, "--version", version.ToString(),
            "--datarefs", Path.Combine(Dir, "datarefs.txt"), "--metars", Path.Combine(Dir, "metars.txt"),
            "--failures", Path.Combine(Dir, "failures.txt"), "--database", Database } };
        var process = Process.Start(info);
        for (var sw = Stopwatch.StartNew(); sw.Elapsed.TotalSeconds < 30; Thread.Sleep(100))
        {
            // A refused connection raises SocketException, which is swallowed so the loop tries
            // again; a successful probe is closed at once.
            try { using var probe = new TcpClient(host, 8082); return process; } catch (SocketException) { }
        }
        throw new TimeoutException("stand-in did not start on " + host);
    }

    public void Dispose()
    {
        _main.Kill();
        Directory.Delete(Dir, true);
    }
}
