/*
 * Data contracts that carry aircraft position and attitude to the server: a full reposition, a
 * variant that adds flight path angle and true heading, and a reduced latitude, longitude and
 * true-heading form.
 */
using System.Runtime.Serialization;

namespace GalveVio
{
    [DataContract]
    public class RepositionData
    {
        [DataMember]
        public double Latitude { get; set; }
        [DataMember]
        public double Longitude { get; set; }
        [DataMember]
        public double Altitude { get; set; }
        [DataMember]
        public double HeadingMagnetic { get; set; }
        [DataMember]
        public double Pitch { get; set; }
        [DataMember]
        public double Bank { get; set; }
        [DataMember]
        public double Ias { get; set; }
        [DataMember]
        public bool OnGround { get; set; }
    }

    [DataContract]
    public class RepositionLatLonHeadingData
    {
        public RepositionLatLonHeadingData() { }

        /// <summary>
        /// Convenience constructor; the parameterless one above keeps the type creatable through
        /// property setters alone.
        /// </summary>
        public RepositionLatLonHeadingData(double latitude, double longitude, double headingTrue)
        {
            Latitude = latitude;
            Longitude = longitude;
            HeadingTrue = headingTrue;
        }

        [DataMember]
        public double Latitude { get; set; }
        [DataMember]
        public double Longitude { get; set; }
        [DataMember]
        public double HeadingTrue { get; set; }
    }

    [DataContract]
    public class StableRepositionData: RepositionData
    {
        /// <summary>
        /// Public fields rather than properties, still serialized because they carry DataMember;
        /// both default to 0.
        /// </summary>
        [DataMember]
        public double Fpa = 0;
        [DataMember]
        public double TrueHeading = 0;
    }
}
