using GalveVio.Messaging;

namespace GalveVio.Weather
{
    /// <summary>
    /// A weather station from which local weather conditions are reported.
    /// </summary>
    [System.Runtime.Serialization.DataContract]
    public class Station : IObservationElement
    {
        /// <summary>
        /// 4-Character ICAO airport code.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public string Icao { get; set; }

        /// <summary>
        /// Elevation of the reference station in feet.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public int? Elevation { get; set; }

        /// <summary>
        /// Latitude of near location used for update termination evaluation.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public double NearLocationLatitude { get; set; }

        /// <summary>
        /// Longitude of near location used for update termination evaluation.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public double NearLocationLongitude { get; set; }

        /// <inheritdoc />
        public bool Parse(string element)
        {
            // Reads "ICAO" or "ICAO&elevation".
            string[] parts = element.Split('&');
            Icao = parts[0];

            if (parts.Length > 1)
            {
                // A non-numeric elevation is skipped, and the parse still reports success.
                if (int.TryParse(parts[1], out int elevation))
                {
                    Elevation = elevation;
                }
            }

            // Always succeeds, even for an empty station code.
            return true;
        }

        /// <inheritdoc />
        public string ToString(MetarFormat format)
        {
            string returnString = Icao;

            // Elevation is written only in the extended format.
            if (format == MetarFormat.GalbeRiaExtended)
            {
                if (Elevation.HasValue)
                    returnString += "&" + Elevation.ToString();
            }

            return returnString;
        }
    }
}
