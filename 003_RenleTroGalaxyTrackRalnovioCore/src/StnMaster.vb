Imports System.Runtime.Serialization
Imports RenleTro.Diagnostics

''' <summary>
''' Represents a station within a facility.
''' </summary>
<DataContract()>
Public Class StationInfo
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' The specific station configuration controlling this station object.
   ''' </summary>
   <DataMember()>
   Public StnMaster As StationMaster
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' The most recently reported status of the reader. 
   ''' </summary>
   <DataMember()>
   Public StnStatus As StationStatus
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' The date/time of the last transaction for this reader object. This is either the LoggedOn or LoggedOff date/time, depending
   ''' on which occurred more recently, or the last tag-read transaction date/time.
   ''' </summary>
   <DataMember()>
   Public LastTxTime As DateTime
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' The most recent type of transaction for this reader. Typically this is one of the following:
   ''' "Logon", "Logoff" or "Read".
   ''' </summary>
   <DataMember()>
   Public LastTransaction As String
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' Date/time when this reader was last logged on.
   ''' </summary>
   <DataMember()>
   Public LoggedOn As Date
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' Date/time when this reader was last logged off.
   ''' </summary>
   <DataMember()>
   Public LoggedOff As Date

   Public Sub New(StnMaster As StationMaster)
      ' A fresh status has every flag False and UpTime zero, so the station starts offline
      ' until StationLoggedOn runs.
      Me.New(StnMaster, New StationStatus)
   End Sub

   ''' <summary>
   ''' The references are stored as given, not copied. Later changes to the passed configuration
   ''' or status objects show through this object.
   ''' </summary>
   Public Sub New(StnMaster As StationMaster, StnStatus As StationStatus)
      Me.StnMaster = StnMaster
      Me.StnStatus = StnStatus
   End Sub
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' Record this reader as having just come online.
   ''' </summary>
   Public Sub StationLoggedOn()
      ' This uses local time from Now. LastTxTime is assigned from LoggedOn below, so right
      ' after this call the two hold the exact same value.
      LoggedOn = Now()
      LastTransaction = "Logon"
      LastTxTime = LoggedOn
      ' StnStatus is dereferenced without a check here. A station built with a Nothing status
      ' must get one before logon or logoff is recorded.
      StnStatus.IsOnLine = True
   End Sub
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' Record this reader as having just gone offline.
   ''' </summary>
   Public Sub StationLoggedOff()
      LoggedOff = Now()
      LastTransaction = "Logoff"
      LastTxTime = LoggedOff
      ' LoggedOn is left as it was, so both times stay available. LastTransaction tells which
      ' of them is the latest.
      StnStatus.IsOnLine = False
   End Sub
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' Update the timing information for this reader.
   ''' </summary>
   ''' <param name="TransactionType">Description for the reason for the timing update. For example, read transaction or 
   ''' log off.</param>
   Public Sub LogTransaction(TransactionType As String)
      ' Only the time and label change. LoggedOn, LoggedOff and IsOnLine are untouched, so
      ' passing "Logon" or "Logoff" here does not change the online state.
      LastTxTime = Now
      LastTransaction = TransactionType
   End Sub
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' Get the unique ID for this reader from the configuration data.
   ''' </summary>
   Public ReadOnly Property UniqueID() As String
      Get
         ' This and the other configuration properties read through StnMaster, so it must not
         ' be Nothing.
         Return StnMaster.UniqueID
      End Get
   End Property
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' Get the unique name of this reader from the configuration.
   ''' </summary>
   Public ReadOnly Property Name() As String
      Get
         Return StnMaster.Name
      End Get
   End Property
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' Get the description of this reader from the configuration.
   ''' </summary>
   Public ReadOnly Property Description() As String
      Get
         Return StnMaster.Description
      End Get
   End Property
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' Get the IP address of this reader from the configuration.
   ''' </summary>
   Public ReadOnly Property IPAddress() As String
      Get
         Return StnMaster.IPAddress
      End Get
   End Property
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' The current on-line status of this reader.
   ''' </summary>
   Public ReadOnly Property IsOnLine() As Boolean
      Get
         ' The guard covers a status passed as Nothing to the two-argument constructor. In that
         ' case the station reads as offline instead of failing.
         If (StnStatus IsNot Nothing) Then
            Return StnStatus.IsOnLine
         Else
            Return False
         End If
      End Get
   End Property
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' Return a string containing the unique ID, name, on-line status and last transaction information for this reader.
   ''' </summary>
   ''' <returns>Description of the reader information as a simple string.</returns>
   Public Overrides Function ToString() As String
      ' Dates use the current culture. A logon or logoff that never happened shows as the
      ' default DateTime value.
      Return $"Stn {UniqueID} {Name} {IsOnLine}; LastTx {LastTxTime} {LastTransaction}, LoggedOn {LoggedOn}, LoggedOff {LoggedOff}"
   End Function

End Class
'===============================================================================================================================
''' <summary>
''' The master configuration information for a storytime station.
''' </summary>
<Serializable, DataContract(), DebuggerDisplay("{ToString(),nq}")>
Public Class StationMaster
   Inherits CoreMessage
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' The unique name of thos reader as defined in the data system.
   ''' </summary>
   <DataMember(Order:=0)>
   Public Name As String = Nothing
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' The description of this reader.
   ''' </summary>
   <DataMember(Order:=1)>
   Public Description As String = Nothing
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' The date this station configuration was first created.
   ''' </summary>
   <DataMember(Order:=2)>
   Public CreationDate As DateTime
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' The ActivationKey HOST.SID used to enroll this workstation.
   ''' </summary>
   <DataMember(Order:=3)>
   Public ActivationKey As String
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' The IP address of this reader.  Reflects the current status of the reader and may be updated as needed without requiring
   ''' notification to listeners.
   ''' </summary>
   Protected mIPAddress As String = Nothing
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' The Authorization token assigned to this device when it registered with the CentralSite server. The data associated with
   ''' this field should be treated as a pure string and should not be manipulated in anyway. The contents of this string provided 
   ''' identity, authentication and authorization information for this device. It also contains expiration timeing information.
   ''' </summary>
   <DataMember(Order:=5)>
   Public AuthToken As String = Nothing
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' The time when this token was generated.  This timestamp is stored so the appropriate site application may refresh the
   ''' token as needed when using the token to invoke new services.
   ''' </summary>
   <DataMember(Order:=6)>
   Public AuthTimestamp As DateTime
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' The site license key. This string, when decoded, provides a set of control parameters and constraints that govern the 
   ''' number of station instances that may be run, as well as specific application licensing that may restrict various site 
   ''' applications and functions.
   ''' </summary>
   <DataMember(Order:=7)>
   Public LicenseKey As String
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' The version of the software this station is running.  This value should be set before the listules for this station are 
   ''' uploaded to the server.
   ''' </summary>
   <DataMember(Order:=8)>
   Public SoftwareVersion As String
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' The unique ID of this station: the activation key (HOST.SID) it was enrolled with.
   ''' </summary>
   Public ReadOnly Property UniqueID() As String
      Get
         Return ActivationKey
      End Get
   End Property
   '-----------------------------------------------------------------------------------------------------------------------------
   Public Sub New()
   End Sub
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' Create a new StationMaster object with the specified error code and message.
   ''' </summary>
   ''' <param name="ErrCode"></param>
   ''' <param name="ErrMsg"></param>
   Public Sub New(ErrCode As ErrorCode, ErrMsg As String)
      ' ErrCode and ErrMsg are inherited members. Name, IPAddress and the other configuration
      ' fields keep their defaults in this constructor.
      Me.ErrCode = ErrCode
      Me.ErrMsg = ErrMsg
   End Sub
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' Create a new StationMaster object with the specified name, description and IP address.
   ''' </summary>
   ''' <param name="Name">The unique of this reader.</param>
   ''' <param name="Description">The description for this reader.</param>
   ''' <param name="IPAddress">The IP address for this reader.</param>
   Public Sub New(Name As String, Description As String, IPAddress As String)
      Me.Name = Name
      Me.Description = Description
      ' This goes through the property setter, so an address that does not parse leaves
      ' IPAddress as Nothing.
      Me.IPAddress = IPAddress
   End Sub
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' Copy values from the specified reader configuration object to this object.
   ''' </summary>
   ''' <param name="StnMaster">The object to copy the values from.</param>
   Public Sub New(StnMaster As StationMaster)
      ' The source must not be Nothing. The copy takes every field, including the inherited
      ' ErrCode and ErrMsg, so the new object reports the same error state.
      Name = StnMaster.Name
      Description = StnMaster.Description
      CreationDate = StnMaster.CreationDate
      ActivationKey = StnMaster.ActivationKey
      ' The backing field is copied directly. The source value was already normalized by its
      ' setter, so parsing it again is skipped.
      mIPAddress = StnMaster.mIPAddress
      AuthToken = StnMaster.AuthToken
      AuthTimestamp = StnMaster.AuthTimestamp
      LicenseKey = StnMaster.LicenseKey
      SoftwareVersion = StnMaster.SoftwareVersion
      ErrCode = StnMaster.ErrCode
      ErrMsg = StnMaster.ErrMsg
   End Sub
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' Get or set the IP address for this reader.
   ''' </summary>
   <DataMember(Order:=4)>
   Public Property IPAddress() As String
      Get
         Return mIPAddress
      End Get
      Set(Value As String)
         ' Every assignment goes through FormatIPAddress, including deserialization, because
         ' the DataMember sits on this property and not on the field. mIPAddress is therefore
         ' either canonical or Nothing.
         mIPAddress = FormatIPAddress(Value)
      End Set
   End Property
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' Format this objects values to String.
   ''' </summary>
   ''' <returns>The formatted String.</returns>
   Public Overrides Function ToString() As String
      Return String.Format("Reader Config [{0}/{1}] IP {2}, SW {3}, Creation {4:g}", Name, Description, IPAddress, SoftwareVersion, CreationDate)
   End Function
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' Compare two reader config objects for equality.
   ''' </summary>
   ''' <param name="sc1">The first object to compare.</param>
   ''' <param name="sc2">The second object to compare.</param>
   ''' <returns>True if the values are the same; False otherwise.</returns>
   Public Shared Function Compare(sc1 As StationMaster, sc2 As StationMaster) As Boolean
      ' Every term is evaluated, because And does not short-circuit. CreationDate, ErrCode and
      ' ErrMsg take no part, so two configs that differ only in those compare equal. Both
      ' arguments must not be Nothing, since each one is dereferenced. Under VB string
      ' comparison a Nothing field equals an empty string.
      Return (
             (sc1.Name = sc2.Name) And
             (sc1.Description = sc2.Description) And
             (sc1.IPAddress = sc2.IPAddress) And
             (sc1.ActivationKey = sc2.ActivationKey) And
             (sc1.AuthToken = sc2.AuthToken) And
             (sc1.AuthTimestamp = sc2.AuthTimestamp) And
             (sc1.LicenseKey = sc2.LicenseKey) And
             (sc1.SoftwareVersion = sc2.SoftwareVersion))
   End Function
   '-----------------------------------------------------------------------------------------------------------------------------
   Public Overloads Function CompareTo(StnConfig As StationMaster) As Boolean
      Return Compare(Me, StnConfig)
   End Function
   '-----------------------------------------------------------------------------------------------------------------------------
   Public Shared Operator =(sc1 As StationMaster, sc2 As StationMaster) As Boolean
      ' Both operators call CompareTo on the left operand, so that operand must not be Nothing.
      ' Test for Nothing with Is or IsNot, not with = or <>.
      Return sc1.CompareTo(sc2)
   End Operator
   '-----------------------------------------------------------------------------------------------------------------------------
   Public Shared Operator <>(sc1 As StationMaster, sc2 As StationMaster) As Boolean
      Return (sc1.CompareTo(sc2) = False)
   End Operator
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' Format the specified IP address so it is always in the same format.
   ''' </summary>
   ''' <param name="IPAddress">The address to format.</param>
   ''' <returns>The formatted address.</returns>
   Protected Shared Function FormatIPAddress(IPAddress As String) As String
      Try
         ' The parsed address is written back in one canonical text form. For example,
         ' "2001:0DB8:0000:0000:0000:0000:0000:0001" becomes "2001:db8::1". This keeps Compare
         ' from treating two spellings of the same address as different.
         Return Net.IPAddress.Parse(IPAddress).ToString()
      Catch exErr As Exception
         ' Nothing and unparseable input both end up here. The setter then stores Nothing
         ' instead of raising, so an invalid address silently clears the value.
         Return Nothing
      End Try
   End Function
