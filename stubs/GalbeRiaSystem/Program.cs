// Stands in for the GalbeRia system's SDK service, the host program that GalveVio's
// GalbeRiaConnect reaches at net.tcp://HOST:8082/SDK. It implements GalveVio's ISDK with a WCF
// ServiceHost (run with mono) and answers from what it is given: DataRef values, METAR lines and
// failures from seed files, a navigation database file, and what its clients tell it.
//   mono GalbeRiaSystem.exe [--host 127.0.0.1] [--port 8082] [--version 3] [--datarefs FILE]
//                           [--metars FILE] [--failures FILE] [--database FILE]
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using System.Security.Cryptography;
using System.ServiceModel;
using System.ServiceModel.Description;
using System.Threading;
using System.Xml;
using System.Xml.Linq;
using GalveVio;
using GalveVio.Weather;

namespace GalbeRiaSystem
{
    internal static class Program
    {
        private static void Main(string[] args)
        {
            var options = new Dictionary<string, string>();
            for (var i = 0; i + 1 < args.Length; i += 2)
                options[args[i].TrimStart('-')] = args[i + 1];
            string Option(string key, string otherwise) => options.TryGetValue(key, out var v) ? v : otherwise;

            Sdk.Version = uint.Parse(Option("version", "3"));
            Sdk.Load(Option("datarefs", null), Option("metars", null), Option("failures", null), Option("database", null));

            var uri = "net.tcp://" + Option("host", "127.0.0.1") + ":" + Option("port", "8082") + "/SDK";
            var binding = new NetTcpBinding(SecurityMode.None) { ReceiveTimeout = TimeSpan.MaxValue, MaxReceivedMessageSize = 734003200 };
            var host = new ServiceHost(typeof(Sdk));
            // Up to 100 client sessions at once, not Mono's default of 10.
            host.Description.Behaviors.Add(new ServiceThrottlingBehavior { MaxConcurrentSessions = 100 });
            var endpoint = host.AddServiceEndpoint(typeof(ISDK), binding, uri);
            KnownTypesBehavior.Apply(endpoint.Contract);
            host.Open();
            Console.WriteLine("GalbeRia system stand-in listening on " + uri);
            new Thread(Sdk.Pump) { IsBackground = true }.Start();
            Thread.Sleep(Timeout.Infinite);
        }
    }

    /// <summary>
    /// Mono ignores [ServiceKnownType] on synchronous operations, so each operation's serializer
    /// gets the types that ISDK's known-types provider lists.
    /// </summary>
    internal class KnownTypesBehavior : DataContractSerializerOperationBehavior
    {
        private static Type[] _knownTypes;

        private KnownTypesBehavior(OperationDescription operation) : base(operation) { }

        public static void Apply(ContractDescription contract)
        {
            _knownTypes = typeof(ISDK).GetCustomAttributes(typeof(ServiceKnownTypeAttribute), false).Cast<ServiceKnownTypeAttribute>()
                .SelectMany(a => (IEnumerable<Type>)a.DeclaringType.GetMethod(a.MethodName, BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Static)
                    .Invoke(null, new object[] { null })).ToArray();
            foreach (var operation in contract.Operations)
            {
                operation.Behaviors.Remove<DataContractSerializerOperationBehavior>();
                operation.Behaviors.Add(new KnownTypesBehavior(operation));
            }
        }

        public override XmlObjectSerializer CreateSerializer(Type type, string name, string ns, IList<Type> knownTypes)
        {
            return new DataContractSerializer(type, name, ns, knownTypes.Concat(_knownTypes));
        }

        public override XmlObjectSerializer CreateSerializer(Type type, XmlDictionaryString name, XmlDictionaryString ns, IList<Type> knownTypes)
        {
            return new DataContractSerializer(type, name, ns, knownTypes.Concat(_knownTypes));
        }
    }

