Namespace Utility

    ''' <summary>
    ''' Result values and byte-order switch shared by the maker's libraries.
    ''' </summary>
    Public Module UtilityConstants
        Public Const SUCCESS As Boolean = True
        Public Const FAILURE As Boolean = False

        ''' <summary>Pass to ByteWriter/ByteReader for big-endian (network) byte order.</summary>
        Public Const BigEndianMode As Boolean = True
    End Module

    Public NotInheritable Class ArrayEx
        Private Sub New()
        End Sub

        ''' <summary>
        ''' The Count elements of Source that start at Start.
        ''' </summary>
        Public Shared Function GetSubset(Of T)(ByVal Source() As T, ByVal Start As Integer, ByVal Count As Integer) As T()
            Dim Result(Count - 1) As T
            Array.Copy(Source, Start, Result, 0, Count)
            Return Result
        End Function
    End Class

    ''' <summary>
    ''' An operation called in a state that does not allow it.
    ''' </summary>
    Public Class InvalidOpException
        Inherits InvalidOperationException

        Public Sub New(ByVal Message As String)
            MyBase.New(Message)
        End Sub
    End Class

    ''' <summary>
    ''' An argument whose value the callee does not accept.
    ''' </summary>
    Public Class InvalidArgException
        Inherits ArgumentException

        Public Sub New(ByVal Message As String, ByVal ParamName As String)
            MyBase.New(Message, ParamName)
        End Sub
    End Class

End Namespace
