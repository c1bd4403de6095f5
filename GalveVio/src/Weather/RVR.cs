/*
 * Parses a runway visual range group in feet, such as "R28L/2600FT" or "R28L/1000V2000FT", into a
 * runway designator and either a single range or a minimum and maximum. It writes the group back
 * with four-digit zero-padded values.
 */
using System.Runtime.Serialization;

namespace GalveVio.Weather
{
    [DataContract] public class RVR : IObservationElement
    {
        [DataMember] public int? Range { get; set; }

        [DataMember] public int? Min { get; set; }

        [DataMember] public int? Max { get; set; }

        [DataMember] public string Runway { get; set; }

        #region METAR Parsing

        public bool Parse(string element)
        {
            // R13C/2600FT only parse one unit for now
            var elems = element.Split('/');
            // Groups without the FT suffix, or with more than one "/", are rejected here.
            if (!element.StartsWith("R") || elems.Length != 2 || !element.EndsWith("FT"))
                return false;

            elems[1] = elems[1].Substring(0, elems[1].Length - 2);
            Runway = elems[0].Substring(1);

            if (elems[1].Contains("V")) // example: '090V220' 
            {
                // visibility not constant
                var parts = elems[1].Split('V');
                if (!int.TryParse(parts[0], out var min) || !int.TryParse(parts[1], out var max))
                    return false;

                Min = min;
                Max = max;
            }
            else
            {
                // The brace block below is not governed by this if; it parses elems[1] whether or
                // not a P or M prefix was removed. The prefix is not kept, so "P6000" reads as
                // 6000 and is written back as "6000".
                if (elems[1].StartsWith("P") || elems[1].StartsWith("M"))
                    elems[1] = elems[1].Substring(1); // only ignore P and M now
                {
                    if (!int.TryParse(elems[1], out var range))
                        return false;

                    Range = range;
                }
            }

            return true;
        }

        #endregion

        #region METAR Serializing

        public string ToString(MetarFormat format)
        {
            // it does not matter whether we use leading zeros in KSEA RVR
            var str = "R" + Runway + "/";
            // Range is set only by the single-value branch; otherwise Min and Max are written, so
            // 800 and 1200 give "R13C/0800V1200FT".
            if (Range != null)
                str += $"{Range:0000}";
            else
                str += $"{Min:0000}V{Max:0000}";
            str += "FT";

            return str;
        }

        #endregion
    }
}
