using System.Runtime.Serialization;

namespace GalveVio.Weather
{
    /// <summary>
    /// A surface winds condition.
    /// </summary>
    [DataContract]
    public class SurfaceWind : Wind
    {
        /// <summary>
        /// The wind shear extension key.
        /// </summary>
        public const string EXTENSION_KEY = "D";

        /// <summary>
        /// Wind shear depth.
        /// </summary>
        [DataMember]
        public int Depth
        {
            // The shear depth is stored in the base Wind's Extension field.
            get => Extension;
            set => Extension = value;
        }

        /// <summary>
        /// SurfaceWind Constructor.
        /// </summary>
        public SurfaceWind()
        {
            // The default depth applies until Parse or the setter overrides it.
            Extension = 305; // Default shear depth.
        }
    }
}
