Imports System.Runtime.Serialization
Imports RenleTro.Extensions
Imports RenleTro.GS1

''' <summary>
''' Station identity, licensing and address message. ErrCode and ErrMsg come from CoreMessage and
''' are carried by the copy constructor, but they are not part of equality.
''' </summary>
<Serializable, DataContract>
<DebuggerDisplay("{ToString(),nq}")>
Public Class StationMaster
    Inherits CoreMessage

#Region "Public Member Variables"
    ''' <summary>
    ''' The Order values fix the element order of the data contract, so keep them stable when adding
    ''' members.
    ''' </summary>
    <DataMember(Order:=0)>
    Public Name As String = Nothing

    <DataMember(Order:=1)>
    Public Description As String = Nothing

    <DataMember(Order:=2)>
    Public CreationDate As Date

    <DataMember(Order:=3)>
    Public ActivationKey As String

    'Use Backing Field (mIPAddress) to store this value
    <DataMember(Order:=4)>
    Public Property IPAddress As String
        Get
            Return mIPAddress
        End Get
        Set(value As String) 'Ensure that the address is set to 12 digit padded with leading zeros on a set operation
            ' Every assignment, including deserialization and the constructor, passes through the
            ' normalizer. Any input it rejects is stored as Nothing rather than raising an error.
            mIPAddress = FormatIPAddress(value)
        End Set
    End Property

    <DataMember(Order:=5)>
    Public AuthToken As String = Nothing

    <DataMember(Order:=6)>
    Public AuthTimestamp As Date

    <DataMember(Order:=7)>
    Public LicenseKey As String

    <DataMember(Order:=8)>
    Public SoftwareVersion As String

    Protected mIPAddress As String = Nothing
#End Region

#Region "Public Constructors"
    Public Sub New()
    End Sub

    Public Sub New(ErrCode As ErrorCode, ErrMsg As String)
        Me.ErrCode = ErrCode
        Me.ErrMsg = ErrMsg
    End Sub

    Public Sub New(Name As String, Description As String, IPAddress As String)
        Me.Name = Name
        Me.Description = Description
        Me.IPAddress = IPAddress
    End Sub

    ''' <summary>
    ''' Copy Constructor
    ''' </summary>
    ''' <param name="StnMaster"></param>
    Public Sub New(StnMaster As StationMaster)
        Name = StnMaster.Name
        Description = StnMaster.Description
        CreationDate = StnMaster.CreationDate
        ActivationKey = StnMaster.ActivationKey
        ' Copies the backing field directly because the source value is already normalized, so it
        ' is not run through FormatIPAddress again.
        mIPAddress = StnMaster.mIPAddress
        AuthToken = StnMaster.AuthToken
        AuthTimestamp = StnMaster.AuthTimestamp
        LicenseKey = StnMaster.LicenseKey
        SoftwareVersion = StnMaster.SoftwareVersion

        ErrCode = StnMaster.ErrCode
        ErrMsg = StnMaster.ErrMsg
    End Sub

#End Region

#Region "Static Methods"
    ''' <summary>
    ''' Return an IPAddress in proper numeric format
    ''' </summary>
    ''' <param name="IPAddress">IPaddress to process (may have lots of leading zeros)</param>
    ''' <returns>Properly formatted 12 digit IPAddress (with leading zeros), or Nothing if IPAddress is invalid </returns>
    ''' <remarks>Format is 12 digits (No separators)</remarks>
    Protected Shared Function FormatIPAddress(IPAddress As String) As String
        ' Any exception from the conversion is swallowed and turned into Nothing, so callers must
        ' check for Nothing instead of catching errors.
        Try
            Return IPAddress.AsIPAddress()
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
#End Region

#Region "ToString Override Method"

    Public Overrides Function ToString() As String
        Dim fmt As String = "Name:[{0}]  Desc:[{1}] IPAddress:[{2}] Software Version:[{3}]  Created:[{4}]"
        ' A Nothing member prints as empty brackets. A default CreationDate prints as 0001-01-01
        ' 00:00.
        Dim words As String() = New String(4) {Name, ' {0}
                                               Description, ' {1}
                                               IPAddress, ' {2}
                                               SoftwareVersion, ' {3}
                                               CreationDate.ToString("yyyy-MM-dd HH:mm")} ' {4}

        Return String.Format(fmt, words)
    End Function
