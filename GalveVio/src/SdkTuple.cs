/*
 * A serializable pair of object-typed values whose runtime types must appear among the known types
 * to cross the channel.
 */
using System.Runtime.Serialization;

namespace GalveVio
{
    [DataContract]
    public class SdkTuple
    {
        [DataMember]
        public object Item1 { get; set; }
        [DataMember]
        public object Item2 { get; set; }

        public SdkTuple(object item1, object item2)
        {
            Item1 = item1;
            Item2 = item2;
        }
    }
}
