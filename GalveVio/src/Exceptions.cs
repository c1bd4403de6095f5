/*
 * Exceptions the GalbeRia client raises: the server refuses the SDK version, there is no
 * connection (optionally wrapping the error that caused it), or the server does not know a DataRef
 * name.
 */
using System;

namespace GalveVio
{
    public class VersionMismatchException : Exception
    {
        public VersionMismatchException(uint version) : base("The GalbeRia system does not support SDK version " + version) { }
    }

    public class NotConnectedException : Exception
    {
        public NotConnectedException() : base("Not connected to the GalbeRia system") { }
        public NotConnectedException(Exception innerException) : base("Not connected to the GalbeRia system", innerException) { }
    }

    public class DataRefNotFoundException : Exception
    {
        public DataRefNotFoundException() : base("DataRef not found") { }
    }
}