#End Region

#Region "Compare Methods & Operatories"
    ''' <summary>
    ''' Compares all member variables only
    ''' </summary>
    ''' <param name="sc1"></param>
    ''' <param name="sc2"></param>
    ''' <returns></returns>
    Public Shared Function Compare(sc1 As StationMaster, sc2 As StationMaster) As Boolean
        ' Both arguments must be non-Nothing because each one is dereferenced. And evaluates every
        ' term, with no short-circuit. Strings compare case-insensitively, and CreationDate is
        ' left out of equality.
        Return _
            String.Compare(sc1.Name, sc2.Name, True) = 0 And
            String.Compare(sc1.Description, sc2.Description, True) = 0 And
            String.Compare(sc1.IPAddress, sc2.IPAddress, True) = 0 And
            String.Compare(sc1.ActivationKey, sc2.ActivationKey, True) = 0 And
            String.Compare(sc1.AuthToken, sc2.AuthToken, True) = 0 And
            sc1.AuthTimestamp = sc2.AuthTimestamp And
            String.Compare(sc1.LicenseKey, sc2.LicenseKey, True) = 0 And
            String.Compare(sc1.SoftwareVersion, sc2.SoftwareVersion, True) = 0

    End Function

    Public Overloads Function CompareTo(StnConfig As StationMaster) As Boolean
        Return Compare(Me, StnConfig)
    End Function

    ''' <summary>
    ''' Applies to StationMaster-typed expressions only. Comparing with Nothing through this
    ''' operator dereferences Nothing.
    ''' </summary>
    Public Overloads Shared Operator =(sc1 As StationMaster, sc2 As StationMaster) As Boolean
        Return Compare(sc1, sc2)
    End Operator

    Public Overloads Shared Operator <>(sc1 As StationMaster, sc2 As StationMaster) As Boolean
        Return Not Compare(sc1, sc2)
    End Operator
#End Region

End Class

#Region "Station Run-Time Status and Status Change Event"

''' <summary>
''' Pure Data related to Station Run-Time Status
''' </summary>
<Serializable, DataContract>
<DebuggerDisplay("{ToString(),nq}")>
Public Class StationStatus
#Region "Member Variables"
    ''' <summary>
    ''' Time since Started
    ''' </summary>
    <DataMember(Order:=0)>
    Public UpTime As TimeSpan

    ''' <summary>
    ''' On-Line? 
    ''' </summary>
    <DataMember(Order:=1)>
    Public IsOnLine As Boolean

    ''' <summary>
    ''' Enabled?
    ''' </summary>
    <DataMember(Order:=2)>
    Public IsEnabled As Boolean

    ''' <summary>
    ''' Running?
    ''' </summary>
    <DataMember(Order:=3)>
    Public IsRunning As Boolean

#End Region

#Region "Constructors"
    Public Sub New()
    End Sub

    ''' <summary>
    ''' IsOnLine is not a parameter; a status built here always starts Offline.
    ''' </summary>
    Public Sub New(UpTime As TimeSpan, IsEnabled As Boolean, IsRunning As Boolean)
        Me.UpTime = UpTime
        Me.IsOnLine = Offline
        Me.IsEnabled = IsEnabled
        Me.IsRunning = IsRunning
    End Sub
#End Region

#Region "Public methods"

    ''' <summary>
    ''' Copy values of the parameter object to 'this' object
    ''' </summary>
    ''' <param name="StnStatus">Values are copied from this parameter</param>
    Public Sub Copy(StnStatus As StationStatus)
        UpTime = StnStatus.UpTime
        IsOnLine = StnStatus.IsOnLine
        IsEnabled = StnStatus.IsEnabled
        IsRunning = StnStatus.IsRunning
    End Sub

    Public Sub Reset()
        UpTime = TimeSpan.Zero
        IsOnLine = Offline
        IsEnabled = Disabled
        IsRunning = Disabled
    End Sub

    Public Overrides Function ToString() As String
        Return String.Format("Enabled:[{0}] On-Line:[{1}] Running:[{2}]", If(IsEnabled, "Y", "N"), If(IsOnLine, "Y", "N"), If(IsRunning, "Y", "N"))
    End Function
