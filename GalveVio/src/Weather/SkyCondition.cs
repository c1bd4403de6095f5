using GalveVio.Messaging;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;

namespace GalveVio.Weather
{
    /// <summary>
    /// Represents a cloud layer specified in terms of its coverage, condition, top and base.
    /// </summary>
    [DataContract]
    public class SkyCondition : IObservationElement, IComparable
    {
        /// <summary>
        /// Maps coverage to the three-letter abbreviation. Parse searches it by value, so each
        /// abbreviation has to stay unique.
        /// </summary>
        private static readonly Dictionary<CoverageEnum, string> coverages = new Dictionary<CoverageEnum, string>()
        {
            {CoverageEnum.Clear, "CLR"},
            {CoverageEnum.Few, "FEW"},
            {CoverageEnum.Scattered, "SCT"},
            {CoverageEnum.Broken, "BKN"},
            {CoverageEnum.Overcast, "OVC"},
        };

        /// <summary>
        /// Maps cloud types to two-letter codes. Auto has no entry, so ToString must not index this
        /// with Auto.
        /// </summary>
        private static readonly Dictionary<SkyConditionEnum, string> conditions = new Dictionary<SkyConditionEnum, string>()
        {
            {SkyConditionEnum.Cirrus, "CI"},
            {SkyConditionEnum.Cirro_Stratus, "CS"},
            {SkyConditionEnum.Cirro_Cumulus, "CC"},
            {SkyConditionEnum.Alto_Stratus, "AS"},
            {SkyConditionEnum.Alto_Cumulus, "AC"},
            {SkyConditionEnum.Strato_Cumulus, "SC"},
            {SkyConditionEnum.Nimbo_Stratus, "NS"},
            {SkyConditionEnum.Stratus, "ST"},
            {SkyConditionEnum.Cumulus, "CU"},
            {SkyConditionEnum.Cumulo_Nimbus, "CB"},
        };

        /// <summary>
        /// SkyCondition constructor.
        /// </summary>
        public SkyCondition()
        {
        }

        /// <summary>
        /// Cloud top.
        /// </summary>
        public enum CloudTopEnum : byte
        {
            /// <summary>
            /// Flat
            /// </summary>
            Flat = (byte)70,
            /// <summary>
            /// Round
            /// </summary>
            Round = (byte)82,
            /// <summary>
            /// Anvil
            /// </summary>
            Anvil = (byte)65,
        }

        /// <summary>
        /// Coverage.
        /// </summary>
        public enum CoverageEnum
        {
            /// <summary>
            /// Clear
            /// </summary>
            Clear = 0, // cover = 0/9
            /// <summary>
            /// Few
            /// </summary>
            Few = 1, // 1/9 <= cover < 3/9
            /// <summary>
            /// Scattered
            /// </summary>
            Scattered = 2, // 3/9 <= cover < 5/9
            /// <summary>
            /// Broken
            /// </summary>
            Broken = 3, // 5/9 <= cover < 8/9
            /// <summary>
            /// Overcast
            /// </summary>
            Overcast = 4, // cover = 8/9
        }

        /// <summary>
        /// Icing.
        /// </summary>
        public enum IcingEnum : byte
        {
            /// <summary>
            /// None
            /// </summary>
            None = (byte)78,
            /// <summary>
            /// Trace
            /// </summary>
            Trace = (byte)84,
            /// <summary>
            /// Light
            /// </summary>
            Light = (byte)76,
            /// <summary>
            /// Moderate
            /// </summary>
            Moderate = (byte)77,
            /// <summary>
            /// Severe
            /// </summary>
            Severe = (byte)83,
        }

        /// <summary>
        /// Precipitation.
        /// </summary>
        public enum PrecipitationEnum : byte
        {
            /// <summary>
            /// Very Light
            /// </summary>
            Very_Light = (byte)86,
            /// <summary>
            /// Light
            /// </summary>
            Light = (byte)76,
            /// <summary>
            /// Moderate
            /// </summary>
            Moderate = (byte)77,
            /// <summary>
            /// Heavy
            /// </summary>
            Heavy = (byte)72,
            /// <summary>
            /// Dense
            /// </summary>
            Dense = (byte)68,
        }

