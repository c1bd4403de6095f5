/*
 * Keeps a duplex WCF channel to the Galberia model server open and passes its operations through
 * to callers. A background guard thread wakes every 500 ms, or sooner when work is signalled. It
 * rebuilds the channel whenever none exists or the current one is faulted, closing or closed. It
 * then drains two queues filled from other threads: armed-failure snapshots pushed by the server
 * and DataRef value updates. Locally registered DataRefs are kept in a table keyed by channel
 * number and are registered at the server again each time a channel opens. Most outgoing calls
 * check isConnected first and throw NotConnectedException; push methods either queue or store
 * their data for the guard thread or forward it to a public event.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.Threading;
using GalveVio.Weather;

namespace GalveVio
{
    /// <summary>
    /// TCP-Connection to the Galberia System
    /// </summary>
    [CallbackBehavior(UseSynchronizationContext = false, ConcurrencyMode = ConcurrencyMode.Reentrant)]
    public class GalbeRiaConnect : IDisposable, ISDKCallback
    {
        /// <summary>
        /// Protocol version sent in Subscribe; when the server answers false, the channel is
        /// aborted and VersionMismatchException is thrown.
        /// </summary>
        private const uint VERSION = 3;
        /// <summary>
        /// Runs guard for the lifetime of the object; as a background thread it does not keep the
        /// process alive, and it leaves its loop only after Dispose sets _disposed.
        /// </summary>
        private readonly Thread _guardThread;
        /// <summary>
        /// Local DataRefs by channel number; the dictionary is also the lock for every access,
        /// including registration, re-registration on open and applying value updates.
        /// </summary>
        private readonly Dictionary<int, DataRef> _dataRefs = new Dictionary<int, DataRef>();
        /// <summary>
        /// Armed failures keyed by the id the server assigned, filled both from pushed snapshots
        /// and from createArmedFailure; locked on itself for every access.
        /// </summary>
        private readonly Dictionary<int, ArmedFailure> _armedFailures = new Dictionary<int, ArmedFailure>();
        /// <summary>
        /// Snapshots from PushArmedFailures waiting for the guard thread; only the newest one is
        /// applied, because each is treated as the complete current set.
        /// </summary>
        private readonly Queue<ArmedFailureData[]> _newArmedFailuresQueue = new Queue<ArmedFailureData[]>();
        /// <summary>
        /// Replaced as a whole by pushAllFailures; starts empty, so getFailures and
        /// processNewArmedFailures work before the first push.
        /// </summary>
        private Failure[] _failures = new Failure[0];
        /// <summary>
        /// Wakes the guard thread early: UpdateDataRefValue and PushArmedFailures Set it, otherwise
        /// the guard's wait times out after 500 ms.
        /// </summary>
        private readonly AutoResetEvent _workLock = new AutoResetEvent(false);
        /// <summary>
        /// Serialises Connect and the guard's reconnect check, so only one of them builds a channel
        /// at a time and _connectUrl does not change during a connect.
        /// </summary>
        private readonly object _connectLock = new object();
        /// <summary>
        /// Batches of channel-to-value updates queued by UpdateDataRefValue and applied by the
        /// guard thread.
        /// </summary>
        private readonly Queue<Dictionary<int, object>> _dataRefUpdates = new Queue<Dictionary<int, object>>();
        /// <summary>
        /// Set by Dispose; ends the guard loop after its current pass and suppresses the push
        /// events that check it.
        /// </summary>
        private bool _disposed;
        /// <summary>
        /// Null until a Connect overload runs; while it is null the guard makes no connection
        /// attempt.
        /// </summary>
        private string _connectUrl;
        /// <summary>
        /// Current channel proxy; doConnect replaces it on every attempt and aborts the old one
        /// first.
        /// </summary>
        private ISDK _host;
        /// <summary>
        /// Next channel number handed out by Register; it only increases, so the numbers of
        /// unregistered DataRefs are not reused.
        /// </summary>
        private int _count;
        /// <summary>Returns true if the SDK has an open TCP-connection to the Galberia System
        /// </summary>
        public bool isConnected => (_host as ICommunicationObject)?.State == CommunicationState.Opened;

        /// <summary>Timespan to wait until a communication with the server timeouts. If not set, a default timespan will be used.</summary>
        public TimeSpan? sendTimeOut { get; set; }

        /// <summary>
        /// Raised after each successful open, once all known DataRefs have been registered again.
        /// </summary>
        public event connectionChangedDelegate onConnect;

        /// <summary>
        /// Raised when the current channel faults or closes.
        /// </summary>
        public event connectionChangedDelegate onDisconnect;

        /// <summary>
        /// Raised by the guard thread when a reconnect attempt fails for any reason other than a
        /// version mismatch.
        /// </summary>
        public event connectionChangedDelegate onFailedToConnect;

        /// <summary>
        /// Raised by the guard thread after it applied at least one queued batch of DataRef
        /// updates.
        /// </summary>
        public event connectionChangedDelegate onDataRefsUpdated;
        /// <summary>
        /// Raised by the guard thread with the VersionMismatchException when the server refuses
        /// VERSION.
        /// </summary>
        public event connectionStatusDelegate onFailedToConnectStatus;
        public event weatherReceivedDelegate onWeatherReceived;
        public event aiTrafficAddedDelegate onAiTrafficAdded;
        public event aiTrafficRemovedDelegate onAiTrafficRemoved;
        public event MainDatabaseBuiltDelegate OnMainDatabaseBuilt;
        public event OnDatabaseBuilderActionChangedDelegate OnDatabaseBuilderActionChanged;
        public event PushActiveSkyIfEnabledBuiltDelegate OnActiveSkyPushIfEnabled;
        public event PushActiveSkyWeatherModeDelegate OnActiveSkyPushWeatherMode;
        public event PushDownlinkDelegate OnDownlinkPush;

        /// <summary>
        /// Delegate for connection Events
        /// </summary>
        public delegate void connectionChangedDelegate();
        public delegate void connectionStatusDelegate(Exception ex);
        public delegate void weatherReceivedDelegate(string requestId, Observation observation);
        public delegate void aiTrafficAddedDelegate(AiTrafficObject aiTrfTrafficObject);
        public delegate void aiTrafficRemovedDelegate(uint id);
        public delegate void PushNewWeatherDelegate();
        public delegate void MainDatabaseBuiltDelegate(MainDatabaseInfo dbInfo);
        public delegate void OnDatabaseBuilderActionChangedDelegate(DatabaseBuilderAction databaseBuilderAction);
        public delegate void PushActiveSkyIfEnabledBuiltDelegate(bool isActive);
        public delegate void PushActiveSkyWeatherModeDelegate(WeatherModeType weatherMode);
        public delegate void PushDownlinkDelegate(string messageData);

        /// <summary>
        /// Create a GalbeRiaConnection
        /// </summary>
        public GalbeRiaConnect()
        {
            //each GalbeRiaConnect has its own guard thread that tries to keep the connection up
            _guardThread = new Thread(guard)
            {
                IsBackground = true,
                Name = "GalberiaConnect guard",
            };
            // The guard starts watching at construction, but no attempt is made until a Connect
            // overload stores a URL.
            _guardThread.Start();
        }

        /// <summary>
        /// Connect synchronously the GalbeRia
        /// </summary>
        public void Connect()
        {
            // Loopback address; the default argument makes this a synchronous connect.
            Connect("127.0.0.1");
        }

        /// <summary>
        /// Connect to ProSims
        /// </summary>
        /// <param name="host">
        /// hostname or IP adress of galberia model server.
        /// </param>
        /// <param name="synchronous">true to connect synchronously. Pin with wait until the connection is established. 
        ///    The method throws then respective exceptions if connection is not possible. Connection status is than directly available with isConnected
        ///    false: a new connection is initiated. The connection status is than notified with the events onConnect, onDisconnect, onFailedToConnect
        /// </param>
        public void Connect(string host, bool synchronous = true)
        {
            // Held for the whole synchronous connect, so the guard thread waits instead of
            // building a second channel at the same time.
            lock (_connectLock)
            {
                _connectUrl = "net.tcp://" + host + ":8082/SDK";
                // When asynchronous, only the URL is stored and the guard makes the attempt on its
                // next pass, within about 500 ms.
                if (synchronous)
                {
                    try
                    {
                        doConnect();
                    }
                    catch (VersionMismatchException)
                    {
                        // Passed on unchanged, so callers can tell a refused version from a server
                        // that cannot be reached.
                        throw;
                    }
                    catch (Exception e)
                    {
                        // Any other failure, such as no server listening, becomes a
                        // NotConnectedException that is given the original exception.
                        throw new NotConnectedException(e);
                    }
                }
            }
        }
        /// <summary>
        /// each IsBackground thread with this method as the thread function tries to
        /// keep a connection openned - reconnects or initiates connect.
        /// </summary>
        private void guard()
        {
            // The loop checks _disposed only at the top, so after Dispose one more pass of up to
            // 500 ms may run before the thread ends.
            while (!_disposed)
            {
                lock (_connectLock)
                {
                    var commObject = _host as ICommunicationObject;
                    // Reconnect only once a URL is stored and when there is no channel yet or it
                    // is faulted, closing or closed; a channel in any other state is left alone.
                    if (_connectUrl != null && (_host == null || commObject.State == CommunicationState.Faulted || commObject.State == CommunicationState.Closed || commObject.State == CommunicationState.Closing))
                    {
                        try
                        {
                            doConnect();
                        }
                        catch (VersionMismatchException ex)
                        {
                            // The aborted channel ends up closed, so the guard tries again on each
                            // later pass and reports the mismatch each time.
                            onFailedToConnectStatus?.Invoke(ex);
                        }
                        catch (Exception)
                        {
                            onFailedToConnect?.Invoke();
                        }
                    }
                }
                // Waits up to 500 ms and returns early when _workLock is Set; both queues are then
                // drained on every pass, whether connected or not.
                _workLock.WaitOne(500);
                processNewArmedFailures();
                processDataRefUpdates();

            }
        }

        /// <summary>
        /// Check the connection state and trigger a reconnect attempt 
        /// </summary>
        /// <exception cref="VersionMismatchException">VersionMismatchException</exception>
        private void doConnect()
        {
            // No transport security; the settings below raise the message, buffer and array limits
            // to 734003200 bytes or Int32.MaxValue and remove the time limit on receive, close and
            // send.
            var binding = new NetTcpBinding(SecurityMode.None);
            binding.MaxBufferPoolSize = 734003200;
            binding.MaxReceivedMessageSize = 734003200;
            binding.ReaderQuotas.MaxArrayLength = Int32.MaxValue;
            binding.ReaderQuotas.MaxBytesPerRead = Int32.MaxValue;
            binding.ReceiveTimeout = TimeSpan.MaxValue;
            binding.CloseTimeout = TimeSpan.MaxValue;
            binding.SendTimeout = TimeSpan.MaxValue;
            // A caller-set sendTimeOut overrides the unlimited send timeout; otherwise the
            // unlimited value is written back, so later reads and reconnects see
            // TimeSpan.MaxValue.
            if (sendTimeOut != null)
            {
                binding.SendTimeout = (TimeSpan)sendTimeOut;
            }
            else
            {
                sendTimeOut = binding.SendTimeout;
            }

            // The handlers are detached before Abort, so closing the old channel does not raise
            // onDisconnect.
            var oldHost = _host as ICommunicationObject;
            if (oldHost != null)
            {
                oldHost.Opened -= CommObject_Opened;
                oldHost.Faulted -= faulted;
                oldHost.Closed -= faulted;
                try { oldHost.Abort(); } catch { }
            }

            // Each attempt builds a new factory with an InstanceContext on this object, so server
            // callbacks reach this instance's callback methods.
            _host = new DuplexChannelFactory<ISDK>(new InstanceContext(this), binding, new EndpointAddress(_connectUrl)).CreateChannel();
            // Subscribe is the first call on the new proxy and so also opens the channel; a
            // communication failure here propagates to Connect or to the guard.
            if (!_host.Subscribe(VERSION))
            {
                // Aborted so the refused channel is not left open and the guard tries again.
                ((ICommunicationObject)_host).Abort();
                throw new VersionMismatchException(VERSION);
            }

            var commObject = _host as ICommunicationObject;
            commObject.Faulted += faulted;
            // When the server goes away, the .NET (Core) client closes the channel instead of
            // faulting it; both end the connection.
            commObject.Closed += faulted;
            // Subscribe normally leaves the channel Opened, so the open handling runs here
            // directly; the Opened handler covers a channel that is still opening.
            if (commObject.State == CommunicationState.Opened)
            {
                OnConnectionOpened();
            }
            else commObject.Opened += CommObject_Opened;
        }

        private void CommObject_Opened(object sender, EventArgs e)
        {
            OnConnectionOpened();
        }

        /// <summary>
        /// Registers every known DataRef at the server again under the _dataRefs lock before
        /// raising onConnect, so DataRefs added while disconnected take effect on each open.
        /// </summary>
        private void OnConnectionOpened()
        {
            lock (_dataRefs)
            {
                foreach (var dataRef in _dataRefs.Values)
                {
                    registerAtHost(dataRef);
                }
            }
            onConnect?.Invoke();
        }

        /// <summary>
        /// Shared by the Faulted and Closed events; it only raises onDisconnect, and the guard
        /// thread does the reconnecting.
        /// </summary>
        private void faulted(object sender, EventArgs eventArgs)
        {
            onDisconnect?.Invoke();
        }

        /// <summary>
        /// IDisposable - dispose method
        /// </summary>
        public void Dispose()
        {
            // Only stops the guard loop and gates some push events; the channel itself is not
            // touched.
            _disposed = true;
        }
        internal bool Register(DataRef dataRef)
        {
            lock (_dataRefs)
            {
                // Numbers come from _count under the same lock as the table, so each DataRef gets
                // a distinct one, for example 0, 1, 2 in registration order.
                dataRef.channel = _count++;
                _dataRefs[dataRef.channel] = dataRef;
            }
            // When disconnected, this returns false without contacting the server; the DataRef
            // stays in the table and is registered on the next open.
            return isConnected && registerAtHost(dataRef);
        }

        /// <summary>
        /// Marks the DataRef Valid first, then OK or Invalid from the server's answer; if the call
        /// throws, the state stays Valid and the method returns false.
        /// </summary>
        private bool registerAtHost(DataRef dataRef)
        {
            try
            {
                dataRef.DataRefState = DataRefStateEnum.Valid;
                dataRef.DataRefState = _host.RegisterDataRef(dataRef.name, dataRef.channel, dataRef.interval) ? DataRefStateEnum.OK : DataRefStateEnum.Invalid;
            }
            catch
            { }
            // True only when the host accepted the DataRef.
            return dataRef.DataRefState == DataRefStateEnum.OK;
        }

        internal void unRegister(DataRef dataRef)
        {
            lock (_dataRefs)
            {
                // Only the local entry is removed; no call is made to the server.
                _dataRefs.Remove(dataRef.channel);
            }
        }

        public object ReadDataRef(string name)
        {
            if (!isConnected)
            {
                throw new NotConnectedException();
            }

            // A server error and a null answer both end in DataRefNotFoundException.
            object result = null;           
            try
            {
                result = _host.ReadDataRef(name);
            }
            catch
            { }

            if (result == null)
            {
                throw new DataRefNotFoundException();
            }
            return result;
        }

        /// <summary>
        /// Safe to call from any thread in the sense that it only queues: the woken guard thread
        /// applies the batch and then raises onDataRefsUpdated.
        /// </summary>
        public void UpdateDataRefValue(Dictionary<int, object> updates)
        {
            lock (_dataRefUpdates)
            {
                _dataRefUpdates.Enqueue(updates);
            }
            _workLock.Set();
        }

        private void processDataRefUpdates()
        {
            Dictionary<int, object>[] updates;
            lock (_dataRefUpdates)
            {
                // Copy and clear under a single lock, so a batch queued during processing waits
                // for the next pass instead of being lost.
                updates = _dataRefUpdates.ToArray();
                _dataRefUpdates.Clear();
            }
            // An empty queue raises no event; a queued empty batch still counts and does raise it.
            if (!updates.Any()) return;
            lock (_dataRefs)
            {
                // Batches are applied in queue order, so when a channel is updated twice the later
                // value is applied last.
                foreach (var update in updates)
                {
                    foreach (var kvp in update)
                    {
                        // A channel that is not in _dataRefs, for example one already
                        // unregistered, is skipped.
                        if (_dataRefs.TryGetValue(kvp.Key, out var dataRef)) dataRef.updateFromSystem(kvp.Value);
                    }
                }
            }
            // Raised after the _dataRefs lock is released.
            onDataRefsUpdated?.Invoke();
        }
        /// <summary>
        /// Any exception from the call is swallowed, and the method then returns false.
        /// </summary>
        internal bool writeDataRef(int channel, object value)
        {
            try
            {
                return _host.WriteDataRef(channel, value);
            }
            catch
            {
            }
            return false;
        }

        /// <summary>
        /// When disconnected, the NotConnectedException has no inner exception; when the server
        /// call fails, the exception carries that error.
        /// </summary>
        public IEnumerable<DataRefDescription> getDataRefDescriptions()
        {
            IEnumerable<DataRefDescription> result;
            if (isConnected)
            {
                try
                {
                    result = _host.getAllDescriptions();
                }
                catch (Exception e)
                {
                    throw new NotConnectedException(e);
                }
            }
            else
            {
                throw new NotConnectedException();
            }
            return result;
        }

        /// <summary>
        /// The BrunnerControlLoading calls below do no connection check; any exception from the
        /// proxy reaches the caller.
        /// </summary>
        public void StartBrunnerControlLoadingService()
        {
            _host.StartBrunnerControlLoadingService();
        }

        public void StopBrunnerControlLoadingService()
        {
            _host.StopBrunnerControlLoadingService();
        }

        public void BrunnerControlLoadingConnectSimulation()
        {
            _host.BrunnerControlLoadingConnectSimulation();
        }

        public void BrunnerControlLoadingDisconnectSimulation()
        {
            _host.BrunnerControlLoadingDisconnectSimulation();
        }

        public void BrunnerControlLoadingSendIntializedCommand()
        {
            _host.BrunnerControlLoadingSendIntializedCommand();
        }

        public void BrunnerControlLoadingSendFaultResetCommand()
        {
            _host.BrunnerControlLoadingSendFaultResetCommand();
        }

        public void BrunnerControlLoadingSendStopCommand()
        {
            _host.BrunnerControlLoadingSendStopCommand();
        }

        /// <summary>
        /// Returns the stored array itself after pointing each Failure back to this connection; the
        /// array is empty until the first pushAllFailures.
        /// </summary>
        public IEnumerable<Failure> getFailures()
        {
            if (isConnected)
            {
                foreach (var failure in _failures)
                {
                    failure.host = this;
                }
                return _failures;
            }
            throw new NotConnectedException();
        }

        public void setSDKPriorityMode(bool priority)
        {
            // Throws when disconnected, but an error from the server call itself is swallowed.
            if (!isConnected) throw new NotConnectedException();
            try
            {
                _host.setSDKPriorityMode(priority);
            }
            catch
            { }
        }

        /// <summary>
        /// Returns a copy taken under the lock and works without a connection, showing the last
        /// applied state.
        /// </summary>
        public IEnumerable<ArmedFailure> getArmedFailures()
        {
            lock (_armedFailures)
            {
                return _armedFailures.Values.ToArray();
            }
        }

        public LicensingInfo getLicensingInfo()
        {
            if (!isConnected) throw new NotConnectedException();
            // Up to five attempts with a 2000 ms pause after each failure, so a call that keeps
            // failing waits about 10 s and then returns null.
            for (var i = 0; i < 5; i++)
            {
                LicensingInfo info;
                try
                {
                    info = _host.GetLicensingInfo();
                }
                catch
                {
                    System.Threading.Thread.Sleep(2000);
                    continue;
                }
                return info;
            }
            return null;
        }

        private void processNewArmedFailures()
        {
            lock (_newArmedFailuresQueue)
            {
                // Early exit for the case where nothing was pushed since the last pass.
                if (!_newArmedFailuresQueue.Any()) return;
            }

            ArmedFailureData[] data;
            lock (_newArmedFailuresQueue)
            {
                // Only the newest snapshot is used and older ones are dropped, because the code
                // below treats each snapshot as the full set of armed failures.
                data = _newArmedFailuresQueue.Last();
                _newArmedFailuresQueue.Clear();
            }
            // For example, with armed ids 1 and 2 and a snapshot holding 2 and 3, id 3 is created
            // and started, id 2 gets the new triggered flag and failure list, and id 1 is removed.
            var newKeys = data.Select(d => d.id).ToArray();
            var toStart = new List<ArmedFailure>();
            var toRemove = new List<ArmedFailure>();
            foreach (var d in data)
            {
                lock (_armedFailures)
                {
                    // Resolves the snapshot's failure ids against the last full failure list; ids
                    // missing from that list are left out.
                    var failures = _failures.Where(f => d.failures.Contains(f.id)).ToArray();
                    if (!_armedFailures.ContainsKey(d.id))
                    {
                        // A new entry takes the triggered flag as its active state and is notified
                        // once the loops finish.
                        var armedFailure = _armedFailures[d.id] = new ArmedFailure(d.id, this, d.condition, d.triggered) { failures = failures };
                        toStart.Add(armedFailure);
                    }
                    else
                    {
                        _armedFailures[d.id].isActive = d.triggered;
                        _armedFailures[d.id].failures = failures;
                    }
                }
            }
            lock (_armedFailures)
            {
                // ToArray takes a copy of the keys, so entries can be removed while iterating.
                foreach (var k in _armedFailures.Keys.Where(k => !newKeys.Contains(k)).ToArray())
                {
                    toRemove.Add(_armedFailures[k]);
                    _armedFailures.Remove(k);
                }
            }
            // notify and doRemove run only after all locks are released.
            foreach (var armedFailure in toStart)
            {
                armedFailure.notify();
            }
            foreach (var armedFailure in toRemove)
            {
                armedFailure.doRemove();
            }
        }


        #region implementation of ISDKCallback

        /// <summary>
        /// Runs on a WCF callback thread; it only queues the snapshot and wakes the guard thread,
        /// so the processing happens off the callback.
        /// </summary>
        public void PushArmedFailures(ArmedFailureData[] data)
        {
            lock (_newArmedFailuresQueue)
            {
                _newArmedFailuresQueue.Enqueue(data);
            }
            _workLock.Set();
        }

        /// <summary>
        /// Each failure gets its back-reference before the array is published, so the new array is
        /// complete when _failures switches to it.
        /// </summary>
        public void pushAllFailures(Failure[] failures)
        {
            foreach (var failure in failures)
            {
                failure.host = this;
            }
            _failures = failures;
        }

        #endregion

        #region Failure Management

        /// <summary>Create an armed failure.
        /// Note, the created instance of ArmedFailure will first appear after the respective event is notified
        /// from the Galberia System. To know about an creation of an ArmedFailure always check c.getArmedFailures() or use the
        /// corresponding onCreateFailure event of the ArmedFailure instance.
        /// </summary>
        /// <param name="condition">trigger condition of the created failure</param>
        /// <param name="failures">list of failures which are bound to the create failure</param>
        /// <returns>the newly created failure</returns>
        internal ArmedFailure createArmedFailure(FailureCondition condition, Failure[] failures)
        {
            if (!isConnected) throw new NotConnectedException();

            // setSeconds is called on the condition before it is sent; a null condition skips this
            // step and is sent as null.
            condition?.setSeconds();

            // The server assigns the id, and its matching PushArmedFailures may be processed by
            // the guard thread before or after the lock below.
            var id = _host.createArmedFailure(failures.Select(f => f.id).ToArray(), condition);
            ArmedFailure result = null;
            ArmedFailure af;
            //lock in scope of lock (_armedFailures) because notifications go to host from the galberia-system. 
            //whe preventing a race here, we may prevent a deadlock on the examples host side
            lock (_armedFailures)
            {
                // If the guard already created this id from a push, that instance is kept and not
                // notified again; otherwise a new inactive one is stored with the given failures
                // and notified.
                if (!_armedFailures.ContainsKey(id))
                {
                    _armedFailures[id] = af = new ArmedFailure(id, this, condition, false);
                    result = af;
                    _armedFailures[id].failures = failures;
                }
                result?.notify();
                af = _armedFailures[id];
            }
            // In both cases the instance held in _armedFailures is returned.
            return af;
        }

        internal void resetArmedFailure(ArmedFailure armedFailure)
        {
            if (!isConnected) throw new NotConnectedException();
            _host.resetArmedFailure(armedFailure.id);
        }

        #endregion

        #region SDK Init

        public bool createTCASConflict(int distance, int verticalSeparation, int bearing)
        {
            if (!isConnected) throw new NotConnectedException();

            return _host.createTCASConflict(distance, verticalSeparation, bearing);
        }

        public bool createWindshear(bool earlyDetection, int passingAltitude)
        {
            if (!isConnected) throw new NotConnectedException();

            return _host.createWindshear(earlyDetection, passingAltitude);
        }

        /// <summary>
        /// This and the weather calls below do no connection check; proxy exceptions go to the
        /// caller.
        /// </summary>
        public bool windshearArmed()
        {
            return _host.windshearArmed();
        }

        public void clearWindshear()
        {
            _host.clearWindshear();
        }

        public void subscribeWeather(string requestId, string station, bool periodic)
        {
            _host.subscribeWeather(requestId, station, periodic);
        }

        public void unsubscribeWeather(string requestId)
        {
            _host.unsubscribeWeather(requestId);
        }

        public void setWeather(Observation observation)
        {
            _host.setWeather(observation);
        }

        public void setWeatherTheme(string weatherTheme)
        {
            _host.setWeatherTheme(weatherTheme);
        }

        public void setWeatherDynamicUpdateRate(uint rate)
        {
            _host.setWeatherDynamicUpdateRate(rate);
        }

        #endregion

        #region SDK Update

        /// <summary>
        /// Server push forwarded to onWeatherReceived without any connection or dispose check.
        /// </summary>
        public void pushWeather(string requestId, Observation observation)
        {
            onWeatherReceived?.Invoke(requestId, observation);
        }

        #endregion

        #region AI traffic
        /// <summary>
        /// The AI traffic calls do no connection check; aircraftTitle may be left null.
        /// </summary>
        public void createAiTraffic(RepositionData repositionData, string aircraftTitle = null)
        {
            _host.createAiTraffic(repositionData, aircraftTitle);
        }

        public void removeAiTraffic(uint id)
        {
            _host.removeAiTraffic(id);
        }

        public void removeAllCreatedAiTraffic()
        {
            _host.removeAllCreatedAiTraffic();
        }

        #endregion

        public void pushAiTrafficAdded(AiTrafficObject aiTrafficObject)
        {
            onAiTrafficAdded?.Invoke(aiTrafficObject);
        }

        public void pushAiTrafficRemoved(uint id)
        {
            onAiTrafficRemoved?.Invoke(id);
        }

        public bool setUnusualAttitude(float pitch, float roll)
        {
            if (!isConnected)
            {
                throw new NotConnectedException();
            }

            return _host.setUnusualAttitude(pitch, roll);
        }

        public MainDatabaseInfo GetMainDatabaseInfo()
        {
            if (!isConnected)
            {
                throw new NotConnectedException();
            }
            return _host.GetMainDatabaseInfo();
        }

        /// <summary>
        /// Unlike the other gated push handlers, this one checks only _disposed and not
        /// isConnected.
        /// </summary>
        public void PushNewMainDatabase(MainDatabaseInfo dbInfo)
        {
            if (!_disposed)
            {
                OnMainDatabaseBuilt?.Invoke(dbInfo);
            }
        }

        /// <summary>
        /// Dropped once disposed or while the channel is not Opened.
        /// </summary>
        public void PushActiveSkyIfEnabled(bool isActive)
        {
            if (!_disposed && isConnected)
            {
                OnActiveSkyPushIfEnabled?.Invoke(isActive);
            }
        }

        public void PushActiveSkyWeatherMode(WeatherModeType weatherMode)
        {
            if (!_disposed && isConnected)
            {
                OnActiveSkyPushWeatherMode?.Invoke(weatherMode);
            }
        }

        public System.IO.Stream DownloadMainDatabase()
        {
            if (!isConnected)
            {
                throw new NotConnectedException();
            }
            return _host.DownloadMainDatabase();
        }

        public System.IO.Stream DownloadMainDatabaseXml()
        {
            if (!isConnected)
            {
                throw new NotConnectedException();
            }
            return _host.DownloadMainDatabaseXml();
        }

        /// <summary>
        /// Capture the FMS state
        /// </summary>
        /// <returns>string with the FMS state</returns>
        public string storeFMS()
        {
            if (!isConnected)
            {
                throw new NotConnectedException();
            }
            return _host.storeFMS();
        }

        /// <summary>
        /// Restore the FMS state
        /// </summary>
        /// <param name="state">string with the FMS state</param>        
        public void restoreFMS(string state)
        {
            if (!isConnected)
            {
                throw new NotConnectedException();
            }
            _host.restoreFMS(state);
        }

        /// <summary>
        /// DCDU uplink. 
        /// </summary>
        /// <param name="messageData">seperated by ;</param>
        public void uplink(string messageData)
        {
            if (!isConnected)
            {
                throw new NotConnectedException();
            }

            _host.uplink(messageData);
        }

        public void PushDownlink(string messagedata)
        {
            if (!_disposed && isConnected)
            {
                OnDownlinkPush?.Invoke(messagedata);
            }
        }

        #region ATIS

        public void SetATISMessage(string icao, string metar, string rwy, string approach)
        {
            if (!isConnected)
            {
                throw new NotConnectedException();
            }

            _host.SetATISMessage(icao, metar, rwy, approach);
        }

        #endregion
        #region ActiveSky

        /// <summary>
        /// Set active sky weather mode
        /// </summary>
        /// <param name="weatherMode">as configured weaher mode in the simualtor config GUI settings </param>
        public void SetActiveSkyWeatherMode(WeatherModeType weatherMode, DateTime? historicDate = null)
        {
            if (!isConnected)
            {
                throw new NotConnectedException();
            }
            // historicDate is optional and is passed on as null when omitted.
            _host.SetActiveSkyWeatherMode(weatherMode, historicDate);
        }

        public string GetActiveSkyNewUniqueId()
        {
            if (!isConnected)
            {
                throw new NotConnectedException();
            }

            return _host.GetActiveSkyNewUniqueId();
        }

        public bool DoesActiveSkyIdExistAlready(string id)
        {
            if (!isConnected)
            {
                throw new NotConnectedException();
            }
            return _host.DoesActiveSkyIdExistAlready(id);
        }

        public bool IsActiveSkyAnyWeatherEffectSent()
        {
            if (!isConnected)
            {
                throw new NotConnectedException();
            }
            return _host.IsActiveSkyAnyWeatherEffectSent();
        }

        public void AddActiveSkyWeatherEffect(WeatherEffect weatherEffect)
        {
            if (!isConnected)
            {
                throw new NotConnectedException();
            }
            _host.AddActiveSkyWeatherEffect(weatherEffect);
        }

        public List<WeatherEffect> GetActiveSkyActiveWeatherEffects()
        {
            if (!isConnected)
            {
                throw new NotConnectedException();
            }
            return _host.GetActiveSkyActiveWeatherEffects();
        }

        public void SendActiveSkyWeatherEffect(WeatherEffect weatherEffect)
        {
            if (!isConnected)
            {
                throw new NotConnectedException();
            }
            _host.SendActiveSkyWeatherEffect(weatherEffect);
        }

        public void RemoveActiveSkyWeatherEffect(WeatherEffect weatherEffect)
        {
            if (!isConnected)
            {
                throw new NotConnectedException();
            }
            _host.RemoveActiveSkyWeatherEffect(weatherEffect);
        }

        public bool IsActiveSkyEnabled()
        {
            if (!isConnected)
            {
                throw new NotConnectedException();
            }
            return _host.IsActiveSkyEnabled();
        }

        public bool IsActiveSkyRunning()
        {
            if (!isConnected)
            {
                throw new NotConnectedException();
            }
            return _host.IsActiveSkyRunning();
        }

        #endregion
        #region Database Builder

        /// <summary>
        /// Dropped once disposed or while not connected, like PushActiveSkyIfEnabled and
        /// PushDownlink.
        /// </summary>
        public void PushDatabaseBuilderAction(DatabaseBuilderAction databaseBuilderCurrentAction)
        {
            if (!_disposed && isConnected)
            {
                OnDatabaseBuilderActionChanged?.Invoke(databaseBuilderCurrentAction);
            }
        }

        #endregion
    }
}