#End Region

#Region "Compare methods and Operators"
    Public Shared Function Compare(ss1 As StationStatus, ss2 As StationStatus) As Boolean
        ' UpTime is part of equality, so two snapshots of the same running station taken at
        ' different times are never equal.
        Return ss1.UpTime = ss2.UpTime And
            ss1.IsOnLine = ss2.IsOnLine And
            ss1.IsEnabled = ss2.IsEnabled And
            ss1.IsRunning = ss2.IsRunning
    End Function

    Public Overloads Function CompareTo(StnStatus As StationStatus) As Boolean
        Return Compare(Me, StnStatus)
    End Function

    ''' <summary>
    ''' Both operands must be non-Nothing for the same reason as Compare.
    ''' </summary>
    Public Shared Operator =(ss1 As StationStatus, ss2 As StationStatus) As Boolean
        Return Compare(ss1, ss2)
    End Operator

    Public Shared Operator <>(ss1 As StationStatus, ss2 As StationStatus) As Boolean
        Return Not Compare(ss1, ss2)
    End Operator
#End Region
End Class

''' <summary>
''' Records which run-time states differ between two StationStatus snapshots for one station.
''' </summary>
Public Class StationStatusEvent
#Region "Member Variables"

#Region "Timestamp"
    ' When this event occurred
    Public Timestamp As Date

#End Region

#Region "Related Objects (for Context)"
    'The Associated Station Configuration (What this event pertains to)
    Public StnMaster As StationMaster

    'New State (What this Event resulted in)
    Public NewStatus As StationStatus

#End Region

#Region "Change Flags - Can be extended"
    Public IsOnLineChanged As Boolean

    Public IsEnabledChanged As Boolean

    Public IsRunningChanged As Boolean

    'When Model changes On-Line
    Public ReaderOnLineChanged As Boolean

#End Region

#End Region

#Region "Constructors"

    'Timestamp only
    Public Sub New()
        ' Uses local time from Now.
        Timestamp = Now
    End Sub

    'With Station Configuration for context
    Public Sub New(StnConfig As StationMaster)
        Timestamp = Now
        Me.StnMaster = StnConfig
    End Sub

    'Full constructor.  Results populated for Change flags
    Public Sub New(StnConfig As StationMaster, OldStnStatus As StationStatus, NewStnStatus As StationStatus)
        Timestamp = Now

        'Receiver of State Change (Examine Event for relevance)
        Me.StnMaster = StnConfig

        'Store New State
        NewStatus = NewStnStatus

        'If either object is null, create a new (defalut) object - so comparisons result in a 'change' in status
        If _
            OldStnStatus Is Nothing Then
            ' A missing old status is compared as a default status, so any state that is True in
            ' the new status counts as changed.
            OldStnStatus = New StationStatus()
        End If
        If _
            NewStnStatus Is Nothing Then
            ' Only the local copy is replaced here. NewStatus keeps the original argument, so it
            ' may still be Nothing.
            NewStnStatus = New StationStatus()
        End If

        'Set Change Flags
        IsOnLineChanged = (OldStnStatus.IsOnLine <> NewStnStatus.IsOnLine)
        ' UpTime differences never set a flag, so a status change that only moves UpTime reports
        ' no change.
        IsEnabledChanged = (OldStnStatus.IsEnabled <> NewStnStatus.IsEnabled)
        IsRunningChanged = (OldStnStatus.IsRunning <> NewStnStatus.IsRunning)
    End Sub
#End Region

#Region "Public Methods"
    Public Function AnyStateChanges() As Boolean
        ' No constructor sets ReaderOnLineChanged, so it contributes only when a caller sets it
        ' directly.
        Return IsOnLineChanged Or IsEnabledChanged Or IsRunningChanged Or ReaderOnLineChanged
    End Function
#End Region

End Class
#End Region
