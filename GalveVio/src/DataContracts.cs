using System;
using System.Runtime.Serialization;

namespace GalveVio
{
    /// <summary>A failure the GalbeRia system can simulate, as listed by pushAllFailures.</summary>
    [DataContract]
    public class Failure
    {
        [DataMember] public string id { get; set; }
        [DataMember] public string name { get; set; }
        /// <summary>The connection that listed this failure; set by the client, not sent.</summary>
        internal GalbeRiaConnect host;

        /// <summary>Arms this failure in the GalbeRia system with the condition.</summary>
        public ArmedFailure arm(FailureCondition condition)
        {
            return host.createArmedFailure(condition, new[] { this });
        }
    }

    /// <summary>When an armed failure triggers.</summary>
    [DataContract]
    public class FailureCondition
    {
        /// <summary>Time from arming until the failures trigger.</summary>
        public TimeSpan delay { get; set; }
        /// <summary>The delay in whole seconds, as sent to the server.</summary>
        [DataMember] public int seconds { get; set; }

        internal void setSeconds()
        {
            seconds = (int)delay.TotalSeconds;
        }
    }

    /// <summary>An armed failure as pushed by the server.</summary>
    [DataContract]
    public class ArmedFailureData
    {
        [DataMember] public int id { get; set; }
        [DataMember] public string[] failures { get; set; }
        [DataMember] public FailureCondition condition { get; set; }
        [DataMember] public bool triggered { get; set; }
    }

    [DataContract]
    public class DataRefDescription
    {
        [DataMember] public string name { get; set; }
        /// <summary>Name of the .NET type of the value, such as "Double".</summary>
        [DataMember] public string dataType { get; set; }
    }

    [DataContract]
    public class LicensingInfo
    {
        [DataMember] public bool IsLicensed { get; set; }
        [DataMember] public string Licensee { get; set; }
    }

    [DataContract]
    public class AiTrafficObject
    {
        [DataMember] public uint Id { get; set; }
        [DataMember] public string Title { get; set; }
        [DataMember] public RepositionData Position { get; set; }
    }

    /// <summary>State of the navigation database the GalbeRia system built from the scenery.</summary>
    [DataContract]
    public class MainDatabaseInfo
    {
        [DataMember] public bool Available { get; set; }
        [DataMember] public string Filename { get; set; }
        [DataMember] public DateTime Timestamp { get; set; }
        [DataMember] public string Hash { get; set; }
        [DataMember] public ReasonOfDbUnavailability Reason { get; set; }
        /// <summary>The value found invalid, for ReasonOfUnavailabilityToString.</summary>
        [DataMember] public string InvalidData { get; set; }
    }

    // DataRef value types listed in SdkKnownTypesProvider; no member of them is used here.
    [DataContract] public class FlightData { }
    [DataContract] public class CameraPov { }
    [DataContract] public class ViewCommand { }
    [DataContract] public class LatLng { }
}
