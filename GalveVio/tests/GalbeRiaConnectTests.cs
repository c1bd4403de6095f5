using System.Collections.Concurrent;
using System.Diagnostics;
using GalveVio.Weather;
using Xunit;

namespace GalveVio.Tests;

/// <summary>One test per job of the library, through GalbeRiaConnect against the stand-in.</summary>
public class GalbeRiaConnectTests(StandIn standIn) : IClassFixture<StandIn>
{
    private static GalbeRiaConnect Connect()
    {
        // Any exception thrown by Connect propagates and fails the calling test.
        var connect = new GalbeRiaConnect();
        connect.Connect("127.0.0.1");
        return connect;
    }

    /// <summary>
    /// Polls every 50 ms for up to about 10 seconds, then asserts the condition once more. A
    /// condition that becomes true after 3 s ends the wait early; one that never becomes true fails
    /// the test after about 10 s.
    /// </summary>
    private static void Until(Func<bool> condition)
    {
        for (var sw = Stopwatch.StartNew(); !condition() && sw.Elapsed.TotalSeconds < 10;)
            Thread.Sleep(50);
        Assert.True(condition());
    }

    [Fact]
    public void Connect_opens_a_session_and_a_server_of_another_version_is_refused()
    {
        using var connect = new GalbeRiaConnect();
        var connected = false;
        // The handler is attached before Connect so that the connect event cannot be missed.
        connect.onConnect += () => connected = true;
        connect.Connect("127.0.0.1");
        Assert.True(connect.isConnected && connected);

        // This server reports version 2, so Connect must throw VersionMismatchException and leave
        // the client disconnected. The finally block kills the server so it does not linger.
        var other = standIn.Start("127.0.0.2", version: 2);
        try
        {
            using var mismatched = new GalbeRiaConnect();
            Assert.Throws<VersionMismatchException>(() => mismatched.Connect("127.0.0.2"));
            Assert.False(mismatched.isConnected);
        }
        finally { other.Kill(); }
    }

    [Fact]
    public void The_guard_connects_when_the_server_comes_up_and_again_after_it_went_away()
    {
        using var connect = new GalbeRiaConnect();
        int connects = 0, disconnects = 0, failures = 0;
        connect.onConnect += () => connects++;
        connect.onDisconnect += () => disconnects++;
        connect.onFailedToConnect += () => failures++;
        // The DataRef is created while nothing is connected; the test expects it to receive 5000
        // once a server appears.
        var altitude = new DataRef("mcp.altitude", 0, connect);
        Assert.Throws<NotConnectedException>(() => connect.ReadDataRef("mcp.altitude"));
        // Connect throws when no server is listening, yet the client keeps retrying, which shows
        // up as onFailedToConnect calls and then a connect once the server starts.
        Assert.Throws<NotConnectedException>(() => connect.Connect("127.0.0.3"));
        Until(() => failures > 0);

        var server = standIn.Start("127.0.0.3");
        Until(() => connects == 1 && Equals(altitude.value, 5000));
        server.Kill();
        // Killing the server must raise one disconnect, and starting it again must lead to a
        // second connect without calling Connect.
        Until(() => disconnects == 1 && !connect.isConnected);
        server = standIn.Start("127.0.0.3");
        Until(() => connects == 2 && connect.isConnected);
        server.Kill();
    }

    [Fact]
    public void DataRefs_are_pushed_read_written_and_described()
    {
        using var connect = Connect();
        var updates = 0;
        connect.onDataRefsUpdated += () => updates++;
        var altitude = new DataRef("mcp.altitude", 0, connect);
        // An unknown name must end in the Invalid state while the known one becomes OK, and
        // ReadDataRef on it throws DataRefNotFoundException.
        var unknown = new DataRef("no.such.dataref", 0, connect);
        Until(() => Equals(altitude.value, 5000) && updates > 0);
        Assert.Equal((DataRefStateEnum.OK, DataRefStateEnum.Invalid), (altitude.DataRefState, unknown.DataRefState));

        // The write only returns once the server echoes it, so the test polls for 7000 before
        // reading it back directly.
        altitude.value = 7000;
        Until(() => Equals(altitude.value, 7000));
        Assert.Equal(7000, connect.ReadDataRef("mcp.altitude"));
        Assert.Throws<DataRefNotFoundException>(() => connect.ReadDataRef("no.such.dataref"));
        Assert.Contains(connect.getDataRefDescriptions(), d => d.name == "mcp.altitude" && d.dataType == "Int32");
    }

