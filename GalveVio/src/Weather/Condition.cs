/*
 * Converts one METAR present-weather group such as "+TSRA" or "-DZ" into a severity, a vicinity
 * flag, an optional descriptor and a weather phenomenon, and writes those fields back out as the
 * same kind of group. Parse peels tokens off the front in a fixed order (intensity sign, "VC",
 * two-letter descriptor, two-letter phenomenon). ToString emits them in that same order, so a
 * group that parses is written back unchanged. The two static tables hold the two-letter codes and
 * are read in both directions: by key when writing and by value when parsing.
 */
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;

namespace GalveVio.Weather
{
    [DataContract] public class Condition : IObservationElement
    {
        [DataMember] public bool Vicinity { get; set; }

        [DataMember] public DescriptorEnum Descriptor { get; set; }

        [DataMember] public ConditionEnum ConditionInfo { get; set; }

        public enum DescriptorEnum
        {
            None,
            Shallow,
            Partial,
            Patches,
            Low_Drifting,
            Blowing,
            Shower,
            Thunderstorm,
            Freezing
        }

        public enum ConditionEnum
        {
            Drizzle,
            Rain,
            Snow,
            Snow_Grains,
            Ice_Crystals,
            Ice_Pellets,
            Hail,
            Snow_Pellets,
            Unknown,
            Mist,
            Fog,
            Smoke,
            Volcanic_Ash,
            Dust,
            Sand,
            Haze,
            Spray,
            Dust_Whirls,
            Squalls,
            Funnel_Cloud,
            Sandstorm,
            Duststorm
        }

        public enum ConditionSeverityEnum
        {
            Light,
            Moderate,
            Severe
        }

        /// <summary>
        /// Holds a code for every descriptor except None, which has no letters; ToString relies on
        /// this by skipping None before it indexes the table.
        /// </summary>
        private static readonly Dictionary<DescriptorEnum, string> descriptors = new Dictionary<DescriptorEnum, string>
        {
            { DescriptorEnum.Shallow, "MI" },
            { DescriptorEnum.Partial, "PR" },
            { DescriptorEnum.Patches, "BC" },
            { DescriptorEnum.Low_Drifting, "DR" },
            { DescriptorEnum.Blowing, "BL" },
            { DescriptorEnum.Shower, "SH" },
            { DescriptorEnum.Thunderstorm, "TS" },
            { DescriptorEnum.Freezing, "FZ" }
        };

        /// <summary>
        /// Has an entry for every ConditionEnum value, so the lookup in ToString always finds a
        /// code.
        /// </summary>
        private static readonly Dictionary<ConditionEnum, string> conditions = new Dictionary<ConditionEnum, string>
        {
            { ConditionEnum.Drizzle, "DZ" },
            { ConditionEnum.Rain, "RA" },
            { ConditionEnum.Snow, "SN" },
            { ConditionEnum.Snow_Grains, "SG" },
            { ConditionEnum.Ice_Crystals, "IC" },
            { ConditionEnum.Ice_Pellets, "PE" },
            { ConditionEnum.Hail, "GR" },
            { ConditionEnum.Snow_Pellets, "GS" },
            { ConditionEnum.Unknown, "UP" },
            { ConditionEnum.Mist, "BR" },
            { ConditionEnum.Fog, "FG" },
            { ConditionEnum.Smoke, "FU" },
            { ConditionEnum.Volcanic_Ash, "VA" },
            { ConditionEnum.Dust, "DU" },
            { ConditionEnum.Sand, "SA" },
            { ConditionEnum.Haze, "HZ" },
            { ConditionEnum.Spray, "PY" },
            { ConditionEnum.Dust_Whirls, "PO" },
            { ConditionEnum.Squalls, "SQ" },
            { ConditionEnum.Funnel_Cloud, "FC" },
            { ConditionEnum.Sandstorm, "SS" },
            { ConditionEnum.Duststorm, "DS" }
        };

        /// <summary>
        /// Moderate is the default because a group with no leading sign is moderate; Parse changes
        /// it only on "+" or "-", and ToString writes no sign for it.
        /// </summary>
        [DataMember] public ConditionSeverityEnum Severity { get; set; } = ConditionSeverityEnum.Moderate;

        #region METAR Parsing

        /// <summary>
        /// Returns false unless the rest of the group is one optional descriptor plus one
        /// phenomenon. Fields already set before a failing check (severity, vicinity, descriptor)
        /// keep their new values. Matching is case-sensitive against the upper-case codes.
        /// </summary>
        public bool Parse(string element)
        {
            if (element.StartsWith("+"))
            {
                Severity = ConditionSeverityEnum.Severe;
                element = element.Substring(1);
            }
            else if (element.StartsWith("-"))
            {
                Severity = ConditionSeverityEnum.Light;
                element = element.Substring(1);
            }

            if (element.StartsWith("VC"))
            {
                Vicinity = true;
                element = element.Substring(2);
            }

            // Once the sign and "VC" are removed, four characters mean descriptor plus phenomenon
            // and two mean a phenomenon alone. For "+TSRA", "+" gives Severe and "TSRA" splits
            // into TS (Thunderstorm) and RA (Rain). "RASN" fails because RA is not a descriptor,
            // and "TS" alone fails the phenomenon check.
            if (element.Length == 4)
            {
                if (!descriptors.ContainsValue(element.Substring(0, 2)))
                {
                    return false;
                }

                // Reverse lookup that scans the table for the matching value; the ContainsValue
                // check above guarantees that First finds one.
                Descriptor = descriptors.Where(kv => kv.Value == element.Substring(0, 2)).Select(kv => kv.Key).First();
                element = element.Substring(2);
            }
            else
            {
                Descriptor = DescriptorEnum.None;
            }

            if (element.Length != 2)
            {
                return false;
            }

            if (!conditions.ContainsValue(element.Substring(0, 2)))
            {
                return false;
            }

            ConditionInfo = conditions.Where(kv => kv.Value == element.Substring(0, 2)).Select(kv => kv.Key).First();
            return true;
        }

        #endregion

        #region Metar Serializing

        public string ToString(MetarFormat format)
        {
            string str = string.Empty;

            if (Severity == ConditionSeverityEnum.Light)
            {
                str = "-";
            }
            else if (Severity == ConditionSeverityEnum.Severe)
            {
                str = "+";
            }

            if (Vicinity)
            {
                str += "VC";
            }

            // None has no entry in the descriptor table, so indexing the table with it would throw
            // KeyNotFoundException.
            if (Descriptor != DescriptorEnum.None)
            {
                str += descriptors[Descriptor];
            }

            str += conditions[ConditionInfo];

            return str;
        }

        #endregion
    }
}
