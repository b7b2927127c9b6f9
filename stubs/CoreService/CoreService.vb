' Stands in for the Core WCF service: hosts 003's own ICoreService over net.tcp (security mode None)
' and answers from CoreData.xml in its folder. It keeps what the station sends it.
Imports System.IO

<ServiceBehavior(InstanceContextMode:=InstanceContextMode.Single, ConcurrencyMode:=ConcurrencyMode.Multiple)>
Public Class CoreService
    Implements ICoreService

    ''' <summary>
    ''' The station's subscription. It is never paid here: only a test's own call sets it.
    ''' </summary>
    Public Shared Property Subscribed As Boolean

    Private ReadOnly m_Orders As New Dictionary(Of String, RalnovioOrder)
    Private ReadOnly m_Tags As New Dictionary(Of String, TagInfo)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly m_Sessions As New Dictionary(Of String, ActivationToken)
    Private m_Host As ServiceHost

    ''' <summary>What the station sent: logins, fulfilled orders, station states and log-offs, in order.</summary>
    Public ReadOnly Logins As New List(Of ActivationToken)
    Public ReadOnly Fulfillments As New List(Of GalaxyOrder)
    Public ReadOnly StatusReports As New List(Of StationStatus)
    Public ReadOnly LogOffs As New List(Of ActivationToken)

    Public Sub New()
        Dim doc = XDocument.Load(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CoreData.xml"))
        For Each o In doc.Root.Elements("Order")
            Dim order As New RalnovioOrder With {.OrderNumber = o.@OrderNumber, .PickListNumber = CInt(o.@PickListNumber),
                .PickDate = CDate(o.Attribute("PickDate")), .CustomerNumber = CInt(o.@CustomerNumber), .CustomerName = o.@CustomerName}
            For Each i In o.Elements("Item")
                order.ItemList.Add(New RalnovioItem With {.ItemNumber = i.@ItemNumber, .Description = i.@Description,
                    .ItemUPC = CULng(i.@ItemUPC), .SequenceNumber = CInt(i.@SequenceNumber), .PickQty = CDbl(i.Attribute("PickQty")),
                    .UserID = i.@UserID, .RFIDFlag = CChar(i.@RFIDFlag), .RFStatus = CChar(i.@RFStatus)})
            Next
            m_Orders.Add(order.OrderNumber, order)
        Next
        For Each t In doc.Root.Elements("Tag")
            Dim order = m_Orders(t.@Order)
            Dim item = order.ItemList.First(Function(i) i.ItemNumber = t.@Item)
            m_Tags.Add(t.@TID, New TagInfo With {.TagTID = t.@TID, .EPCData = t.@EPC, .ScanDate = CDate(t.Attribute("ScanDate")),
                .StationName = t.@StationName, .CustOrderNumber = CInt(order.OrderNumber), .PickListNumber = order.PickListNumber,
                .RFCUSNO = order.CustomerNumber, .RFCUSNM = order.CustomerName, .RFPCKLST = order.PickListNumber.ToString(),
                .RFPCKDTE = order.PickDate, .ItemNumber = item.ItemNumber, .ItemDescription = item.Description,
                .RFITMSEQ = item.SequenceNumber, .RFPCKQTY = item.PickQty.ToString(), .RFUSERID = item.UserID,
                .RFIDFLAG = item.RFIDFlag, .RFSTATUS = item.RFStatus, .RFUPC = item.ItemUPC.ToString("D14")})
        Next
    End Sub

    ''' <summary>Listens at Address (net.tcp, security mode None), on the loopback interface only.</summary>
    Public Sub Start(Address As String)
        m_Host = New ServiceHost(Me)
        m_Host.AddServiceEndpoint(GetType(ICoreService), New NetTcpBinding(SecurityMode.None), Address,
                                  New UriBuilder(Address) With {.Host = Net.IPAddress.Loopback.ToString()}.Uri)
        m_Host.Open()
    End Sub

    ''' <summary>Stops listening and drops the open connections, as a service going away does.</summary>
    Public Sub [Stop]()
        If m_Host IsNot Nothing Then m_Host.Abort()
        m_Host = Nothing
    End Sub

    ''' <summary>Forgets every token handed out, as a restarted service does.</summary>
    Public Sub DropSessions()
        SyncLock Me
            m_Sessions.Clear()
        End SyncLock
    End Sub

    Private Function IsKnown(AuthToken As String) As Boolean
        SyncLock Me
            Return AuthToken IsNot Nothing AndAlso m_Sessions.ContainsKey(AuthToken)
        End SyncLock
    End Function

    ''' <summary>Keeps what the station sent, and gives the reply that takes it.</summary>
    Private Function Keep(Of T)(List As List(Of T), What As String, Value As T) As CoreResponse
        SyncLock Me
            List.Add(Value)
        End SyncLock
        Console.WriteLine("{0:T} {1}: {2}", Date.Now, What, Value)
        Return New CoreResponse()
    End Function

    Public Function AuthenticateStation(ActToken As ActivationToken) As CoreAuthResponse Implements ICoreService.AuthenticateStation
        Keep(Logins, "login", ActToken)
        If Not Subscribed Then Return New CoreAuthResponse(ErrorCode.NOT_SUBSCRIBED, "The station has no subscription.")
        If ActToken Is Nothing OrElse String.IsNullOrEmpty(ActToken.Key) Then
            Return New CoreAuthResponse(ErrorCode.AUTHENTICATION_FAILURE, "No station key.")
        End If
        Dim token = Guid.NewGuid().ToString("N")
        SyncLock Me
            m_Sessions.Add(token, ActToken)
        End SyncLock
        Return New CoreAuthResponse(token) With {.StationName = ActToken.Key}
    End Function

    Public Function GetVersion() As String Implements ICoreService.GetVersion
        Return GetType(CoreService).Assembly.GetName().Version.ToString()
    End Function

    Public Sub StationLogOff(AuthToken As String) Implements ICoreService.StationLogOff
        Dim station As ActivationToken = Nothing
        SyncLock Me
            If AuthToken Is Nothing OrElse Not m_Sessions.TryGetValue(AuthToken, station) Then Return
            m_Sessions.Remove(AuthToken)
        End SyncLock
        Keep(LogOffs, "log-off", station)
    End Sub

    ''' <summary>
    ''' The refusal of a call: AUTHENTICATION_FAILURE for a token not handed out, else NotFound when
    ''' what it asks for is not known here; Nothing when the call goes through.
    ''' </summary>
    Private Function Refusal(Of T As {CoreMessage, New})(AuthToken As String, Found As Boolean, NotFound As ErrorCode) As T
        Dim reply As New T()
        If Not IsKnown(AuthToken) Then
            reply.SetError(ErrorCode.AUTHENTICATION_FAILURE, "Unknown token.")
        ElseIf Not Found Then
            reply.SetError(NotFound, "Not known to the Core.")
        Else
            Return Nothing
        End If
        Return reply
    End Function

    Public Function GetOrderInformation(AuthToken As String, CustomerOrderNo As String) As CoreOrderResponse Implements ICoreService.GetOrderInformation
        Dim order As RalnovioOrder = Nothing
        Dim found = CustomerOrderNo IsNot Nothing AndAlso m_Orders.TryGetValue(CustomerOrderNo, order)
        Return If(Refusal(Of CoreOrderResponse)(AuthToken, found, ErrorCode.ORDER_VERIFY_FAILURE), New CoreOrderResponse(order))
    End Function

    Public Function LogOrderFulfillment(AuthToken As String, Order As GalaxyOrder) As CoreResponse Implements ICoreService.LogOrderFulfillment
        Dim found = Order IsNot Nothing AndAlso m_Orders.ContainsKey(Order.CustOrderNumber.ToString())
        Return If(Refusal(Of CoreResponse)(AuthToken, found, ErrorCode.ORDER_FULFILL_FAILURE), Keep(Fulfillments, "fulfilment", Order))
    End Function

    Public Function SetStationStatus(AuthToken As String, Status As StationStatus) As CoreResponse Implements ICoreService.SetStationStatus
        Return If(Refusal(Of CoreResponse)(AuthToken, True, ErrorCode.OK), Keep(StatusReports, "status", Status))
    End Function

    Public Function GetTagInfo(AuthToken As String, TagTID As String) As TagInfoResponse Implements ICoreService.GetTagInfo
        Dim tag As TagInfo = Nothing
        Dim found = TagTID IsNot Nothing AndAlso m_Tags.TryGetValue(TagTID, tag)
        Return If(Refusal(Of TagInfoResponse)(AuthToken, found, ErrorCode.ERROR_SENTINEL), New TagInfoResponse() With {.TagList = New List(Of TagInfo) From {tag}})
    End Function

End Class