        /// <summary>
        /// Precipitation Type.
        /// </summary>
        public enum PrecipitationTypeEnum : byte
        {
            /// <summary>
            /// None
            /// </summary>
            None = (byte)78,
            /// <summary>
            /// Rain
            /// </summary>
            Rain = (byte)82,
            /// <summary>
            /// Freezing Rain
            /// </summary>
            Freezing_Rain = (byte)70,
            /// <summary>
            /// Hail
            /// </summary>
            Hail = (byte)72,
            /// <summary>
            /// Snow
            /// </summary>
            Snow = (byte)83,
        }

        /// <summary>
        /// Cloud layer conditions.
        /// </summary>
        public enum SkyConditionEnum
        {
            /// <summary>
            /// Auto
            /// </summary>
            Auto = 0,
            /// <summary>
            /// Cirrus
            /// </summary>
            Cirrus,
            /// <summary>
            /// Cirro-Stratus
            /// </summary>
            Cirro_Stratus,
            /// <summary>
            /// Cirro-Cumulus
            /// </summary>
            Cirro_Cumulus,
            /// <summary>
            /// Alto-Stratus
            /// </summary>
            Alto_Stratus,
            /// <summary>
            /// Alto-Cumulus
            /// </summary>
            Alto_Cumulus,
            /// <summary>
            /// Strato-Cumulus
            /// </summary>
            Strato_Cumulus,
            /// <summary>
            /// Nimbo-Stratus
            /// </summary>
            Nimbo_Stratus,
            /// <summary>
            /// Stratus
            /// </summary>
            Stratus,
            /// <summary>
            /// Cumulus
            /// </summary>
            Cumulus,
            /// <summary>
            /// Cumulo-Nimbus
            /// </summary>
            Cumulo_Nimbus,
        }

        /// <summary>
        /// Turbulence.
        /// </summary>
        public enum TurbulenceEnum : byte
        {
            /// <summary>
            /// None
            /// </summary>
            None = (byte)78,
            /// <summary>
            /// Light
            /// </summary>
            Light = (byte)76,
            /// <summary>
            /// Moderate
            /// </summary>
            Moderate = (byte)77,
            /// <summary>
            /// Heavy
            /// </summary>
            Heavy = (byte)72,
            /// <summary>
            /// Severe
            /// </summary>
            Severe = (byte)83,
        }

        /// <summary>
        /// Altitude of cloud base in feet.
        /// </summary>
        [DataMember]
        public int Altitude { get; set; }

        /// <summary>
        /// Maximum altitude of cloud base in feet.
        /// </summary>
        [DataMember]
        public int? MaxAltitude { get; set; }

        /// <summary>
        /// Coverage octets.
        /// </summary>
        [DataMember]
        public int CoverageOctets { get; set; }

        /// <summary>
        /// Cloud coverage.
        /// </summary>
        [DataMember]
        public CoverageEnum Coverage { get; set; }

        /// <summary>
        /// Cloud type to define the layer.
        /// </summary>
        [DataMember]
        public SkyConditionEnum Condition { get; set; }

        /// <summary>
        /// Specifies the type of cloud to overlay the base cloud layer.
        /// </summary>
        [DataMember]
        public SkyConditionEnum? SpecificCondition { get; set; }

        /// <summary>
        /// Altitude of precipitation base.
        /// </summary>
        [DataMember]
        public int? PrecipitationBase { get; set; }

        /// <summary>
        /// Cloud top.
        /// </summary>
        [DataMember]
        public CloudTopEnum CloudTop { get; set; } = CloudTopEnum.Flat;

        /// <summary>
        /// Turbulence.
        /// </summary>
        [DataMember]
        public TurbulenceEnum Turbulence { get; set; } = TurbulenceEnum.None;

        /// <summary>
        /// Precipitation.
        /// </summary>
        [DataMember]
        public PrecipitationEnum Precipitation { get; set; } = PrecipitationEnum.Light;

        /// <summary>
        /// Precipitation Type.
        /// </summary>
        [DataMember]
        public PrecipitationTypeEnum PrecipitationType { get; set; } = PrecipitationTypeEnum.None;

        /// <summary>
        /// Icing.
        /// </summary>
        [DataMember]
        public IcingEnum Icing { get; set; } = IcingEnum.None;

