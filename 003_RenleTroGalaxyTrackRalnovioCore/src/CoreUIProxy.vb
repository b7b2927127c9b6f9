' Client side of a duplex WCF contract. CoreUIClient builds on DuplexClientBase, which needs a
' callback InstanceContext in every constructor, and passes each ICoreUIService operation straight
' to the generated Channel. CoreUICallbackHandler implements the callback contract;
' server-initiated calls arrive on it and are re-raised as shared events. Results flow back from
' the channel to the caller, and pushed notifications flow into those events. No call adds error
' handling, so communication and fault exceptions from the channel reach the caller unchanged.
#Region " Imports "

Imports System.ServiceModel

Imports RenleTro.Logger

#End Region

Public Class CoreUIClient
    Inherits DuplexClientBase(Of ICoreUIService)
    Implements ICoreUIService

    ''' <summary>
    ''' The InstanceContext should wrap an object implementing ICoreUIServiceEvents, such as
    ''' CoreUICallbackHandler, because the base class dispatches incoming callbacks to it.
    ''' </summary>
    Public Sub New(ByVal callbackInstance As InstanceContext)
        MyBase.New(callbackInstance)
    End Sub

    ''' <summary>
    ''' Looks up the named client endpoint in the application configuration for its binding and
    ''' address.
    ''' </summary>
    Public Sub New(ByVal callbackInstance As InstanceContext, ByVal endpointConfigurationName As String)
        MyBase.New(callbackInstance, endpointConfigurationName)
    End Sub

    ''' <summary>
    ''' Takes the binding from the named configuration endpoint but replaces its address with the
    ''' given one.
    ''' </summary>
    Public Sub New(ByVal callbackInstance As InstanceContext, ByVal endpointConfigurationName As String, ByVal remoteAddress As String)
        MyBase.New(callbackInstance, endpointConfigurationName, remoteAddress)
    End Sub

    Public Sub New(ByVal callbackInstance As InstanceContext, ByVal endpointConfigurationName As String, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(callbackInstance, endpointConfigurationName, remoteAddress)
    End Sub

    ''' <summary>
    ''' Sets both binding and address in code, so no configuration entry is needed.
    ''' </summary>
    Public Sub New(ByVal callbackInstance As InstanceContext, ByVal binding As System.ServiceModel.Channels.Binding, ByVal remoteAddress As System.ServiceModel.EndpointAddress)
        MyBase.New(callbackInstance, binding, remoteAddress)
    End Sub

    ''' <summary>
    ''' Each member below forwards its arguments and result through Channel without changing them.
    ''' </summary>
    Public Sub Subscribe() Implements ICoreUIService.Subscribe
        Channel.Subscribe()
    End Sub

    Public Sub Unsubscribe() Implements ICoreUIService.Unsubscribe
        Channel.Unsubscribe()
    End Sub

    Public Function GetVersion() As String Implements ICoreUIService.GetVersion
        Return Channel.GetVersion()
    End Function

    Public Function GetAllStations() As List(Of StationInfo) Implements ICoreUIService.GetAllStations
        Return Channel.GetAllStations()
    End Function

    Public Function UpdateStationList() As Boolean Implements ICoreUIService.UpdateStationList
        Return Channel.UpdateStationList()
    End Function

    Public Function GetServiceStatuses() As List(Of ServiceStatus) Implements ICoreUIService.GetServiceStatuses
        Return Channel.GetServiceStatuses
    End Function

    Public Function GetStationList() As List(Of StationMaster) Implements ICoreUIService.GetStationList
        Return Channel.GetStationList
    End Function

    Public Function UpdateStation(ByVal StnMaster As StationMaster) As Boolean Implements ICoreUIService.UpdateStation
        Return Channel.UpdateStation(StnMaster)
    End Function

    Public Function InsertStation(ByVal StnMaster As StationMaster) As Boolean Implements ICoreUIService.InsertStation
        Return Channel.InsertStation(StnMaster)
    End Function

    Public Function DeleteStation(ByVal LineNumber As String) As Boolean Implements ICoreUIService.DeleteStation
        Return Channel.DeleteStation(LineNumber)
    End Function

    Public Function SetLogLevel(ByVal Level As LogLevel) As Boolean Implements ICoreUIService.SetLogLevel
        Return Channel.SetLogLevel(Level)
    End Function

End Class

''' <summary>
''' The events are Shared, so a subscriber attaches once at class level and receives callbacks
''' delivered to any handler instance. It does not need a reference to the instance placed in the
''' InstanceContext.
''' </summary>
Public Class CoreUICallbackHandler
    Implements ICoreUIServiceEvents

#Region "Event Delegates"

    Public Shared Event ServiceStateStateChanged As ServiceStateChangedDelegate
    Public Shared Event StationEvent As StationChangedDelegate

#End Region

#Region "Event Handler Functions"

    ''' <summary>
    ''' Re-raises under the event name ServiceStateStateChanged; if no handler is attached,
    ''' RaiseEvent does nothing.
    ''' </summary>
    Public Sub ServiceStateChanged(ByVal DBStatus As ServiceStatus) Implements ICoreUIServiceEvents.ServiceStateChanged
        RaiseEvent ServiceStateStateChanged(DBStatus)
    End Sub

    ''' <summary>
    ''' Passes the event type and station info to StationEvent subscribers unchanged.
    ''' </summary>
    Public Sub StationChanged(ByVal EventType As StationEventType, ByVal StnInfo As StationInfo) Implements ICoreUIServiceEvents.StationChanged
        RaiseEvent StationEvent(EventType, StnInfo)
    End Sub

#End Region

End Class
