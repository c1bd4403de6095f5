/*
 * Data contract with the host, port, active flag and application data path of an ActiveSky
 * instance.
 */
using System.Runtime.Serialization;

namespace GalveVio.Weather
{
    [DataContract]
    public class ActiveSkyInfo
    {
        [DataMember]
        public string Host { get; set; }

        [DataMember]
        public int Port { get; set; }

        [DataMember]
        public bool IsActive { get; set; }

        [DataMember]
        public string AppDataPath { get; set; }
    }
}
