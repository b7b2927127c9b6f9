Namespace Threading

    ''' <summary>
    ''' Base of a class that runs its work (ThreadMain) on one background thread named Name.
    ''' </summary>
    Public MustInherit Class ThreadManager

        Protected ThreadStopEvent As New ManualResetEvent(False)

        Private m_Thread As Thread

        Public MustOverride ReadOnly Property Name As String

        Protected MustOverride Sub ThreadMain()

        ''' <summary>
        ''' Starts ThreadMain on a background thread, unless it is already running.
        ''' </summary>
        Public Sub Connect()
            If m_Thread IsNot Nothing AndAlso m_Thread.IsAlive Then Return
            ThreadStopEvent.Reset()
            m_Thread = New Thread(AddressOf ThreadMain) With {.Name = Name, .IsBackground = True}
            m_Thread.Start()
        End Sub

        ''' <summary>
        ''' Asks ThreadMain to stop and waits up to Timeout_ms for it; True when the thread has ended.
        ''' </summary>
        Public Function Disconnect(Timeout_ms As Integer) As Boolean
            ThreadStopEvent.Set()
            If m_Thread Is Nothing Then Return True
            Return m_Thread.Join(Timeout_ms)
        End Function

    End Class

End Namespace
