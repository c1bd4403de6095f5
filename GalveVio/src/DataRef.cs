using System;

namespace GalveVio
{
    public enum DataRefStateEnum
    {
        /// <summary>Known to the client; registration with the server is pending or failed to reach it.</summary>
        Valid,
        /// <summary>Registered with the server.</summary>
        OK,
        /// <summary>The server does not know the name.</summary>
        Invalid
    }

    /// <summary>
    /// A named value of the GalbeRia system. Creating it registers it with the connection (again
    /// after each reconnect); the server then pushes its value at most every interval ms.
    /// </summary>
    public class DataRef : IDisposable
    {
        private readonly GalbeRiaConnect _connect;
        private object _value;

        internal int channel;
        public string name { get; }
        public int interval { get; }
        public DataRefStateEnum DataRefState { get; internal set; }

        public DataRef(string name, int interval, GalbeRiaConnect connect)
        {
            this.name = name;
            this.interval = interval;
            _connect = connect;
            _connect.Register(this);
        }

        /// <summary>
        /// The value last pushed by the server; setting it writes it to the server, which pushes
        /// it back once applied.
        /// </summary>
        public object value
        {
            get => _value;
            set => _connect.writeDataRef(channel, value);
        }

        internal void updateFromSystem(object value)
        {
            _value = value;
        }

        public void Dispose()
        {
            _connect.unRegister(this);
        }
    }

    /// <summary>
    /// A failure condition armed in the GalbeRia system together with the failures it triggers.
    /// </summary>
    public class ArmedFailure
    {
        private readonly GalbeRiaConnect _host;

        /// <summary>Raised when an armed failure becomes known to the client, by creation here or by a push.</summary>
        public static event Action<ArmedFailure> onCreateFailure;
        /// <summary>Raised when the server no longer lists this armed failure.</summary>
        public event Action<ArmedFailure> onRemoveFailure;

        public int id { get; }
        public FailureCondition condition { get; }
        public bool isActive { get; internal set; }
        public Failure[] failures { get; internal set; }

        internal ArmedFailure(int id, GalbeRiaConnect host, FailureCondition condition, bool isActive)
        {
            this.id = id;
            _host = host;
            this.condition = condition;
            this.isActive = isActive;
        }

        /// <summary>Removes this armed failure in the GalbeRia system.</summary>
        public void reset()
        {
            _host.resetArmedFailure(this);
        }

        internal void notify()
        {
            onCreateFailure?.Invoke(this);
        }

        internal void doRemove()
        {
            onRemoveFailure?.Invoke(this);
        }
    }
}
