' Defines a duplex WCF service contract and a client for it. Connect builds a channel factory over
' an unsecured TCP binding with a callback instance, opens a channel, stores the port and mode,
' and returns the server's Subscribe result. efisGetRange reads a DataRef through that same
' channel, so it returns a value only after Connect has created the channel.
Imports System.ServiceModel

''' <summary>
''' A duplex callback contract needs a sessionful channel, which SessionMode.Required enforces.
''' </summary>
<ServiceContract(Name:="ISDK", Namespace:="http://tempuri.org/", SessionMode:=SessionMode.Required, CallbackContract:=GetType(ISDKCallback))> _
Public Interface ISDK
    <OperationContract()>
    Function Subscribe() As Boolean

    ''' <summary>
    ''' The explicit Name lets this overload exist, since WCF cannot expose two operations with the
    ''' same name.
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

    <OperationContract(IsOneWay:=True)>
    Sub pushAllFailures(failures As Failure())
End Interface
Public Enum PilotRole
    Captain
    FirstOfficer
End Enum

''' <summary>
''' Client of the GalbeRia SDK over the contract above, at net.tcp://127.0.0.1:8082/SDK. Connect
''' subscribes for one panel mode ("mcdu" or "efis"); efisGetRange reads the EFIS range DataRef.
''' </summary>
Public Class GalbeRiaSdkClient
    Private Const EFIS_RANGE_DATAREF As String = "efis.range"
    Private fobjSdk As ISDK

    Public Property ComPort As String
    Public Property Mode As String

    Public Function Connect(lstrComPort As String, lstrMode As String) As Boolean
        Try
            ' Any exception from channel creation or Subscribe is logged and turned into False.
            Dim lobjFactory As New DuplexChannelFactory(Of ISDK)(New InstanceContext(New GalbeRiaCallback()), New NetTcpBinding(SecurityMode.None), "net.tcp://127.0.0.1:8082/SDK")
            fobjSdk = lobjFactory.CreateChannel()
            ComPort = lstrComPort
            Mode = lstrMode
            Return fobjSdk.Subscribe()
        Catch ex As Exception
            WriteLog("[WCF] " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' -1 when not connected or the DataRef has no value.
    ''' </summary>
    Public Function efisGetRange() As Integer
        Dim lobjValue = fobjSdk?.ReadDataRef(EFIS_RANGE_DATAREF)
        ' CInt throws if the returned object cannot convert to Integer.
        Return If(lobjValue Is Nothing, -1, CInt(lobjValue))
    End Function
End Class