    [Fact]
    public void A_disposed_DataRef_is_no_longer_updated_and_the_others_still_are()
    {
        using var connect = Connect();
        // Both DataRefs share a name. Disposing one must not stop pushes to the other, and the
        // disposed one keeps its last value of 210.
        var disposed = new DataRef("mcp.speed", 0, connect);
        var kept = new DataRef("mcp.speed", 0, connect);
        Until(() => Equals(disposed.value, 210) && Equals(kept.value, 210));
        disposed.Dispose();
        kept.value = 250;
        Until(() => Equals(kept.value, 250));
        Assert.True(connect.isConnected);
        Assert.Equal(210, disposed.value);
    }

    [Fact]
    public void A_failure_is_armed_pushed_when_triggered_and_reset()
    {
        using var connect = Connect();
        // The failure list arrives by push after connecting, so the test waits for it before
        // selecting eng1.fire.
        Until(() => connect.getFailures().Any());
        var created = new ConcurrentQueue<ArmedFailure>();
        Action<ArmedFailure> onCreate = created.Enqueue;
        // The event is static and shared across all connections, so the handler is removed in
        // finally.
        ArmedFailure.onCreateFailure += onCreate;
        try
        {
            var armed = connect.getFailures().Single(f => f.id == "eng1.fire").arm(new FailureCondition { delay = TimeSpan.FromSeconds(1) });
            // The created event fires within arm, before it returns; the failure becomes active
            // only after the 1 s delay, through a push.
            Assert.Contains(armed, created);
            Assert.False(armed.isActive);
            Until(() => armed.isActive);
            Assert.Equal("eng1.fire", armed.failures.Single().id);

            var removed = false;
            armed.onRemoveFailure += _ => removed = true;
            armed.reset();
            Until(() => removed && !connect.getArmedFailures().Any());
        }
        finally { ArmedFailure.onCreateFailure -= onCreate; }
    }

    [Fact]
    public void Weather_is_pushed_on_subscription_after_setWeather_and_periodically()
    {
        using var connect = Connect();
        var received = new ConcurrentQueue<(string Id, Observation Observation)>();
        connect.onWeatherReceived += (id, observation) => received.Enqueue((id, observation));
        // The one-off subscription must yield exactly one observation, here wind 250 at 12 kt
        // varying from 220.
        connect.subscribeWeather("once", "EDDF", false);
        Until(() => received.Count == 1);
        Assert.Equal((250, 12, 220), (received.Single().Observation.SurfaceWind.Direction, received.Single().Observation.SurfaceWind.SpeedKts, received.Single().Observation.SurfaceWind.VariationFrom));

        connect.setWeather(new Observation("EDDF 121350Z 09020KT 5000 RA OVC008 12/11 Q1002", false));
        // After setWeather and an update rate of 1, the periodic subscription must deliver at
        // least three pushes, and all of them must carry the new 090 wind.
        connect.setWeatherDynamicUpdateRate(1);
        connect.subscribeWeather("periodic", "EDDF", true);
        Until(() => received.Count(r => r.Id == "periodic") >= 3);
        Assert.All(received.Where(r => r.Id == "periodic"), r => Assert.Equal(90, r.Observation.SurfaceWind.Direction));
        connect.unsubscribeWeather("periodic");
        // The 200 ms pause lets pushes already in flight land before the count is taken; the count
        // must then stay fixed for 1.5 s.
        Thread.Sleep(200);
        var count = received.Count;
        Thread.Sleep(1500);
        Assert.Equal(count, received.Count);

        connect.setWeatherTheme("thunderstorm");
        Assert.Equal("thunderstorm", connect.ReadDataRef("weather.theme"));
    }

