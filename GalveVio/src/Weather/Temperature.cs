using GalveVio.Messaging;
using System;
using System.Runtime.Serialization;

namespace GalveVio.Weather
{
    /// <summary>
    /// A temperature element that combines ambient and dew point temperatures.
    /// </summary>
    [DataContract]
    public class Temperature : IObservationElement, IComparable
    {
        /// <summary>
        /// Conversion factor between meters and feet.
        /// </summary>
        public static readonly double UnitMFt = 3.2808398950131;

        /// <summary>
        /// Ambient temperature, reported in degrees Celsius.
        /// </summary>
        [DataMember]
        public int Temp { get; set; }

        /// <summary>
        /// Dew point temperature, reported in degrees Celsius.
        /// </summary>
        [DataMember]
        public int DewPoint { get; set; }

        /// <summary>
        /// Altitude (MSL) in feet that the temperature pair is valid.
        /// </summary>
        [DataMember]
        public int? AltitudeFt { get; set; }

        /// <inheritdoc />
        public bool Parse(string element)
        {
            string[] parts = element.Split('&');
            // METAR writes negatives with an 'M' prefix. For example, "M05/M10" becomes -5/-10.
            parts[0] = parts[0].Replace('M', '-');
            string[] tempParts = parts[0].Split('/');
            if (tempParts.Length == 2 && int.TryParse(tempParts[0], out int temp) && int.TryParse(tempParts[1], out int dewPoint))
            {
                Temp = temp;
                DewPoint = dewPoint;
            }
            else
            {
                return false;
            }

            if (parts.Length > 1)
            {
                // The extended altitude "A0150" is given in meters. It becomes round(150 ×
                // 3.28084) = 492 ft.
                if (!parts[1].StartsWith("A") || !int.TryParse(parts[1].Substring(1), out int alt))
                    return false;

                AltitudeFt = (int)Math.Round(alt * UnitMFt);
            }
            else
            {
                // With no altitude group the value is 0 rather than null, so the pair still sorts
                // as having an altitude.
                AltitudeFt = 0;
            }

            return true;
        }

        /// <inheritdoc />
        public string ToString(MetarFormat format)
        {
            // METAR output writes negatives with an 'M' prefix, so -5/-10 becomes "M05/M10".
            string norm = string.Format("{0:00}/{1:00}", Temp, DewPoint).Replace("-", "M");
            if (format == MetarFormat.Metar)
                return norm;

            if (AltitudeFt.HasValue)
            {
                double meters = (AltitudeFt.Value / UnitMFt);
                // Feet are converted back to meters and formatted with no decimals. For example,
                // 492 ft gives "A0150".
                norm += string.Format("&A{0:0000}", meters);
            }

            return norm;
        }

        /// <inheritdoc />
        public int CompareTo(object obj)
        {
            Temperature obj2 = (Temperature)obj;

            if (!AltitudeFt.HasValue && !obj2.AltitudeFt.HasValue)
                return 0;
            // Comparisons return the extreme int values instead of ±1. Only the sign is
            // meaningful.
            if (!AltitudeFt.HasValue)
                return int.MinValue;
            if (!obj2.AltitudeFt.HasValue)
                return int.MaxValue;

            return AltitudeFt.Value.CompareTo(obj2.AltitudeFt.Value);
        }
    }
}
