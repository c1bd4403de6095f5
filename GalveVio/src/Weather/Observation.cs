using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.Serialization;
using System.Text;

namespace GalveVio.Weather
{
    [DataContract] public class Observation
    {
        [DataMember] public Station Station { get; set; }
        [DataMember] public MetarDate Date { get; set; }
        [DataMember] public SurfaceWind SurfaceWind { get; set; }
        [DataMember] public List<WindsAloft> WindsAlofts { get; set; } = new List<WindsAloft>();
        [DataMember] public List<Visibility> Visibilities { get; set; } = new List<Visibility>();
        [DataMember] public List<RVR> Rvr { get; set; } = new List<RVR>();
        [DataMember] public List<Condition> Conditions { get; set; } = new List<Condition>();
        [DataMember] public PartialObscuration PartialObscuration { get; set; }
        [DataMember] public List<SkyCondition> SkyConditions { get; set; } = new List<SkyCondition>();
        [DataMember] public List<Temperature> Temperatures { get; set; } = new List<Temperature>();
        [DataMember] public Altimeter Altimeter { get; set; } = new Altimeter();
        /// <summary>
        /// Metres-to-feet factor, for example 1000 m * 3.28084 = 3281 ft after rounding.
        /// </summary>
        public static readonly double UnitMFt = 3.28084;

        public Observation()
        {
            Station = new Station();
            Date = new MetarDate();
            SurfaceWind = new SurfaceWind();
        }

        /// <summary>
        /// Throws on any parse error. With fromFs set, wind Extension values are taken as metres
        /// and converted to feet.
        /// </summary>
        public Observation(string line, bool fromFs) : this()
        {
            var err = Parse(line);
            if (err != null)
                throw new Exception(err);

            if (!fromFs) return;
            
            if (SurfaceWind != null)
                SurfaceWind.Extension = (int)Math.Round(SurfaceWind.Extension * UnitMFt);

            if (WindsAlofts == null) return;

            foreach (var w in WindsAlofts)
                w.Extension = (int)Math.Round(w.Extension * UnitMFt);
        }

        #region METAR Parsing

        // FORMAT => "ICAO METAR/SPECI (AUTO) DATE (AUTO/COR) (NIL - nothing past this) SURFACE_WIND WINDS_ALOFTS VIS RWY_VIS WEATHER_CONDITION SKY_CONDITION TEMPERATURE ALTIMETER"
        public string Parse(string metar)
        {
            // Upper-cased once here, so every token comparison below is case-insensitive with
            // respect to the input.
            string[] elems = metar.ToUpper().Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            int currElem = 0;

            // Only the part before any '&' must be four characters long. This check runs on the
            // raw tokens, before the fraction merge below.
            if (elems.Length == 0 || elems[0].Split(new char[] { '&' })[0].Length != 4)
                //only consider (ICAO) station, 
                return "Station expected";

            // Joins a whole number with a following "...SM" token, so "2 1/2SM" becomes the single
            // token "2 1/2SM". Visibility then sees one element instead of a stray integer.
            if (metar.Contains("SM"))
            {
                var fixup = new List<string>();
                while (currElem < elems.Length)
                {
                    if (currElem > 0 && elems[currElem].EndsWith("SM") &&
                        int.TryParse(elems[currElem - 1], out _))
                    {
                        fixup.RemoveAt(fixup.Count - 1);
                        elems[currElem] = elems[currElem - 1] + " " + elems[currElem];
                    }

                    fixup.Add(elems[currElem++]);
                }

                elems = fixup.ToArray();
                currElem = 0;
            }

            if (currElem >= elems.Length) return "Station expected";

            if (!Station.Parse(elems[currElem++])) return "Station parse error";

            // Optional tokens may appear both before and after the date, so each is checked in
            // both places.
            if (currElem < elems.Length)
                if (elems[currElem] == "METAR" || elems[currElem] == "SPECI")
                    currElem++;
            // only METARS / SPECIS 
            // example: "KSEA 122149Z 27013G22KT 1/2SM +TSRA BR BKN007 OVC015CB 19/16 A2993 RMK ..." 
            if (currElem < elems.Length && elems[currElem] == "AUTO")
                currElem++; // in case no wind, then AUTO appears to indicate only auto stations

            if (currElem < elems.Length && elems[currElem] == "COR") // 20 May 18
                currElem++;
            if (currElem >= elems.Length) return "DATETIME expected";

            if (!Date.Parse(elems[currElem++])) return "datetime parse error";

            if (currElem < elems.Length && elems[currElem] == "AUTO") // in case no wind, then AUTO appears to indicate only auto stations, ex XK KEND
                currElem++;

            if (currElem < elems.Length && elems[currElem] == "COR") // 20 May 2018
                currElem++;

            // "NIL" ends the report as a success, with only station and date set.
            if (currElem < elems.Length && elems[currElem] == "NIL")
                return null;

            if (currElem >= elems.Length) return "Surface winds expected";

            if (!SurfaceWind.Parse(elems[currElem++])) return "Surface winds parse error (" + elems[currElem - 1] + ")";
            // example: "VRB15G25KT 
            //           34015G28KT 290V040" 2 parts: 34015G28, variety. V=variety

            if (currElem < elems.Length && SurfaceWind.ParseVariety(elems[currElem])) currElem++;

            // A fresh instance per group, because each parsed one is stored in the list by
            // reference.
            var windsAloft = new WindsAloft();
            while (currElem < elems.Length && windsAloft.Parse(elems[currElem]))
            {
                WindsAlofts.Add(windsAloft);
                currElem++;
                if (currElem < elems.Length && windsAloft.ParseVariety(elems[currElem]))
                    currElem++;

                windsAloft = new WindsAloft();
            }

            // CAVOK right after the winds is skipped and parsing continues.
            if (currElem < elems.Length && elems[currElem] == "CAVOK")
                currElem++;

            //VISIBILITY
            var visibility = new Visibility();
            while (currElem < elems.Length && visibility.Parse(elems[currElem]))
            {
                // example: "KSFO 010056Z 23009KT 2 1/2SM"(2 parts: 2, 1/2) 
                Visibilities.Add(visibility);
                visibility = new Visibility();
                currElem++;
            }

            // CAVOK after a visibility group is skipped and parsing continues.
            while (currElem < elems.Length && elems[currElem] == "CAVOK")
                currElem++;


            //RVR VISIBILITY
            var rvr = new RVR();
            while (currElem < elems.Length && rvr.Parse(elems[currElem]))
            {
                // example: "KSFO 010056Z 23009KT 2 1/2SM (R28L/2600FT)", "R1C 3300 3500FT" etc
                Rvr.Add(rvr);
                rvr = new RVR();
                currElem++;
            }

            //CONDITION CODE/LEVEL
            var condition = new Condition();
            // Stops at the first token Condition rejects. Everything after that point is tried
            // only as a later group, never as weather.
            while (currElem < elems.Length && condition.Parse(elems[currElem]))
            {
                // example: "KBOI 021753Z 31009KT 5/16SM -DZ HZ (FG, -DZ, FG<RA etc etc)"
                Conditions.Add(condition);
                condition = new Condition();
                currElem++;
            }

            //PARTIAL OBSCURATION
            var obscuration = new PartialObscuration();
            if (currElem < elems.Length && obscuration.Parse(elems[currElem]))
            {
                // example: "KBVO 251353Z AUTO 25014KT 10SM FEW000/// BKN035 01/M02 A3011 RMK AO2 SLP195"
                PartialObscuration = obscuration;
                currElem++;
            }

            //SKY CONDITION
            if ((currElem < elems.Length && elems[currElem] == "SKC") ||
                (currElem < elems.Length && elems[currElem] == "CLR")) // 20 may 18 for the custom msfs CLR code
            {
                currElem++; // these are valid sky conditions when "clouds = none"
            }
            else
            {
                var skyCondition = new SkyCondition();
                while (currElem < elems.Length && skyCondition.Parse(elems[currElem]))
                {
                    // example: "KBOI 021753Z 31009KT 5/16SM -DZ HZ SKC"
                    SkyConditions.Add(skyCondition);
                    skyCondition = new SkyCondition();
                    currElem++;
                }

                // Only the first weather group is embedded, and only in the lowest listed layer.
                if (Conditions.Count > 0 && SkyConditions.Count > 0) // 09 Nov 09
                    SkyConditions[0].Embed(Conditions[0]);
            }

            while (currElem < elems.Length && elems[currElem] == "CAVOK") // 06 Nov 08
                currElem++;

            //TEMPERATURE & DEWPOINT
            var temp = new Temperature();
            while (currElem < elems.Length && temp.Parse(elems[currElem]))
            {
                // example: "KUSA 040153Z 03009KT 10SM FEW045 04/M08 A3003 RMK" 
                Temperatures.Add(temp);
                temp = new Temperature();
                currElem++;
            }

            //ALTIMETER SETTING
            if (currElem < elems.Length && Altimeter.Parse(elems[currElem]))
                currElem++;


            //there could be "@@@  270 46 9000 275 30"
            if (currElem < elems.Length && elems[currElem] == "@@@")
            {
                currElem++;
                while (currElem + 4 < elems.Length)
                {
                    // @@@ = Movement of a tropical cyclone is next five groups.
                    // dddfff contains direction and speed of movement. The following four groups indicate latitude and longitude of the position and the maximum wind associated with it.
                    // Latitude is reported in degrees and tenths of degrees north (N) or south (S). Longitude is reported in degrees and tenths of degrees east (E) or west (W).
                    // example: @@@ 270 46 9000 275 30
                    // <@@@ 31030 2340N07000W 260 3000 18550
                    // <@@@ 33012 2740N07000W 290
                    var s = "@@@ " + elems[currElem] + " " + elems[currElem + 1] + " " + elems[currElem + 2] + " " +
                            elems[currElem + 3] + " " +
                            elems[currElem + 4];

                    var wa = new WindsAloft();
                    if (wa.Parse(s))
                    {                                                                                           
                        // Entries with the same direction and speed as an existing wind aloft are
                        // dropped.
                        var dup = false;
                        foreach (var w in WindsAlofts)
                            if (w.Direction == wa.Direction && w.SpeedKts == wa.SpeedKts)
                                dup = true;

                        if (!dup)
                            WindsAlofts.Add(wa);
                    }

                    currElem += 5;
                }
            }

            return null;
        }

        /// <summary>
        /// Icing of the highest layer strictly below alt, or None when no layer is lower.
        /// </summary>
        public SkyCondition.IcingEnum currentIcing(double alt)
        {
            if (SkyConditions.Count == 0) return SkyCondition.IcingEnum.None;

            return SkyConditions.OrderByDescending(s => s.Altitude).FirstOrDefault(s => s.Altitude < alt)?.Icing ??
                   SkyCondition.IcingEnum.None;
        }

        #endregion

        #region Metar Serializing

        public virtual string ToString(MetarFormat format)
        {
            var sb = new StringBuilder();

            sb.Append(Station.ToString(format)).Append(" ");
            // Always writes "METAR", even when the report was a SPECI.
            sb.Append("METAR ");
            sb.Append(Date.ToString(format)).Append(" ");

            sb.Append(SurfaceWind.ToString(format)).Append(" ");

            // Winds aloft are written only in Full format; other formats keep at most one
            // visibility group.
            if (format == MetarFormat.Full)
                WindsAlofts.ForEach(w => sb.Append(w.ToString(format)).Append(" "));

            for (var i = 0; i < Visibilities.Count; i++)
            {
                // FS2004 does not support 2 visibility indications

                if (format != MetarFormat.Full && i > 0)
                    break;

                var v = Visibilities[i];
                sb.Append(v.ToString(format)).Append(" ");
            }

            Rvr.ForEach(r => sb.Append(r.ToString(format)).Append(" "));
            Conditions.ForEach(c => sb.Append(c.ToString(format)).Append(" "));

            if (PartialObscuration != null)
                sb.Append(PartialObscuration.ToString(format)).Append(" ");

            var sky = false;
            foreach (var s in SkyConditions)
            {
                var str = s.ToString(format, Station.Elevation);
                if (string.IsNullOrEmpty(str)) continue;
                
                sky = true;
                sb.Append(str).Append(" ");
            }

            // With no layer producing text, writes "SKC" so the sky group is never absent.
            if (!sky)
                sb.Append("SKC ");

            foreach (var t in Temperatures)
            {
                // FS2004 does not support 2 temperature indications
                if (format != MetarFormat.Full && t.AltitudeFt is int af && af != 0)
                    continue;

                sb.Append(t.ToString(format)).Append(" ");
            }

            sb.Append(Altimeter.ToString(format));

            return sb.ToString();
        }

        #endregion
    }
}
