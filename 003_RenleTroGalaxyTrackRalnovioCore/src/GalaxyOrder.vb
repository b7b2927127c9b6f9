' Carries a customer order number, a pick list number and the tag observations collected for it,
' serializable by both attribute styles.
Imports System.Runtime.Serialization
Imports RenleTro.RFID.EPCglobal.TDS

<Serializable()>
<DataContract()>
<CLSCompliant(False)>
<System.Diagnostics.DebuggerDisplay("{ToString(),nq}")>
Public Class GalaxyOrder

    <DataMember()> Public CustOrderNumber As Integer

    <DataMember()> Public PickListNumber As Integer

    <DataMember()> Public ItemList As List(Of TagObservation) = New List(Of TagObservation)


    Public Overrides Function ToString() As String
        ' Gives output such as "cust=12,plist 7", which the debugger display also uses.
        Return String.Format("cust={0},plist {1}", Me.CustOrderNumber.ToString(), Me.PickListNumber.ToString())
    End Function

End Class
