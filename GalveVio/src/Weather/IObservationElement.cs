namespace GalveVio.Weather
{
    /// <summary>One group of a METAR observation.</summary>
    public interface IObservationElement
    {
        /// <summary>Reads the group; false when the text is no such group.</summary>
        bool Parse(string element);

        string ToString(MetarFormat format);
    }
}

namespace GalveVio.Messaging
{
    // Imported by several weather elements; it holds no type they use.
}