        /// <inheritdoc />
        public void Embed(Condition condition)
        {
            // A severity with no case here leaves Precipitation as it was.
            switch (condition.Severity)
            {
                case GalveVio.Weather.Condition.ConditionSeverityEnum.Light:
                    Precipitation = PrecipitationEnum.Light;
                    break;
                case GalveVio.Weather.Condition.ConditionSeverityEnum.Moderate:
                    Precipitation = PrecipitationEnum.Moderate;
                    break;
                case GalveVio.Weather.Condition.ConditionSeverityEnum.Severe:
                    Precipitation = PrecipitationEnum.Dense;
                    break;
            }

            // Any other condition clears the precipitation type. GetCondition then returns null
            // for this layer.
            switch (condition.ConditionInfo)
            {
                // Ice crystals and pellets collapse into Hail, so GetCondition hands back Hail,
                // not the original condition.
                case GalveVio.Weather.Condition.ConditionEnum.Ice_Crystals:
                case GalveVio.Weather.Condition.ConditionEnum.Ice_Pellets:
                case GalveVio.Weather.Condition.ConditionEnum.Hail:
                    PrecipitationType = PrecipitationTypeEnum.Hail;
                    break;
                case GalveVio.Weather.Condition.ConditionEnum.Drizzle:
                case GalveVio.Weather.Condition.ConditionEnum.Rain:
                case GalveVio.Weather.Condition.ConditionEnum.Spray:
                    PrecipitationType = condition.Descriptor == GalveVio.Weather.Condition.DescriptorEnum.Freezing
                        ? PrecipitationTypeEnum.Freezing_Rain
                        : PrecipitationTypeEnum.Rain;
                    break;
                case GalveVio.Weather.Condition.ConditionEnum.Snow:
                case GalveVio.Weather.Condition.ConditionEnum.Snow_Grains:
                case GalveVio.Weather.Condition.ConditionEnum.Snow_Pellets:
                    PrecipitationType = PrecipitationTypeEnum.Snow;
                    break;
                default:
                    PrecipitationType = PrecipitationTypeEnum.None;
                    break;
            }
        }

