' Holds one service's name, state and error message as public data-contract fields, filled by the
' constructors and later replaced by SetState.
Option Strict On
Option Explicit On

Imports System

Imports System.Runtime.Serialization

<Serializable()> <DataContract()> Public Class ServiceStatus
    '============================================================================================================
    Public Sub New()
    End Sub
    Public Sub New(ServiceName As Object)
        ' Converts the object argument to the name and starts the status as Unknown with no error
        ' message.
        Me.New(CStr(ServiceName), ServiceState.Unknown, Nothing)
    End Sub
    Public Sub New(ServiceName As String, State As ServiceState, ErrMsg As String)
        Me.ServiceName = ServiceName
        Me.State = State
        Me.ErrMsg = ErrMsg
    End Sub

    '------------------------------------------------------------------------------------------------------------
    Public Sub SetState(State As ServiceState, ErrMsg As String)
        ' State and message are always replaced together, so passing Nothing as ErrMsg clears any
        ' earlier error text.
        Me.State = State
        Me.ErrMsg = ErrMsg
    End Sub

    '============================================================================================================
    Enum ServiceState
        ''' <summary>
        ''' Zero is the field's default, so the parameterless constructor leaves State as Unknown.
        ''' </summary>
        Unknown = 0
        Open
        Closed
    End Enum

    <DataMember()> Public ServiceName As String
    <DataMember()> Public State As ServiceState
    <DataMember()> Public ErrMsg As String

End Class
'----------------------------------------------------------------------------------------------------------------
