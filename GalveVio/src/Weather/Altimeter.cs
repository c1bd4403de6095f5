/*
 * Parses a METAR altimeter group into whole millibars and writes it back in Q form. Both "Q"
 * hectopascal and "A" inches-of-mercury groups are accepted.
 */
using System;
using System.Runtime.Serialization;

namespace GalveVio.Weather
{
    [DataContract]
    public class Altimeter : IObservationElement
    {
        /// <summary>
        /// Kept as the value until a Parse call succeeds.
        /// </summary>
        [DataMember]
        public int Millibar { get; set; } = 1013;  // Q1013.2

        public bool Parse(string element)
        {
            // "Q0998" gives 998; text after the letter that is not an integer returns false and
            // leaves Millibar unchanged, as does any other first letter.
            if (element.StartsWith("Q"))
            {
                if (int.TryParse(element.Substring(1), out var q))
                {
                    Millibar = q;
                }
                else return false;
            }
            else if (element.StartsWith("A"))
            {
                if (int.TryParse(element.Substring(1), out var a))
                {
                    // Hundredths of inches times 33.86, divided by 100 and rounded; for example
                    // "A2992" gives 33.86 × 2992 / 100 = 1013.09, so 1013.
                    Millibar = (int)Math.Round(33.86 * a / 100);
                }
                else return false;
            }
            else return false;
            return true;
        }

        public string ToString(MetarFormat format)
        {
            // format is ignored; the value is always written as Q with at least four digits, so
            // 998 becomes "Q0998" and an A group comes back in Q form.
            return $"Q{Millibar:0000}";
        }
    }
}