        /// <summary>
        /// Parses a sky condition string.
        /// </summary>
        /// <param name="element"></param>
        public bool Parse(string element)
        {
            // The text before '&' is the standard group. Anything after it is the extended detail
            // group.
            string[] parts = element.Split('&');

            // This runs before the length check, so an empty first part throws instead of
            // returning false.
            string firstElement = parts[0].Substring(0, 1);
            // Both forms are exactly six characters: "BKN008", or a digit, a two-letter cloud code
            // and three altitude digits such as "6SC035".
            if (parts[0].Length != 6)
                return false;

            // A leading digit means the octet form, where the digit is the coverage count and a
            // cloud-type code follows.
            if (int.TryParse(firstElement, out int octets))
            {
                // 0: Cloud layer is clear covering no measurable amount of sky. Cloud type forecast omitted.
                // 1: Cloud type forecast with cloud layer covering 1/9 or less of the sky.
                // 2: Cloud type forecast with cloud layer covering 2/9 or less of the sky.
                // 3: Cloud type forecast with cloud layer covering 3/9 of the sky.
                // 4: Cloud type forecast with cloud layer covering 4/9 of the sky.
                // 5: Cloud type forecast with cloud layer covering 5/9 of the sky.
                // 6: Cloud type forecast with cloud layer covering 6/9 of the sky.
                // 7: Cloud type forecast with cloud layer covering 7/9 or more of the sky.
                // 8: Cloud type forecast with cloud layer covering all the sky despite any obscuration. Cloud type forecast omitted.
                CoverageOctets = octets;
                // Collapses 0-8 into the five coverage classes. For example, 4 becomes Scattered
                // and 7 becomes Broken. A 9 also becomes Overcast.
                if (octets == 0)
                    Coverage = CoverageEnum.Clear;
                else if (octets < 3)
                    Coverage = CoverageEnum.Few;
                else if (octets < 5)
                    Coverage = CoverageEnum.Scattered;
                else if (octets < 8)
                    Coverage = CoverageEnum.Broken;
                else
                    Coverage = CoverageEnum.Overcast;

                // Characters 1-2 hold the cloud code. The altitude still starts at index 3, the
                // same as the abbreviation form.
                string condStr = parts[0].Substring(1, 2);
                if (!conditions.ContainsValue(condStr))
                    return false;

                // Linear reverse lookup. It is safe only because ContainsValue above guarantees a
                // match.
                Condition = conditions.Where(kv => kv.Value == condStr).Select(kv => kv.Key).First();
            }
            else
            {
                // Standard coverage abbreviations.
                // Example:  BKN008 SCT080
                string coverageStr = parts[0].Substring(0, 3);
                if (!coverages.ContainsValue(coverageStr))
                    return false;
                // Reverse lookup guarded by the ContainsValue check.
                Coverage = coverages.Where(kv => kv.Value == coverageStr).Select(kv => kv.Key).First();
            }

            // The last three characters are hundreds of feet.
            if (int.TryParse(parts[0].Substring(3), out int alt))
                Altitude = alt;
            else
                return false;

            // For example, "008" becomes 800 ft.
            Altitude *= 100; // Convert to feet.

            // If we end here, its a standard METAR sky condition and not GalbeRia specific.
            if (parts.Length <= 1)
                return true;

            // Make sure the second part of the element has enough characters.
            if (parts[1].Length >= 13)
            {
                // Layout of the extended group: 0-1 is the overlay cloud code, 2-4 is unused
                // (written as "000"), then 5 is top, 6 turbulence, 7 precipitation, 8 type, 9-11
                // precipitation base in hundreds of feet, and 12 icing.
                string specificStr = parts[1].Substring(0, 2);
                if (!conditions.ContainsValue(specificStr))
                    return false;

                SpecificCondition = conditions.Where(kv => kv.Value == specificStr).Select(kv => kv.Key).First();

                // Each enum stores a character code, so a character is valid only if its byte
                // value is a defined member.
                if (!Enum.IsDefined(typeof(CloudTopEnum), (byte)(parts[1][5])))
                    return false;
                CloudTop = (CloudTopEnum)(byte)(parts[1][5]);
                if (!Enum.IsDefined(typeof(TurbulenceEnum), (byte)(parts[1][6])))
                    return false;
                Turbulence = (TurbulenceEnum)(byte)(parts[1][6]);
                if (!Enum.IsDefined(typeof(PrecipitationEnum), (byte)(parts[1][7])))
                    return false;
                Precipitation = (PrecipitationEnum)(byte)(parts[1][7]);
                if (!Enum.IsDefined(typeof(PrecipitationTypeEnum), (byte)(parts[1][8])))
                    return false;
                PrecipitationType = (PrecipitationTypeEnum)(byte)(parts[1][8]);

                // Three digits in hundreds of feet. For example, "025" becomes 2500 ft.
                if (!int.TryParse(parts[1].Substring(9, 3), out int intPrecBase))
                    return false;
                // A second group shorter than 13 characters is ignored, and the parse still
                // succeeds.
                PrecipitationBase = intPrecBase * 100;

                if (!Enum.IsDefined(typeof(IcingEnum), (byte)(parts[1][12])))
                    return false;
                Icing = (IcingEnum)(byte)(parts[1][12]);

                // Cloud base and maximum base altitudes may also be defined within the same group if needed.
                if (parts[1].Length > 13)
                {
                    // This overrides the altitude from the standard group with five digits of raw
                    // feet that are not multiplied by 100. Lengths between 14 and 22 throw here.
                    if (int.TryParse(parts[1].Substring(13, 5), out int intAlt))
                        Altitude = intAlt;
                    else
                        return false;
                    if (int.TryParse(parts[1].Substring(18, 5), out int intMaxAlt))
                        MaxAltitude = intMaxAlt;
                    else
                        return false;
                }
            }

            return true;
        }

        /// <inheritdoc />
        public string ToString(MetarFormat format)
        {
            // With no station elevation, METAR output keeps the stored altitude unadjusted.
            return ToString(format, null);
        }

