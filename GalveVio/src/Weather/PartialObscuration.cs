using System.Runtime.Serialization;

namespace GalveVio.Weather
{
    /// <summary>
    /// Holds the cover from "FEW000", "SCT///", "BKN000" and similar groups.
    /// </summary>
    [DataContract] public class PartialObscuration : IObservationElement
    {
        [DataMember] private string Type { get; set; }

        #region METAR Parsing

        public bool Parse(string element)
        {
            //000/// is never forecasted actually 
            if (element.Length != 6)
                return false;

            if ((!element.EndsWith("000")) && (!element.EndsWith("///")))
                return false;

            if ((!element.StartsWith("FEW")) && (!element.StartsWith("SCT")) && (!element.StartsWith("BKN")))
                return false;

            Type = element.Substring(0, 3);

            return true;
        }

        #endregion

        #region METAR Serializing

        /// <summary>
        /// Writes the parsed cover followed by "///".
        /// </summary>
        public string ToString(MetarFormat format)
        {
            //use "///" --- not implemented in FS2004, but it does not matter, becaused PO is only for visualization and not for engine...
            return
                Type + "///";
        }

        #endregion
    }
}
