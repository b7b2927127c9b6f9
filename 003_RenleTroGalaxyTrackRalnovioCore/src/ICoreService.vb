' Defines a WCF service contract for stations to authenticate, report status, look up and log
' orders, and query tag data, plus a client proxy and the activation token it sends. CoreClient
' lets ClientBase build a channel for ICoreService, and each of its methods forwards its arguments
' to that channel and returns the reply unchanged. AuthenticateStation takes an ActivationToken,
' and GetVersion takes nothing. The other five operations all take an AuthToken string as their
' first argument.
Imports RenleTro.RFID.EPCglobal.Gen2TagData
Imports System.Runtime.Serialization
Imports RenleTro.GS1

<ServiceContract>
Public Interface ICoreService
    <OperationContract>
    Function AuthenticateStation(ActToken As ActivationToken) As CoreAuthResponse
    <OperationContract>
    Function GetVersion() As String
    <OperationContract>
    Sub StationLogOff(AuthToken As String)

    <OperationContract>
    Function GetOrderInformation(AuthToken As String, CustomerOrderNo As String) As CoreOrderResponse
    <OperationContract>
    Function LogOrderFulfillment(AuthToken As String, Order As GalaxyOrder) As CoreResponse

    <OperationContract>
    Function SetStationStatus(AuthToken As String, Status As StationStatus) As CoreResponse
    <OperationContract>
    Function GetTagInfo(AuthToken As String, TagTID As String) As TagInfoResponse

End Interface

''' <summary>
''' The proxy keeps no state of its own. Faults and communication errors raised by the channel reach
''' the caller, because no method catches them.
''' </summary>
Public Class CoreClient
    Inherits System.ServiceModel.ClientBase(Of ICoreService)
    Implements ICoreService

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' The name selects an endpoint element in the application configuration, which supplies the
    ''' binding and address.
    ''' </summary>
    Public Sub New(endpointConfigurationName As String)
        MyBase.New(endpointConfigurationName)
    End Sub

    ''' <summary>
    ''' The given address replaces the one in the named configuration endpoint, while the binding
    ''' still comes from configuration.
    ''' </summary>
    Public Sub New(endpointConfigurationName As String, remoteAddress As String)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub

    Public Sub New(endpointConfigurationName As String, remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(endpointConfigurationName, remoteAddress)
    End Sub

    ''' <summary>
    ''' Binding and address are given in code, so this overload needs no configuration entry.
    ''' </summary>
    Public Sub New(binding As System.ServiceModel.Channels.Binding, remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(binding, remoteAddress)
    End Sub

    Public Sub StationLogOff(AuthToken As String) Implements ICoreService.StationLogOff
        MyBase.Channel.StationLogOff(AuthToken)
    End Sub

    Public Function GetVersion() As String Implements ICoreService.GetVersion
        Return MyBase.Channel.GetVersion()
    End Function

    Public Function AuthenticateStation(ActToken As ActivationToken) As CoreAuthResponse Implements ICoreService.AuthenticateStation
        Return MyBase.Channel.AuthenticateStation(ActToken)
    End Function

    Public Function GetOrderInformation(AuthToken As String, CustomerOrderNo As String) As CoreOrderResponse Implements ICoreService.GetOrderInformation
        Return MyBase.Channel.GetOrderInformation(AuthToken, CustomerOrderNo)
    End Function

    Public Function LogOrderFulfillment(AuthToken As String, Order As GalaxyOrder) As CoreResponse Implements ICoreService.LogOrderFulfillment
        Return MyBase.Channel.LogOrderFulfillment(AuthToken, Order)
    End Function

    Public Function SetStationStatus(AuthToken As String, Status As StationStatus) As CoreResponse Implements ICoreService.SetStationStatus
        Return MyBase.Channel.SetStationStatus(AuthToken, Status)
    End Function

    Public Function GetTagInfo(AuthToken As String, TagTID As String) As TagInfoResponse Implements ICoreService.GetTagInfo
        Return MyBase.Channel.GetTagInfo(AuthToken, TagTID)
    End Function

End Class

''' <summary>
''' Under DataContract serialization only the two DataMember fields travel over the wire.
''' </summary>
<DataContract()>
<Serializable()>
Public Class ActivationToken
    <DataMember()>
    Public Key As String
    <DataMember()>
    Public SoftwareVersion As String

    Public Sub New()

    End Sub

    Public Sub New(ActivationKey As String, SoftwareVersion As String)
        Me.New()
        Me.Key = ActivationKey
        Me.SoftwareVersion = SoftwareVersion
    End Sub

    ''' <summary>
    ''' A token built with "K" and "V" returns "Key: K SoftwareVersion: V".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Format("Key: {0} SoftwareVersion: {1}", Key, SoftwareVersion)
    End Function
End Class