End Class
'===============================================================================================================================
''' <summary>
''' Represents the current status of a reader.
''' </summary>
<Serializable, DataContract(), DebuggerDisplay("{ToString(),nq}")>
Public Class StationStatus
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' The length of time this Reader has been running since the last time it was last initialized.
   ''' </summary>
   <DataMember(Order:=0)>
   Public UpTime As TimeSpan
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' Current plex communication status for this reader. 
   ''' </summary>
   <DataMember(Order:=1)>
   Public IsOnLine As Boolean
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' Set if the site administrator has enabled this reader. When disabled, some reader components will not be operational.
   ''' </summary>
   <DataMember(Order:=2)>
   Public IsEnabled As Boolean
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' Set if the reader is running/active. When stopped, some reader components will not be operational.
   ''' </summary>
   <DataMember(Order:=3)>
   Public IsRunning As Boolean
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' Create a new ReaderStatus object with default values. 
   ''' </summary>
   Public Sub New()
   End Sub
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' Create a new ReaderStatus object with the specified values.
   ''' </summary>
   ''' <param name="UpTime">The length of time the reader has been up and running.</param>
   ''' <param name="IsEnabled">The enabled status.</param>
   ''' <param name="IsRunning">The running status.</param>
   Public Sub New(UpTime As TimeSpan, IsEnabled As Boolean, IsRunning As Boolean)
      Me.UpTime = UpTime
      ' IsOnLine is always True from this constructor and is not a parameter. Use the
      ' parameterless constructor or Reset for an offline status.
      Me.IsOnLine = True
      Me.IsEnabled = IsEnabled
      Me.IsRunning = IsRunning
   End Sub
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' Copy values from the specified reader status object to this object. 
   ''' </summary>
   ''' <param name="StnStatus">The object to copy values from.</param>
   Public Sub Copy(StnStatus As StationStatus)
      ' The source must not be Nothing. All four fields are copied, so afterwards Compare
      ' against the source returns True.
      UpTime = StnStatus.UpTime
      IsOnLine = StnStatus.IsOnLine
      IsEnabled = StnStatus.IsEnabled
      IsRunning = StnStatus.IsRunning
   End Sub
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' Reset this object to default values.
   ''' </summary>
   Public Sub Reset()
      ' This gives the same state as the parameterless constructor: zero UpTime and every flag
      ' False.
      UpTime = TimeSpan.Zero
      IsOnLine = False
      IsEnabled = False
      IsRunning = False
   End Sub
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' Format this object's values to a String.
   ''' </summary>
   ''' <returns>The formatted values.</returns>
   Public Overrides Function ToString() As String
      Return String.Format("Reader Status [On-line: {0}], Enabled: {1}, Running: {2}",
                           If(IsOnLine, "Yes", "(No)"),
                           If(IsEnabled, "Yes", "(No)"),
                           If(IsRunning, "Yes", "No"))
   End Function
   '-----------------------------------------------------------------------------------------------------------------------------
   Public Shared Function Compare(ss1 As StationStatus, ss2 As StationStatus) As Boolean
      ' UpTime is part of the comparison. Two snapshots of the same running station taken at
      ' different moments therefore usually compare unequal even when every flag matches.
      Return ((ss1.UpTime = ss2.UpTime) And
              (ss1.IsOnLine = ss2.IsOnLine) And
              (ss1.IsEnabled = ss2.IsEnabled) And
              (ss1.IsRunning = ss2.IsRunning))
   End Function
   '-----------------------------------------------------------------------------------------------------------------------------
   Public Overloads Function CompareTo(StnStatus As StationStatus) As Boolean
      Return Compare(Me, StnStatus)
   End Function
   '-----------------------------------------------------------------------------------------------------------------------------
   Public Shared Operator =(ss1 As StationStatus, ss2 As StationStatus) As Boolean
      Return ss1.CompareTo(ss2)
   End Operator
   '-----------------------------------------------------------------------------------------------------------------------------
   Public Shared Operator <>(ss1 As StationStatus, ss2 As StationStatus) As Boolean
      Return (ss1.CompareTo(ss2) = False)
   End Operator

End Class
'===============================================================================================================================
''' <summary>
''' Store end-point state change information for a Station.
''' </summary>
Public Class StationStatusEvent
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' The time the state change was initiated.
   ''' </summary>
   Public Timestamp As Date = Now()
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' The configuration of the reader that was updated.
   ''' </summary>
   Public StnMaster As StationMaster
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' The "new" status for the reader.
   ''' </summary>
   Public NewStatus As StationStatus
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' True if the on-line state changed.
   ''' </summary>
   Public IsOnLineChanged As Boolean
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' True if the reader enabled/disabled state changed.
   ''' </summary>
   Public IsEnabledChanged As Boolean
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' True if the reader started/stopped state changed.
   ''' </summary>
   Public IsRunningChanged As Boolean
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' True if the ReaderOnLineChanged state changed.
   ''' </summary>
   Public ReaderOnLineChanged As Boolean
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' Creates a new ReaderStateChange object.
   ''' </summary>
   Public Sub New()
   End Sub
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' Creates a new ReaderStateChange object with the specified reader configuration.
   ''' </summary>
   ''' <param name="StnConfig">The reader configuration.</param>
   Public Sub New(StnConfig As StationMaster)
      ' With this constructor every change flag stays False and NewStatus stays Nothing, so
      ' AnyStateChanges returns False until a caller sets a flag.
      StnMaster = StnConfig
   End Sub
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' Creates a new ReaderStateChange object with the specified reader configuration, old status and new status.
   ''' </summary>
   ''' <param name="StnConfig">The reader configuration.</param>
   ''' <param name="OldStnStatus">The old status.</param>
   ''' <param name="NewStnStatus">The new status.</param>
   Public Sub New(StnConfig As StationMaster,
                  OldStnStatus As StationStatus,
                  NewStnStatus As StationStatus)
      ' Set the reader.
      Me.StnMaster = StnConfig
      ' Record the new reader status.
      Me.NewStatus = NewStnStatus
      ' Evaluate the status change.
      If (OldStnStatus Is Nothing) Then OldStnStatus = New StationStatus
      ' NewStatus was already stored above, so the field keeps Nothing when no new status is
      ' given. The substitute only feeds the flag comparisons below. A missing status counts as
      ' all flags False. For example, old Nothing and new online gives IsOnLineChanged True.
      If (NewStnStatus Is Nothing) Then NewStnStatus = New StationStatus
      '  Set flags for each possible state change.
      Me.IsOnLineChanged = (OldStnStatus.IsOnLine = NewStnStatus.IsOnLine) = False
      ' (a = b) = False is the same as a <> b. For example, old enabled True and new enabled
      ' False gives True here, while True and True gives False.
      Me.IsEnabledChanged = (OldStnStatus.IsEnabled = NewStnStatus.IsEnabled) = False
      Me.IsRunningChanged = (OldStnStatus.IsRunning = NewStnStatus.IsRunning) = False
   End Sub
   '-----------------------------------------------------------------------------------------------------------------------------
   ''' <summary>
   ''' Returns TRUE if any state has changed.
   ''' </summary>
   ''' <returns>True or False.</returns>
   Public Function AnyStateChanges() As Boolean
      ' Or evaluates every operand. The result is True when at least one flag is set.
      Return (IsOnLineChanged _
            Or IsEnabledChanged _
            Or IsRunningChanged _
            Or ReaderOnLineChanged)
   End Function
End Class
