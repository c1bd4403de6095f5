Imports System.ServiceModel

''' <summary>
''' A duplex callback contract needs a session, hence SessionMode.Required.
''' </summary>
<ServiceContract(Name:="ISDK", Namespace:="http://tempuri.org/", SessionMode:=SessionMode.Required, CallbackContract:=GetType(ISDKCallback))> _
Public Interface ISDK
    <OperationContract()>
    Function Subscribe() As Boolean

    ''' <summary>
    ''' WCF rejects two operations with one name, so this overload is exposed as SubscribeV2.
    ''' </summary>
    <OperationContract(Name:="SubscribeV2")>
    Function Subscribe(version As Integer) As Boolean

    <OperationContract()>
    Function ReadDataRef(name As String) As Object

    <OperationContract()>
    Function RegisterDataRef(name As String, channel As Integer, interval As Integer) As Boolean
End Interface

<ServiceContract(Name:="ISDKCallback", Namespace:="http://tempuri.org/")>
Public Interface ISDKCallback
    <OperationContract()>
    Sub UpdateDataRefValue(updates As Dictionary(Of Integer, Object))

    ''' <summary>
    ''' One-way, so the service does not wait for this handler.
    ''' </summary>
    <OperationContract(IsOneWay:=True)>
    Sub pushAllFailures(failures As Failure())
End Interface
Public Enum PilotRole
    Captain
    FirstOfficer
End Enum
