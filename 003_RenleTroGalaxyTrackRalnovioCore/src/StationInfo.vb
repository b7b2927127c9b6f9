' Tracks one station's master record, its status object, logon and logoff times, and the type and
' time of its last transaction. The logon and logoff methods stamp the current time, record a
' fixed transaction name and set the status's online flag. The identity properties read straight
' through StnMaster, so StnMaster must be set before they or ToString are used.
Option Strict On
Option Explicit On

Imports System
Imports System.Runtime.Serialization

<DataContract()> Public Class StationInfo


    <DataMember()> Public StnMaster As StationMaster
    <DataMember()> Public StnStatus As StationStatus
    <DataMember()> Public LastTxTime As Date 'time of last transaction (update to datafile or getupdate)
    <DataMember()> Public LastTransaction As String ' type of last transaction for this station
    <DataMember()> Public LoggedOn As Date
    <DataMember()> Public LoggedOff As Date

    '============================================================================================================
    Public Sub New(StnMaster As StationMaster)
        ' Supplies a new StationStatus so the logon and logoff methods have a status object whose
        ' online flag they can set.
        Me.New(StnMaster, New StationStatus)
    End Sub
    Public Sub New(StnMaster As StationMaster, StnStatus As StationStatus)
        Me.StnMaster = StnMaster
        Me.StnStatus = StnStatus
    End Sub

    Public Sub StationLoggedOn()
        LoggedOn = DateTime.Now
        LastTransaction = "LogonBatch"
        ' Reuses LoggedOn instead of reading the clock again, so both fields hold exactly the same
        ' instant.
        LastTxTime = LoggedOn
        ' Needs StnStatus to be set; the two-argument constructor accepts Nothing, and IsOnLine
        ' guards against that case but this line does not.
        StnStatus.IsOnLine = True
    End Sub
    Public Sub StationLoggedOff()
        LoggedOff = DateTime.Now
        LastTransaction = "LogoffBatch"
        LastTxTime = LoggedOff
        StnStatus.IsOnLine = False
    End Sub
    ''' <summary>
    ''' Changes only the last-transaction time and type; the online flag and logon and logoff times
    ''' are left as they were.
    ''' </summary>
    Public Sub LogTransaction(TransactionType As String)
        LastTxTime = DateTime.Now
        LastTransaction = TransactionType
    End Sub

    Public ReadOnly Property UniqueID As String
        Get
            Return StnMaster.UniqueID
        End Get
    End Property

    Public ReadOnly Property Name As String
        Get
            Return StnMaster.Name
        End Get
    End Property
    Public ReadOnly Property Description As String
        Get
            Return StnMaster.Description
        End Get
    End Property
    Public ReadOnly Property IPAddress As String
        Get
            Return StnMaster.IPAddress
        End Get
    End Property

    Public ReadOnly Property IsOnLine As Boolean
        Get
            ' A missing status object is reported as offline rather than raising an error.
            If StnStatus IsNot Nothing Then
                Return StnStatus.IsOnLine
            Else
                Return False
            End If
        End Get
    End Property

    '============================================================================================================
    '============================================================================================================
    Public Overloads Overrides Function ToString() As String
        ' LoggedOn and LoggedOff print as DateTime.MinValue until the matching logon or logoff
        ' method has run.
        Return String.Format("StationInfo UniqueID={0}, IPAddress={1}, IsOnLine={2}, LastTxTime={3}, LastTransaction={4}, LoggedOn={5}, LoggedOff={6}", _
                                UniqueID, IPAddress, IsOnLine.ToString, LastTxTime.ToString, LastTransaction, LoggedOn.ToString, LoggedOff.ToString)
    End Function
    '============================================================================================================

End Class 'StationInfo
