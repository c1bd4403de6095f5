/*
 * Reads and writes a visibility element. Parse turns the distance token into whole meters; the
 * token may be statute miles with optional fractions, kilometers, or plain meters with an optional
 * direction suffix. An optional '&'-separated base and depth pair follows the distance. ToString
 * writes a plain METAR token, or an extended form that adds the direction suffix and the base and
 * depth groups. Both directions share one direction-to-suffix table, and CompareTo orders elements
 * by base altitude, with a missing base placed first.
 */
using GalveVio.Messaging;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;

namespace GalveVio.Weather
{
    /// <summary>
    /// A visibility element.
    /// </summary>
    [DataContract]
    public class Visibility : IObservationElement, IComparable
    {
        /// <summary>
        /// Lookup in both directions between direction and suffix; None maps to "M", so a trailing
        /// "M" parses as None and None is written back as "M".
        /// </summary>
        private static readonly Dictionary<DirectionalVariationEnum, string> directionalVariations = new Dictionary<DirectionalVariationEnum, string>()
        {
            {DirectionalVariationEnum.None, "M"},
            {DirectionalVariationEnum.North, "N"},
            {DirectionalVariationEnum.NorthEast, "NE"},
            {DirectionalVariationEnum.East, "E"},
            {DirectionalVariationEnum.SouthEast, "SE"},
            {DirectionalVariationEnum.South, "S"},
            {DirectionalVariationEnum.SouthWest, "SW"},
            {DirectionalVariationEnum.West, "W"},
            {DirectionalVariationEnum.NorthWest, "NW"},
        };

        public enum DirectionalVariationEnum
        {
            None = 0,
            North = 1,
            NorthEast = 2,
            East = 3,
            SouthEast = 4,
            South = 5,
            SouthWest = 6,
            West = 7,
            NorthWest = 8,
        }

        /// <summary>
        /// Visibility in meters.
        /// </summary>
        [DataMember]
        public int Meters { get; set; }

        /// <summary>
        /// Visibility base altitude in feet MSL.
        /// </summary>
        [DataMember]
        public int? BaseAlt { get; set; }

        /// <summary>
        /// Visibility depth in feet.
        /// </summary>
        [DataMember]
        public int? Depth { get; set; }

        /// <summary>
        /// Directional variation for visibility.
        /// </summary>
        [DataMember]
        public DirectionalVariationEnum DirectionalVariation { get; set; }

