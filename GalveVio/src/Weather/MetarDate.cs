/*
 * Reads a METAR time group "ddHHMMZ", or "HHMMZ" without the day, into a DateTime whose year and
 * month come from the local clock, and writes it back as "ddHHmmZ", which drops the month and
 * year.
 */
using System;
using System.Runtime.Serialization;

namespace GalveVio.Weather
{
    [DataContract] public class MetarDate : IObservationElement
    {
        [DataMember] public DateTime Date { get; set; }

        #region METAR Parsing

        // ddHHMMZ
        public bool Parse(string element)
        {
            if (element.EndsWith("Z"))
            {
                element = element.Substring(0, element.Length - 1);
            }

            // A four-digit group has no day, so today's day is used; a day of 00 also falls back
            // to today.
            int day = DateTime.Now.Day;
            if (element.Length == 6)
            {
                if (!int.TryParse(element.Substring(0, 2), out day))
                {
                    return false;
                }

                if (day == 0)
                {
                    day = DateTime.Now.Day;
                }

                element = element.Substring(2);
            }

            if (element.Length != 4)
            {
                return false;
            }

            if (!int.TryParse(element.Substring(0, 2), out int hour) ||
                !int.TryParse(element.Substring(2, 2), out int minute))
            {
                return false;
            }

            // For example, "122149Z" gives day 12 at 21:49 in the current month. If the day does
            // not exist in this month, such as 31 in a 30-day month, the catch retries with
            // today's day and passes hour and minute unchanged.
            try
            {
                Date = new DateTime(DateTime.Now.Year, DateTime.Now.Month, day,
                    hour, minute, 0, 0);
            }
            catch (ArgumentOutOfRangeException)
            {
                Date = new DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day,
                    hour, minute, 0, 0);
            }

            return true;
        }

        #endregion

        #region Metar Serializing

        public string ToString(MetarFormat format)
        {
            return Date.ToString("ddHHmm") + "Z";
        }

        #endregion
    }
}
