/*
 * Supplies the fixed list of extra types the data contract serializer must know, so that values
 * typed as object, such as SdkTuple items, can carry these runtime types. Its signature is the
 * method form that WCF's ServiceKnownType and KnownType attributes can name.
 */
using System;
using System.Collections.Generic;
using System.Reflection;

namespace GalveVio
{
    internal static class SdkKnownTypesProvider
    {
        /// <summary>
        /// The provider argument is ignored, so every call yields the same sequence, produced
        /// lazily by yield return.
        /// </summary>
        public static IEnumerable<Type> GetKnownTypes(ICustomAttributeProvider provider)
        {
            yield return typeof(SdkTuple[]);
            yield return typeof(SdkTuple);
            yield return typeof(RepositionData);
            yield return typeof(StableRepositionData);
            yield return typeof(RepositionLatLonHeadingData);
            yield return typeof(FlightData);
            yield return typeof(CameraPov);
            yield return typeof(ViewCommand);
            yield return typeof(AircraftStateType);
            yield return typeof(ControlLoadingDeviceStateType);
            yield return typeof(bool[]);
            yield return typeof(double[]);
            yield return typeof(double?[]);
            yield return typeof(double[][]);
            yield return typeof(double?[][]);
            yield return typeof(float[]);
            yield return typeof(int[]);
            yield return typeof(string[]);
            yield return typeof(LatLng);
            yield return typeof(int?);
        }
    }
}
