namespace GalveVio
{
    public enum AircraftStateType { Unknown, OnGround, Airborne }

    /// <summary>State of the control-loading service, as a DataRef value.</summary>
    public enum ControlLoadingDeviceStateType { Stopped, Started, Connected, Initialized }

    public enum WeatherModeType { RealTime, Historic, Manual }

    public enum DatabaseBuilderAction { None, Building }

    public enum ReasonOfDbUnavailability
    {
        None,
        BuildingOfDbInProgress,
        NoDatabaseFilesPresent,
        NavDataUpdating,
        MissingDatabaseNodeOnXml,
        AvailableElementValueNotValid,
        VersionElementValueNotValid,
        TimestampElementValueNotValid,
        FilenameElementValueNotValid,
        HashElementValueNotValid,
        ReasonOfDbUnavailabilityElementValueNotValid,
        ServiceUnavailable,
        InvalidFileSize,
        SchemaElementValueNotValid
    }

    public enum WeatherEffectType { Thunderstorm, Turbulence, Windshear, Icing }

    /// <summary>Whether a weather effect is placed by Latitude/Longitude or by Bearing/Distance from the aircraft.</summary>
    public enum WeatherEffectLocationType { LatLon, BearingDistance }

    /// <summary>
    /// Metar: plain METAR text. Full: every group, with the extension groups after '&amp;' and the
    /// winds aloft. GalbeRiaExtended: the extension groups, station elevation and raw cloud
    /// altitudes, but one visibility, the surface temperature only and no winds aloft.
    /// </summary>
    public enum MetarFormat { Metar, Full, GalbeRiaExtended }
}
