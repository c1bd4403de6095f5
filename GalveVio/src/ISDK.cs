/*
 * Declares the duplex WCF contract with the GalbeRia system. ISDK holds the request-reply calls
 * the client makes, and ISDKCallback holds the pushes the server sends back. Both resolve extra
 * serializable types through SdkKnownTypesProvider.GetKnownTypes, so parameters and results typed
 * object can carry DataRef values such as enums or weather types. DataRefs are named only at
 * registration and are addressed by an integer channel afterwards, in writes and in pushed updates
 * alike.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.ServiceModel;
using GalveVio.Weather;

namespace GalveVio
{
    /// <summary>
    /// The SDK service of the GalbeRia system at net.tcp://HOST:8082/SDK. Duplex: the server calls
    /// back through ISDKCallback on the session that Subscribe opened.
    /// </summary>
    [ServiceContract(SessionMode = SessionMode.Required, CallbackContract = typeof(ISDKCallback))]
    [ServiceKnownType("GetKnownTypes", typeof(SdkKnownTypesProvider))]
    public interface ISDK
    {
        /// <summary>Returns false when the server does not speak this SDK version.</summary>
        [OperationContract] bool Subscribe(uint version);
        /// <summary>
        /// The channel is an integer the client picks; WriteDataRef and UpdateDataRefValue use it,
        /// not the name, to identify the DataRef. The interval is the minimum spacing of pushes in
        /// milliseconds.
        /// </summary>
        [OperationContract] bool RegisterDataRef(string name, int channel, int interval);
        /// <summary>Null for an unknown name.</summary>
        [OperationContract] object ReadDataRef(string name);
        /// <summary>
        /// The value's runtime type must match the DataRef's reported type and be a known type, so
        /// the example converts its text with Convert.ChangeType to the type of the last pushed
        /// value.
        /// </summary>
        [OperationContract] bool WriteDataRef(int channel, object value);
        /// <summary>
        /// The dataType field is the .NET type name, such as "Int32" for mcp.altitude in the tests.
        /// </summary>
        [OperationContract] DataRefDescription[] getAllDescriptions();
        /// <summary>
        /// The tests follow these commands through the controlloading.state DataRef: Started, then
        /// Connected, Initialized and finally Stopped.
        /// </summary>
        [OperationContract] void StartBrunnerControlLoadingService();
        [OperationContract] void StopBrunnerControlLoadingService();
        [OperationContract] void BrunnerControlLoadingConnectSimulation();
        [OperationContract] void BrunnerControlLoadingDisconnectSimulation();
        [OperationContract] void BrunnerControlLoadingSendIntializedCommand();
        [OperationContract] void BrunnerControlLoadingSendFaultResetCommand();
        [OperationContract] void BrunnerControlLoadingSendStopCommand();
        [OperationContract] void setSDKPriorityMode(bool priority);
        [OperationContract] LicensingInfo GetLicensingInfo();
        /// <summary>
        /// The returned int is the id that resetArmedFailure takes and that PushArmedFailures
        /// reports. Only FailureCondition.seconds is a DataMember, so the delay reaches the server
        /// only after setSeconds has copied it into seconds.
        /// </summary>
        [OperationContract] int createArmedFailure(string[] failureIds, FailureCondition condition);
        [OperationContract] void resetArmedFailure(int id);
        /// <summary>
        /// The tests see the intruder arrive as a pushAiTrafficAdded callback rather than in the
        /// result.
        /// </summary>
        [OperationContract] bool createTCASConflict(int distance, int verticalSeparation, int bearing);
        /// <summary>
        /// Returns false while a windshear is already armed; clearWindshear disarms it.
        /// </summary>
        [OperationContract] bool createWindshear(bool earlyDetection, int passingAltitude);
        [OperationContract] bool windshearArmed();
        [OperationContract] void clearWindshear();
        /// <summary>
        /// The requestId is echoed in each pushWeather. With periodic set, pushes repeat at the
        /// rate set by setWeatherDynamicUpdateRate until unsubscribeWeather is called with the same
        /// id.
        /// </summary>
        [OperationContract] void subscribeWeather(string requestId, string station, bool periodic);
        [OperationContract] void unsubscribeWeather(string requestId);
        [OperationContract] void setWeather(Observation observation);
        [OperationContract] void setWeatherTheme(string weatherTheme);
        [OperationContract] void setWeatherDynamicUpdateRate(uint rate);
        [OperationContract] void createAiTraffic(RepositionData repositionData, string aircraftTitle);
        [OperationContract] void removeAiTraffic(uint id);
        [OperationContract] void removeAllCreatedAiTraffic();
        /// <summary>
        /// The tests expect false for a pitch of 120 and true for 30 with a roll of -60.
        /// </summary>
        [OperationContract] bool setUnusualAttitude(float pitch, float roll);
        [OperationContract] MainDatabaseInfo GetMainDatabaseInfo();
        /// <summary>
        /// The caller owns and must read the returned stream; the tests copy it to get the raw
        /// database bytes.
        /// </summary>
        [OperationContract] Stream DownloadMainDatabase();
        [OperationContract] Stream DownloadMainDatabaseXml();
        /// <summary>
        /// Returns text that restoreFMS accepts; the tests find "fms.origin=EDDF" in it and restore
        /// an edited copy.
        /// </summary>
        [OperationContract] string storeFMS();
        [OperationContract] void restoreFMS(string state);
        [OperationContract] void uplink(string messageData);
        [OperationContract] void SetATISMessage(string icao, string metar, string rwy, string approach);
        [OperationContract] void SetActiveSkyWeatherMode(WeatherModeType weatherMode, DateTime? historicDate);
        [OperationContract] string GetActiveSkyNewUniqueId();
        [OperationContract] bool DoesActiveSkyIdExistAlready(string id);
        [OperationContract] bool IsActiveSkyAnyWeatherEffectSent();
        [OperationContract] void AddActiveSkyWeatherEffect(WeatherEffect weatherEffect);
        [OperationContract] List<WeatherEffect> GetActiveSkyActiveWeatherEffects();
        [OperationContract] void SendActiveSkyWeatherEffect(WeatherEffect weatherEffect);
        [OperationContract] void RemoveActiveSkyWeatherEffect(WeatherEffect weatherEffect);
        [OperationContract] bool IsActiveSkyEnabled();
        [OperationContract] bool IsActiveSkyRunning();
    }

    /// <summary>
    /// Pushes from the server. All are one-way, so the server never waits for the client's
    /// handlers.
    /// </summary>
    [ServiceKnownType("GetKnownTypes", typeof(SdkKnownTypesProvider))]
    public interface ISDKCallback
    {
        /// <summary>
        /// Keys are the channels given to RegisterDataRef, and values are the current DataRef
        /// values.
        /// </summary>
        [OperationContract(IsOneWay = true)] void UpdateDataRefValue(Dictionary<int, object> updates);
        [OperationContract(IsOneWay = true)] void PushArmedFailures(ArmedFailureData[] data);
        [OperationContract(IsOneWay = true)] void pushAllFailures(Failure[] failures);
        /// <summary>
        /// The requestId is the one passed to subscribeWeather, which lets periodic and one-off
        /// subscriptions be told apart.
        /// </summary>
        [OperationContract(IsOneWay = true)] void pushWeather(string requestId, Observation observation);
        [OperationContract(IsOneWay = true)] void pushAiTrafficAdded(AiTrafficObject aiTrafficObject);
        /// <summary>
        /// The id matches AiTrafficObject.Id from an earlier pushAiTrafficAdded.
        /// </summary>
        [OperationContract(IsOneWay = true)] void pushAiTrafficRemoved(uint id);
        [OperationContract(IsOneWay = true)] void PushNewMainDatabase(MainDatabaseInfo dbInfo);
        [OperationContract(IsOneWay = true)] void PushActiveSkyIfEnabled(bool isActive);
        [OperationContract(IsOneWay = true)] void PushActiveSkyWeatherMode(WeatherModeType weatherMode);
        [OperationContract(IsOneWay = true)] void PushDownlink(string messagedata);
        [OperationContract(IsOneWay = true)] void PushDatabaseBuilderAction(DatabaseBuilderAction databaseBuilderCurrentAction);
    }
}