    [Fact]
    public void Ai_traffic_is_added_and_removed()
    {
        using var connect = Connect();
        var added = new ConcurrentQueue<AiTrafficObject>();
        var removed = new ConcurrentQueue<uint>();
        connect.onAiTrafficAdded += added.Enqueue;
        connect.onAiTrafficRemoved += removed.Enqueue;
        connect.createAiTraffic(new RepositionData { Latitude = 50.1, Longitude = 8.6, Altitude = 3000 }, "B738");
        // The second call gives no title. The pushes are assumed to arrive in call order, so the
        // first one is matched by title and altitude.
        connect.createAiTraffic(new RepositionData { Latitude = 50.2, Longitude = 8.7, Altitude = 4000 });
        Until(() => added.Count == 2);
        var (first, second) = (added.First(), added.Last());
        Assert.Equal(("B738", 3000.0), (first.Title, first.Position.Altitude));

        connect.removeAiTraffic(first.Id);
        Until(() => removed.SequenceEqual(new[] { first.Id }));
        // Only the second aircraft is still present, so removing all created traffic must report
        // its id.
        connect.removeAllCreatedAiTraffic();
        Until(() => removed.Contains(second.Id));
    }

    [Fact]
    public void Simulator_commands_change_the_system()
    {
        using var connect = Connect();
        var added = new ConcurrentQueue<AiTrafficObject>();
        connect.onAiTrafficAdded += added.Enqueue;
        // The intruder is observed as added AI traffic. Its position is rounded to 3 decimals
        // before being compared with what the server computed from distance 6, separation 1000 and
        // bearing 90.
        Assert.True(connect.createTCASConflict(6, 1000, 90));
        Until(() => added.Count == 1);
        var intruder = added.Single().Position;
        Assert.Equal((50.0, 8.156, 2000.0), (Math.Round(intruder.Latitude, 3), Math.Round(intruder.Longitude, 3), intruder.Altitude));

        Assert.True(connect.createWindshear(true, 1500));
        Assert.True(connect.windshearArmed());
        // A second windshear is refused while one is armed.
        Assert.False(connect.createWindshear(true, 1500));
        connect.clearWindshear();
        Assert.False(connect.windshearArmed());

        Assert.True(connect.setUnusualAttitude(30, -60));
        Assert.Equal(30.0, connect.ReadDataRef("aircraft.pitch"));
        Assert.False(connect.setUnusualAttitude(120, 0));
        connect.setSDKPriorityMode(true);
        Assert.Equal(true, connect.ReadDataRef("sdk.priorityMode"));

        connect.StartBrunnerControlLoadingService();
        Assert.Equal(ControlLoadingDeviceStateType.Started, connect.ReadDataRef("controlloading.state"));
        // The state is first read once, then followed through pushes to this DataRef across
        // connect, initialize and stop.
        var controlLoading = new DataRef("controlloading.state", 0, connect);
        connect.BrunnerControlLoadingConnectSimulation();
        Until(() => Equals(controlLoading.value, ControlLoadingDeviceStateType.Connected));
        connect.BrunnerControlLoadingSendIntializedCommand();
        Until(() => Equals(controlLoading.value, ControlLoadingDeviceStateType.Initialized));
        connect.StopBrunnerControlLoadingService();
        Until(() => Equals(controlLoading.value, ControlLoadingDeviceStateType.Stopped));
    }

    [Fact]
    public void Fms_state_is_stored_and_restored_and_the_datalink_goes_both_ways()
    {
        using var connect = Connect();
        var state = connect.storeFMS();
        Assert.Contains("fms.origin=EDDF", state);
        connect.restoreFMS(state.Replace("EDDF", "LOWW"));
        Assert.Equal("LOWW", connect.ReadDataRef("fms.origin"));

        connect.uplink("CLIMB TO FL240;WILCO/UNABLE");
        Assert.Equal("CLIMB TO FL240;WILCO/UNABLE", connect.ReadDataRef("dcdu.uplink"));
        var downlinks = new ConcurrentQueue<string>();
        connect.OnDownlinkPush += downlinks.Enqueue;
        // Writing the downlink DataRef must come back as an OnDownlinkPush with the same text.
        new DataRef("dcdu.downlink", 0, connect).value = "WILCO";
        Until(() => downlinks.Contains("WILCO"));

        connect.SetATISMessage("EDDM", "EDDM 121250Z 09008KT 9999 SCT030 20/10 Q1018", "08L", "ILS");
        // The server builds the ATIS text as station, runway, approach and then the METAR.
        Assert.Equal("EDDM 08L ILS EDDM 121250Z 09008KT 9999 SCT030 20/10 Q1018", connect.ReadDataRef("atis.message"));
    }