        /// <summary>
        /// Converts this instance to it's string representation.
        /// </summary>
        /// <param name="format">MetarFormat.</param>
        /// <param name="stationElevation">Elevation of the weather station.</param>
        /// <returns>String.</returns>
        public string ToString(MetarFormat format, int? stationElevation)
        {
            // Clear layers produce no text, even though Parse accepts "CLR".
            if (Coverage == CoverageEnum.Clear)
                return string.Empty;

            string str;
            // Octet output is used only outside plain METAR and only when a cloud type is known.
            if (format != MetarFormat.Metar && Condition != SkyConditionEnum.Auto)
            {
                // Octet output writes the digit from CoverageOctets, not from Coverage. A layer
                // built by hand with no octets set writes "0".
                str = CoverageOctets.ToString() + conditions[Condition];
            }
            else
            {
                str = coverages[Coverage];
            }

            // This adds the enum name in front of any two-character result. The six-character
            // outputs above never trigger it.
            if (str.Length == 2)
                str = Coverage.ToString() + str;

            // Adjust the altitude (MSL) to AGL.
            double adjustedAltitude = Altitude;
            // This is the only place the altitude is shifted toward AGL, and only for plain METAR.
            if (format == MetarFormat.Metar && stationElevation.HasValue)
            {
                // Subtracts the elevation multiplied by the meter-to-feet factor from Observation.
                adjustedAltitude -= (stationElevation.Value * Observation.UnitMFt);
            }

            // Three digits cap at 999. Altitudes at or above 100000 are written as "999" instead
            // of overflowing the field.
            if (adjustedAltitude >= 100000)
                str += "999";
            else
                str += Math.Round(adjustedAltitude / 100).ToString("000");

            if (format != MetarFormat.Metar)
            {
                if (SpecificCondition.HasValue)
                {
                    // A missing precipitation base is written as 000.
                    int precBaseHundreds = PrecipitationBase.GetValueOrDefault() / 100;
                    // The enum bytes are written back as characters, which mirrors Parse's field
                    // layout exactly.
                    str += string.Format("&{0}000{1}{2}{3}{4}{5:000}{6}", conditions[SpecificCondition.Value], (char)(byte)CloudTop, (char)(byte)Turbulence, (char)(byte)Precipitation, (char)(byte)PrecipitationType, precBaseHundreds, (char)(byte)Icing);
                    if (format == MetarFormat.GalbeRiaExtended)
                    {
                        // These are raw feet, as Parse reads them. Five digits allow up to 99999.
                        str += string.Format("{0:00000}", Altitude);
                        // A missing maximum altitude is written as 00000 and reads back as 0, not
                        // null.
                        int max = MaxAltitude.HasValue ? MaxAltitude.Value : 0;
                        str += string.Format("{0:00000}", max);
                    }
                }
            }

            return str;
        }

        /// <summary>
        /// Returns a new instance of a condition that can be used to embed this SkyCondition into a prevailing condition
        /// for a bucket.
        /// </summary>
        /// <returns></returns>
        public Condition GetCondition()
        {
            // Null means there is no precipitation to merge into a prevailing condition.
            if (PrecipitationType == PrecipitationTypeEnum.None)
                return null;

            Condition cond = new Condition();
            switch (Precipitation)
            {
                case PrecipitationEnum.Light:
                case PrecipitationEnum.Very_Light:
                    // This is not the inverse of Embed: Very_Light and Heavy have no counterpart
                    // there. Only Light, Moderate and Dense round-trip.
                    cond.Severity = GalveVio.Weather.Condition.ConditionSeverityEnum.Light;
                    break;
                case PrecipitationEnum.Moderate:
                    cond.Severity = GalveVio.Weather.Condition.ConditionSeverityEnum.Moderate;
                    break;
                case PrecipitationEnum.Dense:
                case PrecipitationEnum.Heavy:
                    cond.Severity = GalveVio.Weather.Condition.ConditionSeverityEnum.Severe;
                    break;
            }

            switch (PrecipitationType)
            {
                case PrecipitationTypeEnum.Rain:
                    cond.ConditionInfo = GalveVio.Weather.Condition.ConditionEnum.Rain;
                    break;
                case PrecipitationTypeEnum.Snow:
                    cond.ConditionInfo = GalveVio.Weather.Condition.ConditionEnum.Snow;
                    break;
                case PrecipitationTypeEnum.Freezing_Rain:
                    // Freezing rain becomes Rain with the Freezing descriptor. Embed maps that
                    // back to Freezing_Rain.
                    cond.ConditionInfo = GalveVio.Weather.Condition.ConditionEnum.Rain;
                    cond.Descriptor = GalveVio.Weather.Condition.DescriptorEnum.Freezing;
                    break;
                case PrecipitationTypeEnum.Hail:
                    cond.ConditionInfo = GalveVio.Weather.Condition.ConditionEnum.Hail;
                    break;
            }

            return cond;
        }

        /// <inheritdoc />
        public int CompareTo(object obj)
        {
            // Layers are ordered by base altitude only. A non-SkyCondition argument throws
            // InvalidCastException.
            return Altitude.CompareTo(((SkyCondition)obj).Altitude);
        }
    }
}