        /// <inheritdoc />
        public bool Parse(string element)
        {
            // parts[0] holds the distance; parts[1] and parts[2], when present, must be the B and
            // D groups checked further down.
            string[] parts = element.Split('&');
            if (parts[0].EndsWith("SM"))
            {
                // Visibility reported in statute miles, converted to meters.

                float miles = 0;

                // Drops the "SM" unit so only the number and any fraction remain.
                parts[0] = parts[0].Substring(0, parts[0].Length - 2);
                                
                if (parts[0].StartsWith("M") || parts[0].StartsWith("<"))
                {
                    // An "M" or "<" prefix ("less than") is read as the bound it names: M1/4SM as
                    // a quarter mile.
                    parts[0] = parts[0].Substring(1);
                }

                {
                    string fraction = null;
                    string wholeMile = null;

                    // Handle whole miles and fractions.
                    if (parts[0].Contains(" "))
                    {
                        // Split() with no arguments splits on whitespace, so "1 1/2" yields
                        // wholeMile "1" and fraction "1/2", which add up to 1.5 miles below.
                        string[] mileParts = parts[0].Split();
                        wholeMile = mileParts[0];
                        fraction = mileParts[1];
                    }
                    else if (parts[0].Contains("/"))
                    {
                        fraction = parts[0];
                    }
                    else
                    {
                        wholeMile = parts[0];
                    }

                    if (wholeMile != null)
                    {
                        if (!int.TryParse(wholeMile, out int whole))
                            return false;
                        miles += whole;
                    }

                    if (fraction != null)
                    {
                        // The numerator and denominator are parsed separately and divided as
                        // floats, so "3/4" adds 0.75 miles.
                        string[] fractionParts = fraction.Split('/');
                        if (!int.TryParse(fractionParts[0], out int numerator) || !int.TryParse(fractionParts[1], out int denominator))
                            return false;
                        miles += ((float)numerator / (float)denominator);
                    }
                }

                // Converts miles to meters and rounds: "1 1/2SM" gives 1609.34 * 1.5 = 2414.01,
                // stored as 2414; "1/4SM" gives 402.
                Meters = (int)Math.Round(1609.34 * miles);
            }
            else if (parts[0].EndsWith("KM"))
            {
                // Visibility reported in kilometers, converted to meters.

                if (int.TryParse(parts[0].Substring(0, parts[0].Length - 2), out int km))
                {
                    Meters = km;
                }
                else
                {
                    return false;
                }
                // Kilometers become meters, so "10KM" stores 10000.
                Meters *= 1000;
            }
            else
            {
                // "NDV" is stripped and read as no directional variation.
                if (parts[0].EndsWith("NDV"))
                {
                    DirectionalVariation = DirectionalVariationEnum.None;
                    parts[0] = parts[0].Substring(0, parts[0].Length - 3);
                }
                else if (parts[0].EndsWith("NE") || parts[0].EndsWith("NW") || parts[0].EndsWith("SW") || parts[0].EndsWith("SE"))
                {
                    // The two-letter suffixes are tested before the one-letter ones, so "4000NE"
                    // is read as NorthEast with 4000 meters, not as East with "4000N" left over.
                    string endPart = parts[0].Substring(parts[0].Length - 2);
                    if (directionalVariations.ContainsValue(endPart))
                        DirectionalVariation = directionalVariations.Where(kv => kv.Value == endPart).Select(kv => kv.Key).First();
                    else
                        DirectionalVariation = DirectionalVariationEnum.None;

                    parts[0] = parts[0].Substring(0, parts[0].Length - 2);
                }
                else if (parts[0].EndsWith("N") || parts[0].EndsWith("W") || parts[0].EndsWith("S") || parts[0].EndsWith("E") || parts[0].EndsWith("M"))
                {
                    // A one-letter suffix is stripped before the number is parsed; "M" maps to
                    // None.
                    string endPart = parts[0].Substring(parts[0].Length - 1);
                    if (directionalVariations.ContainsValue(endPart))
                        DirectionalVariation = directionalVariations.Where(kv => kv.Value == endPart).Select(kv => kv.Key).First();
                    else
                        DirectionalVariation = DirectionalVariationEnum.None;

                    parts[0] = parts[0].Substring(0, parts[0].Length - 1);
                }

                // Visibility is reported in meters, we're checking integer format here.
                if (int.TryParse(parts[0], out int meters))
                {
                    Meters = meters;
                }
                else
                {
                    return false;
                }
            }

            if (parts.Length > 1)
            {
                // The extension needs exactly three parts, base then depth. When false is returned
                // here, Meters and DirectionalVariation keep the values already set above.
                if (parts.Length != 3 || !parts[1].StartsWith("B") || !parts[2].StartsWith("D"))
                    return false;

                if (!int.TryParse(parts[1].Substring(1), out int base1) || !int.TryParse(parts[2].Substring(1), out int depth))
                    return false;

                // Base and depth are stored as the parsed integers, with no unit conversion.
                BaseAlt = base1;
                Depth = depth;
            }

            return true;
        }

        /// <inheritdoc />
        public string ToString(MetarFormat format)
        {
            string norm;
            // At 10000 meters or more, METAR output caps the value at "9999". The extended format
            // writes rounded kilometers instead, so 12400 meters becomes "12KM".
            if (Meters >= 10000)
            {
                if (format == MetarFormat.Metar)
                {
                    norm = "9999";
                }
                else
                {
                    double km = Math.Round(Meters / 1000.0);
                    norm = km.ToString("00") + "KM";
                }
            }
            else
            {
                // Below 10000 the value is zero-padded to four digits, so 800 becomes "0800".
                norm = Meters.ToString("0000");
            }

            if (format == MetarFormat.Metar)
                return norm;

            // The direction suffix is added only below 10000 meters, so the "KM" form never
            // carries one. A value with no direction gets "M".
            if (Meters < 10000)
            {
                norm += directionalVariations[DirectionalVariation];
            }

            // Both base and depth are needed; with only one set, neither group is written.
            if (BaseAlt != null && Depth != null)
            {
                // A positive base uses four digits ("&B0150"), while zero or a negative base uses
                // "000" ("&B000", "&B-050").
                if (BaseAlt > 0)
                    norm += string.Format("&B{0:0000}", BaseAlt.Value);
                else
                    norm += string.Format("&B{0:000}", BaseAlt.Value);
                norm += string.Format("&D{0:0000}", Depth.Value);
            }

            return norm;
        }

        /// <inheritdoc />
        public int CompareTo(object obj)
        {
            Visibility obj2 = (Visibility)obj;

            // Elements without a base altitude compare as smaller than any element with one, and
            // two without a base compare as equal.
            if (!BaseAlt.HasValue && !obj2.BaseAlt.HasValue)
                return 0;
            if (!BaseAlt.HasValue)
                return int.MinValue;
            if (!obj2.BaseAlt.HasValue)
                return int.MaxValue;

            return BaseAlt.Value.CompareTo(obj2.BaseAlt.Value);
        }
    }
}