    [Fact]
    public void The_navigation_database_is_described_downloaded_and_its_rebuild_pushed()
    {
        using var connect = Connect();
        var info = connect.GetMainDatabaseInfo();
        Assert.False(info.Available);
        Assert.Equal("Not present, please rebuild the scenery database.", ReasonOfUnavailabilityToString.Convert(info.Reason, info.InvalidData));
        // Assert.Throws matches the exact type, so an unknown reason code must raise exactly
        // Exception and not a subclass.
        Assert.Throws<Exception>(() => ReasonOfUnavailabilityToString.Convert((ReasonOfDbUnavailability)99, null));

        var actions = new ConcurrentQueue<DatabaseBuilderAction>();
        MainDatabaseInfo built = null;
        connect.OnDatabaseBuilderActionChanged += actions.Enqueue;
        connect.OnMainDatabaseBuilt += i => built = i;
        // Writing the database file makes the server rebuild, pushing Building, then None, and
        // then new database info marked Available.
        File.WriteAllBytes(standIn.Database, [1, 2, 3, 4]);
        Until(() => built != null && actions.SequenceEqual([DatabaseBuilderAction.Building, DatabaseBuilderAction.None]));
        Assert.True(built.Available);

        using var download = new MemoryStream();
        connect.DownloadMainDatabase().CopyTo(download);
        Assert.Equal([1, 2, 3, 4], download.ToArray());
        // The XML description must contain the hash of the rebuilt database.
        Assert.Contains(built.Hash, new StreamReader(connect.DownloadMainDatabaseXml()).ReadToEnd());
    }

    [Fact]
    public void ActiveSky_modes_and_weather_effects()
    {
        using var connect = Connect();
        var enabled = new ConcurrentQueue<bool>();
        var modes = new ConcurrentQueue<WeatherModeType>();
        connect.OnActiveSkyPushIfEnabled += enabled.Enqueue;
        connect.OnActiveSkyPushWeatherMode += modes.Enqueue;
        Assert.Equal((false, true), (connect.IsActiveSkyEnabled(), connect.IsActiveSkyRunning()));
        // Enabling ActiveSky through a DataRef write must come back as a PushActiveSkyIfEnabled
        // with true.
        new DataRef("activesky.enabled", 0, connect).value = true;
        Until(() => enabled.Contains(true));
        Assert.True(connect.IsActiveSkyEnabled());
        connect.SetActiveSkyWeatherMode(WeatherModeType.Historic, new DateTime(2024, 1, 15));
        Until(() => modes.Contains(WeatherModeType.Historic));

        var effect = new WeatherEffect { Id = connect.GetActiveSkyNewUniqueId(), Type = WeatherEffectType.Thunderstorm, WeatherEffectLocation = WeatherEffectLocationType.BearingDistance, Bearing = 90, Distance = 10 };
        // A fresh id is unknown until the effect is added, and an added effect counts as sent only
        // after SendActiveSkyWeatherEffect.
        Assert.False(connect.DoesActiveSkyIdExistAlready(effect.Id));
        connect.AddActiveSkyWeatherEffect(effect);
        Assert.True(connect.DoesActiveSkyIdExistAlready(effect.Id));
        Assert.False(connect.IsActiveSkyAnyWeatherEffectSent());
        connect.SendActiveSkyWeatherEffect(effect);
        Assert.True(connect.IsActiveSkyAnyWeatherEffectSent());
        var active = connect.GetActiveSkyActiveWeatherEffects().Single();
        Assert.Equal((effect.Id, WeatherEffectType.Thunderstorm, 10, true), (active.Id, active.Type, active.Distance, active.Sent));
        connect.RemoveActiveSkyWeatherEffect(effect);
        Assert.Empty(connect.GetActiveSkyActiveWeatherEffects());
    }

    [Fact]
    public void Licensing_info_is_read_and_no_licence_is_held()
    {
        using var connect = Connect();
        Assert.False(connect.getLicensingInfo().IsLicensed);
    }
}
