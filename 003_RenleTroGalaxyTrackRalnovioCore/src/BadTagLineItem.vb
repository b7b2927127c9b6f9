' Holds one bad tag's id and error message for display, storing the id in the normalized form that
' SerializationHelper gives when it can parse it.
Imports RenleTro.RFID.EPCglobal.TDS

''' <summary>
''' Item that is displayed in LineItem list of bad tags
''' </summary>
Public Class BadTagLineItem

    Private mTagId As String

    Private mErrMsg As String

    Public Sub New(ByVal TagId As String, ByVal ErrMsg As String)
        mTagId = TagId
        Dim RfidTag As EPCEncoding = Nothing
        ' The raw TagId is stored first, so when CreateTag leaves RfidTag as Nothing, that
        ' unparsed string stays as the stored id.
        SerializationHelper.CreateTag(TagId, RfidTag)

        If (RfidTag IsNot Nothing) Then
            mTagId = SerializationHelper.WriteTag(RfidTag)
        End If

        mErrMsg = ErrMsg
    End Sub

    Public Property TagId() As String
        Get
            Return mTagId
        End Get
        Set(value As String)
            mTagId = value
        End Set
    End Property

    Public Property ErrorMessage() As String
        Get
            Return mErrMsg
        End Get
        Set(ByVal value As String)
            mErrMsg = value
        End Set
    End Property

End Class
