/*
 * Holds one weather effect's type, intensity, position and extent, plus a Sent flag; its string
 * form is its Id, and instances sort by Id.
 */
using System;

namespace GalveVio.Weather
{
    public class WeatherEffect : IComparable
    {
        public bool Sent { get; set; }
        public string Id { get; set; }
        public WeatherEffectType Type { get; set; }
        public int Intensity { get; set; }
        public WeatherEffectLocationType WeatherEffectLocation { get; set; }
        public double Latitude { get; set; }
        public double Longitude { get; set; }
        public int Bearing { get; set; }
        public int Distance { get; set; }
        public int Range { get; set; }
        public int Altitude { get; set; }
        public int AltitudeRange { get; set; }

        public override string ToString()
        {
            return Id;
        }

        #region IComparable Members

        /// <summary>
        /// Compares Id values with current-culture rules; obj is cast to WeatherEffect, so an
        /// argument of any other type throws InvalidCastException.
        /// </summary>
        public int CompareTo(object obj)
        {
            return string.Compare(Id, ((WeatherEffect)obj).Id, StringComparison.CurrentCulture);
        }

        #endregion
    }
}
