using System;
using System.Runtime.Serialization;
using System.Text.RegularExpressions;

namespace GalveVio.Weather
{
    /// <summary>
    /// A wind group such as "27015G25KT", "VRB03KT" or "18005MPS", optionally followed by an
    /// extension group "&amp;D0305" (key and value) and a variation group "250V310". Speeds are
    /// kept and written in knots.
    /// </summary>
    [DataContract]
    public class Wind : IObservationElement
    {
        /// <summary>Direction in degrees; null for variable (VRB).</summary>
        [DataMember] public int? Direction { get; set; }
        [DataMember] public int SpeedKts { get; set; }
        [DataMember] public int? GustKts { get; set; }
        [DataMember] public int? VariationFrom { get; set; }
        [DataMember] public int? VariationTo { get; set; }
        /// <summary>Value of the extension group: shear depth of a surface wind, altitude of a wind aloft.</summary>
        [DataMember] public int Extension { get; set; }

        private string ExtensionKey => this is WindsAloft ? WindsAloft.EXTENSION_KEY : SurfaceWind.EXTENSION_KEY;

        public virtual bool Parse(string element)
        {
            var parts = element.Split('&');
            var m = Regex.Match(parts[0], @"^(VRB|\d{3})(\d{2,3})(?:G(\d{2,3}))?(KT|MPS|KMH)$");
            if (!m.Success || parts.Length > 2)
                return false;

            // Knots per unit: 1 m/s = 1.94384 kt, 1 km/h = 0.539957 kt.
            var factor = m.Groups[4].Value == "KT" ? 1 : m.Groups[4].Value == "MPS" ? 1.94384 : 0.539957;
            Direction = m.Groups[1].Value == "VRB" ? (int?)null : int.Parse(m.Groups[1].Value);
            SpeedKts = (int)Math.Round(int.Parse(m.Groups[2].Value) * factor);
            GustKts = m.Groups[3].Success ? (int?)Math.Round(int.Parse(m.Groups[3].Value) * factor) : null;

            if (parts.Length == 2)
            {
                if (!parts[1].StartsWith(ExtensionKey) || !int.TryParse(parts[1].Substring(1), out var extension))
                    return false;
                Extension = extension;
            }

            return true;
        }

        /// <summary>Reads a variation group "dddVddd" that follows the wind group.</summary>
        public bool ParseVariety(string element)
        {
            var m = Regex.Match(element, @"^(\d{3})V(\d{3})$");
            if (!m.Success)
                return false;

            VariationFrom = int.Parse(m.Groups[1].Value);
            VariationTo = int.Parse(m.Groups[2].Value);
            return true;
        }

        /// <summary>Writes the wind group, the extension (not in plain METAR) and the variation group.</summary>
        public virtual string ToString(MetarFormat format)
        {
            var str = (Direction.HasValue ? Direction.Value.ToString("000") : "VRB") + SpeedKts.ToString("00");
            if (GustKts.HasValue)
                str += "G" + GustKts.Value.ToString("00");
            str += "KT";

            if (format != MetarFormat.Metar)
                str += "&" + ExtensionKey + Extension.ToString("0000");

            if (VariationFrom.HasValue && VariationTo.HasValue)
                str += " " + VariationFrom.Value.ToString("000") + "V" + VariationTo.Value.ToString("000");

            return str;
        }
    }

    /// <summary>
    /// A wind at an altitude: "27045KT&amp;A3000" (altitude in the extension group, which is then
    /// required), or the five groups "@@@ ddd ff altitude ..." of which the first three are read.
    /// </summary>
    [DataContract]
    public class WindsAloft : Wind
    {
        /// <summary>The altitude extension key.</summary>
        public const string EXTENSION_KEY = "A";

        public override bool Parse(string element)
        {
            if (!element.StartsWith("@@@ "))
                return element.Contains("&") && base.Parse(element);

            var parts = element.Split(' ');
            if (parts.Length < 4 || !int.TryParse(parts[1], out var direction) ||
                !int.TryParse(parts[2], out var speed) || !int.TryParse(parts[3], out var altitude))
                return false;

            Direction = direction;
            SpeedKts = speed;
            Extension = altitude;
            return true;
        }
    }
}