    /// <summary>
    /// One instance per client session; the simulated system's state is static and guarded by
    /// Gate. Pushes go out from the calls that change something and from Pump.
    /// </summary>
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.PerSession, ConcurrencyMode = ConcurrencyMode.Multiple)]
    internal class Sdk : ISDK
    {
        private class Registration { public string Name; public int Interval; public object Sent; public DateTime At; }
        private class WeatherSubscription { public string Station; public DateTime At; }
        private class Armed { public ArmedFailureData Data; public DateTime At; }

        public static uint Version;
        private static readonly object Gate = new object();
        private static readonly object Unsent = new object();
        private static readonly List<Sdk> Sessions = new List<Sdk>();
        private static readonly Dictionary<string, object> Values = new Dictionary<string, object>();
        private static readonly Dictionary<string, Observation> Weather = new Dictionary<string, Observation>(StringComparer.OrdinalIgnoreCase);
        private static readonly List<Failure> Failures = new List<Failure>();
        private static readonly Dictionary<int, Armed> ArmedFailures = new Dictionary<int, Armed>();
        private static readonly Dictionary<uint, AiTrafficObject> Traffic = new Dictionary<uint, AiTrafficObject>();
        private static readonly List<WeatherEffect> Effects = new List<WeatherEffect>();
        private static string _databasePath, _databaseStamp;
        private static uint _weatherUpdateRate = 60, _nextTrafficId;
        private static int _nextArmedId;

        private ISDKCallback _callback;
        private readonly Dictionary<int, Registration> _registrations = new Dictionary<int, Registration>();
        private readonly Dictionary<string, WeatherSubscription> _weatherSubscriptions = new Dictionary<string, WeatherSubscription>();

        #region seed files and the pump

        private static IEnumerable<string> Lines(string path)
        {
            return path == null ? new string[0] : File.ReadAllLines(path).Select(l => l.Trim()).Where(l => l.Length > 0 && !l.StartsWith("#"));
        }

        /// <summary>true/false is a bool, a whole number an int, a number with a point a double, else a string.</summary>
        private static object ParseValue(string text)
        {
            if (bool.TryParse(text, out var b)) return b;
            if (int.TryParse(text, NumberStyles.Integer, CultureInfo.InvariantCulture, out var i)) return i;
            if (double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out var d)) return d;
            return text;
        }

        public static void Load(string dataRefs, string metars, string failures, string database)
        {
            foreach (var line in Lines(dataRefs))
            {
                var i = line.IndexOf('=');
                Values[line.Substring(0, i).Trim()] = ParseValue(line.Substring(i + 1).Trim());
            }
            foreach (var line in Lines(metars))
            {
                var observation = new Observation();
                var error = observation.Parse(line);
                if (error != null)
                    Console.Error.WriteLine("METAR skipped (" + error + "): " + line);
                else
                    Weather[observation.Station.Icao] = observation;
            }
            foreach (var parts in Lines(failures).Select(l => l.Split(new[] { ' ', '\t' }, 2, StringSplitOptions.RemoveEmptyEntries)))
                Failures.Add(new Failure { id = parts[0], name = parts.Length > 1 ? parts[1].Trim() : parts[0] });
            _databasePath = database;
            _databaseStamp = DatabaseStamp();
        }

        /// <summary>
        /// Every 50 ms: pushes changed DataRefs (at most every registration's interval), periodic
        /// weather (every update-rate seconds), triggered armed failures, and a changed database.
        /// </summary>
        public static void Pump()
        {
            while (true)
            {
                Thread.Sleep(50);
                lock (Gate)
                {
                    var now = DateTime.UtcNow;
                    foreach (var session in Sessions.ToArray())
                    {
                        var updates = new Dictionary<int, object>();
                        foreach (var r in session._registrations.Where(r => !Equals(Values[r.Value.Name], r.Value.Sent) && (now - r.Value.At).TotalMilliseconds >= r.Value.Interval))
                        {
                            updates[r.Key] = r.Value.Sent = Values[r.Value.Name];
                            r.Value.At = now;
                        }
                        if (updates.Count > 0)
                            session.Send(c => c.UpdateDataRefValue(updates));

                        foreach (var s in session._weatherSubscriptions.Where(s => (now - s.Value.At).TotalSeconds >= _weatherUpdateRate))
                        {
                            s.Value.At = now;
                            session.PushWeather(s.Key, s.Value.Station);
                        }
                    }

                    var triggered = ArmedFailures.Values.Where(a => !a.Data.triggered && now >= a.At.AddSeconds(a.Data.condition?.seconds ?? 0)).ToArray();
                    foreach (var a in triggered)
                        a.Data.triggered = true;
                    if (triggered.Length > 0)
                        PushArmedFailures();

                    var stamp = DatabaseStamp();
                    if (stamp != _databaseStamp)
                    {
                        _databaseStamp = stamp;
                        var info = DatabaseInfo();
                        PushAll(c => c.PushDatabaseBuilderAction(DatabaseBuilderAction.Building));
                        PushAll(c => c.PushNewMainDatabase(info));
                        PushAll(c => c.PushDatabaseBuilderAction(DatabaseBuilderAction.None));
                    }
                }
            }
        }

        /// <summary>A one-way push; a session whose channel fails is dropped.</summary>
        private void Send(Action<ISDKCallback> push)
        {
            try
            {
                push(_callback);
            }
            catch (Exception e)
            {
                Console.Error.WriteLine("push failed, session dropped: " + e.Message);
                Sessions.Remove(this);
            }
        }

        private static void PushAll(Action<ISDKCallback> push)
        {
            foreach (var session in Sessions.ToArray())
                session.Send(push);
        }

        /// <summary>Sets a DataRef; writes to dcdu.downlink and activesky.enabled are also pushed as such.</summary>
        private static void Set(string name, object value)
        {
            Values[name] = value;
            if (name == "dcdu.downlink")
                PushAll(c => c.PushDownlink((string)value));
            if (name == "activesky.enabled")
                PushAll(c => c.PushActiveSkyIfEnabled((bool)value));
        }

        private static T Get<T>(string name)
        {
            return Values.TryGetValue(name, out var value) && value is T t ? t : default(T);
        }

        #endregion

        #region session and DataRefs

        public bool Subscribe(uint version)
        {
            // A client whose contract sends no version (0), such as TelreVex's own, is not checked.
            if (version != 0 && version != Version)
                return false;
            var channel = OperationContext.Current.Channel;
            lock (Gate)
            {
                _callback = OperationContext.Current.GetCallbackChannel<ISDKCallback>();
                Sessions.Add(this);
                Send(c => c.pushAllFailures(Failures.ToArray()));
                Send(c => c.PushArmedFailures(ArmedFailures.Values.Select(a => a.Data).ToArray()));
            }
            channel.Closed += (s, e) => { lock (Gate) Sessions.Remove(this); };
            channel.Faulted += (s, e) => { lock (Gate) Sessions.Remove(this); };
            return true;
        }

        public bool RegisterDataRef(string name, int channel, int interval)
        {
            lock (Gate)
            {
                if (!Values.ContainsKey(name))
                    return false;
                _registrations[channel] = new Registration { Name = name, Interval = interval, Sent = Unsent };
                return true;
            }
        }

        public object ReadDataRef(string name)
        {
            lock (Gate) return Values.TryGetValue(name, out var value) ? value : null;
        }

        public bool WriteDataRef(int channel, object value)
        {
            lock (Gate)
            {
                if (!_registrations.TryGetValue(channel, out var registration))
                    return false;
                Set(registration.Name, value);
                return true;
            }
        }

        public DataRefDescription[] getAllDescriptions()
        {
            lock (Gate) return Values.Select(v => new DataRefDescription { name = v.Key, dataType = v.Value?.GetType().Name }).ToArray();
        }

        #endregion

        #region simulator commands: control loading, priority, licence, TCAS, windshear, attitude

        private static void ControlLoading(ControlLoadingDeviceStateType state)
        {
            lock (Gate) Set("controlloading.state", state);
        }

        public void StartBrunnerControlLoadingService() => ControlLoading(ControlLoadingDeviceStateType.Started);
        public void StopBrunnerControlLoadingService() => ControlLoading(ControlLoadingDeviceStateType.Stopped);
        public void BrunnerControlLoadingConnectSimulation() => ControlLoading(ControlLoadingDeviceStateType.Connected);
        public void BrunnerControlLoadingDisconnectSimulation() => ControlLoading(ControlLoadingDeviceStateType.Started);
        public void BrunnerControlLoadingSendIntializedCommand() => ControlLoading(ControlLoadingDeviceStateType.Initialized);
        public void BrunnerControlLoadingSendFaultResetCommand() => ControlLoading(ControlLoadingDeviceStateType.Connected);
        public void BrunnerControlLoadingSendStopCommand() => ControlLoading(ControlLoadingDeviceStateType.Connected);

        public void setSDKPriorityMode(bool priority)
        {
            lock (Gate) Set("sdk.priorityMode", priority);
        }

        /// <summary>No licence can be had here.</summary>
        public LicensingInfo GetLicensingInfo() => new LicensingInfo { IsLicensed = false };

        /// <summary>
        /// Adds an intruder as AI traffic, distance (nm) and bearing (degrees true) from the
        /// aircraft.latitude/longitude DataRefs, verticalSeparation (ft) from aircraft.altitude.
        /// False when the aircraft position is not known.
        /// </summary>
        public bool createTCASConflict(int distance, int verticalSeparation, int bearing)
        {
            lock (Gate)
            {
                if (!Values.ContainsKey("aircraft.latitude") || !Values.ContainsKey("aircraft.longitude"))
                    return false;
                double lat = Convert.ToDouble(Values["aircraft.latitude"]), lon = Convert.ToDouble(Values["aircraft.longitude"]), b = bearing * Math.PI / 180;
                AddTraffic(new RepositionData
                {
                    Latitude = lat + distance * Math.Cos(b) / 60,
                    Longitude = lon + distance * Math.Sin(b) / (60 * Math.Cos(lat * Math.PI / 180)),
                    Altitude = Convert.ToDouble(Get<object>("aircraft.altitude") ?? 0.0) + verticalSeparation
                }, "TCAS intruder");
                return true;
            }
        }

        /// <summary>Arms a windshear; false while one is armed.</summary>
        public bool createWindshear(bool earlyDetection, int passingAltitude)
        {
            lock (Gate)
            {
                if (Get<bool>("windshear.armed"))
                    return false;
                Set("windshear.armed", true);
                Set("windshear.passingAltitude", passingAltitude);
                Set("windshear.earlyDetection", earlyDetection);
                return true;
            }
        }

        public bool windshearArmed()
        {
            lock (Gate) return Get<bool>("windshear.armed");
        }

        public void clearWindshear()
        {
            lock (Gate) Set("windshear.armed", false);
        }

        /// <summary>Sets aircraft.pitch/roll; false for a pitch beyond ±90° or a roll beyond ±180°.</summary>
        public bool setUnusualAttitude(float pitch, float roll)
        {
            if (Math.Abs(pitch) > 90 || Math.Abs(roll) > 180)
                return false;
            lock (Gate)
            {
                Set("aircraft.pitch", (double)pitch);
                Set("aircraft.roll", (double)roll);
            }
            return true;
        }

        #endregion

        #region failures

        private static void PushArmedFailures()
        {
            var data = ArmedFailures.Values.Select(a => a.Data).ToArray();
            PushAll(c => c.PushArmedFailures(data));
        }

        /// <summary>Arms the known failures among failureIds; they trigger condition.seconds later.</summary>
        public int createArmedFailure(string[] failureIds, FailureCondition condition)
        {
            lock (Gate)
            {
                var id = ++_nextArmedId;
                var ids = failureIds.Where(f => Failures.Any(k => k.id == f)).ToArray();
                ArmedFailures[id] = new Armed { Data = new ArmedFailureData { id = id, failures = ids, condition = condition }, At = DateTime.UtcNow };
                PushArmedFailures();
                return id;
            }
        }

        public void resetArmedFailure(int id)
        {
            lock (Gate)
            {
                if (ArmedFailures.Remove(id))
                    PushArmedFailures();
            }
        }

        #endregion

        #region weather

        private void PushWeather(string requestId, string station)
        {
            if (Weather.TryGetValue(station, out var observation))
                Send(c => c.pushWeather(requestId, observation));
        }

        /// <summary>Pushes the station's observation now and, when periodic, every update-rate seconds.</summary>
        public void subscribeWeather(string requestId, string station, bool periodic)
        {
            lock (Gate)
            {
                if (periodic)
                    _weatherSubscriptions[requestId] = new WeatherSubscription { Station = station, At = DateTime.UtcNow };
                PushWeather(requestId, station);
            }
        }

        public void unsubscribeWeather(string requestId)
        {
            lock (Gate) _weatherSubscriptions.Remove(requestId);
        }

        /// <summary>The observation becomes its station's weather.</summary>
        public void setWeather(Observation observation)
        {
            lock (Gate) Weather[observation.Station.Icao] = observation;
        }

        public void setWeatherTheme(string weatherTheme)
        {
            lock (Gate) Set("weather.theme", weatherTheme);
        }

        public void setWeatherDynamicUpdateRate(uint rate)
        {
            lock (Gate) _weatherUpdateRate = rate;
        }

        /// <summary>Sets atis.message; a METAR that parses also becomes the station's weather.</summary>
        public void SetATISMessage(string icao, string metar, string rwy, string approach)
        {
            lock (Gate)
            {
                Set("atis.message", string.Join(" ", icao, rwy, approach, metar));
                var observation = new Observation();
                if (observation.Parse(metar) == null)
                    Weather[icao] = observation;
            }
        }

        #endregion

        #region AI traffic

        private static void AddTraffic(RepositionData position, string title)
        {
            var traffic = Traffic[++_nextTrafficId] = new AiTrafficObject { Id = _nextTrafficId, Title = title, Position = position };
            PushAll(c => c.pushAiTrafficAdded(traffic));
        }

        public void createAiTraffic(RepositionData repositionData, string aircraftTitle)
        {
            lock (Gate) AddTraffic(repositionData, aircraftTitle);
        }

        public void removeAiTraffic(uint id)
        {
            lock (Gate)
            {
                if (Traffic.Remove(id))
                    PushAll(c => c.pushAiTrafficRemoved(id));
            }
        }

        public void removeAllCreatedAiTraffic()
        {
            lock (Gate)
            {
                foreach (var id in Traffic.Keys.ToArray())
                    removeAiTraffic(id);
            }
        }

        #endregion

        #region navigation database

        private static string DatabaseStamp()
        {
            var file = _databasePath == null ? null : new FileInfo(_databasePath);
            return file?.Exists == true ? file.LastWriteTimeUtc.Ticks + "/" + file.Length : null;
        }

        private static MainDatabaseInfo DatabaseInfo()
        {
            var file = _databasePath == null ? null : new FileInfo(_databasePath);
            if (file?.Exists != true)
                return new MainDatabaseInfo { Reason = ReasonOfDbUnavailability.NoDatabaseFilesPresent };
            if (file.Length == 0)
                return new MainDatabaseInfo { Filename = file.Name, Reason = ReasonOfDbUnavailability.InvalidFileSize, InvalidData = "0" };
            using (var sha = SHA256.Create())
            {
                var hash = BitConverter.ToString(sha.ComputeHash(File.ReadAllBytes(file.FullName))).Replace("-", "");
                return new MainDatabaseInfo { Available = true, Filename = file.Name, Timestamp = file.LastWriteTimeUtc, Hash = hash };
            }
        }

        public MainDatabaseInfo GetMainDatabaseInfo() => DatabaseInfo();

        public Stream DownloadMainDatabase()
        {
            var info = DatabaseInfo();
            if (!info.Available)
                throw new FaultException(ReasonOfUnavailabilityToString.Convert(info.Reason, info.InvalidData));
            return new MemoryStream(File.ReadAllBytes(_databasePath));
        }

        /// <summary>The database description (database.xml) of the current file.</summary>
        public Stream DownloadMainDatabaseXml()
        {
            var info = DatabaseInfo();
            var xml = new XElement("database",
                new XElement("available", info.Available), new XElement("filename", info.Filename),
                new XElement("timestamp", info.Timestamp.ToString("o")), new XElement("hash", info.Hash),
                new XElement("reason", info.Reason));
            var stream = new MemoryStream();
            xml.Save(stream);
            stream.Position = 0;
            return stream;
        }

        #endregion

        #region FMS and datalink

        /// <summary>The fms.* DataRefs, one "name=value" a line.</summary>
        public string storeFMS()
        {
            lock (Gate)
                return string.Join("\n", Values.Where(v => v.Key.StartsWith("fms.")).Select(v => v.Key + "=" + Convert.ToString(v.Value, CultureInfo.InvariantCulture)));
        }

        public void restoreFMS(string state)
        {
            lock (Gate)
            {
                foreach (var line in state.Split('\n').Where(l => l.StartsWith("fms.") && l.Contains("=")))
                    Set(line.Substring(0, line.IndexOf('=')), ParseValue(line.Substring(line.IndexOf('=') + 1)));
            }
        }

        /// <summary>The uplinked message shows on the DCDU as dcdu.uplink; writing dcdu.downlink sends a downlink.</summary>
        public void uplink(string messageData)
        {
            lock (Gate) Set("dcdu.uplink", messageData);
        }

        #endregion

        #region ActiveSky

        /// <summary>Pushes the mode to every client.</summary>
        public void SetActiveSkyWeatherMode(WeatherModeType weatherMode, DateTime? historicDate)
        {
            lock (Gate) PushAll(c => c.PushActiveSkyWeatherMode(weatherMode));
        }

        public string GetActiveSkyNewUniqueId() => Guid.NewGuid().ToString("N");

        public bool DoesActiveSkyIdExistAlready(string id)
        {
            lock (Gate) return Effects.Any(e => e.Id == id);
        }

        public bool IsActiveSkyAnyWeatherEffectSent()
        {
            lock (Gate) return Effects.Any(e => e.Sent);
        }

        public void AddActiveSkyWeatherEffect(WeatherEffect weatherEffect)
        {
            lock (Gate)
            {
                Effects.RemoveAll(e => e.Id == weatherEffect.Id);
                Effects.Add(weatherEffect);
            }
        }

        public List<WeatherEffect> GetActiveSkyActiveWeatherEffects()
        {
            lock (Gate) return Effects.ToList();
        }

        /// <summary>Marks the effect as sent to ActiveSky, adding it when it is new.</summary>
        public void SendActiveSkyWeatherEffect(WeatherEffect weatherEffect)
        {
            weatherEffect.Sent = true;
            AddActiveSkyWeatherEffect(weatherEffect);
        }

        public void RemoveActiveSkyWeatherEffect(WeatherEffect weatherEffect)
        {
            lock (Gate) Effects.RemoveAll(e => e.Id == weatherEffect.Id);
        }

        public bool IsActiveSkyEnabled()
        {
            lock (Gate) return Get<bool>("activesky.enabled");
        }

        public bool IsActiveSkyRunning()
        {
            lock (Gate) return Get<bool>("activesky.running");
        }

        #endregion
    }
}
