Public MustInherit Class ThreadWrapperBase
    Public ReadOnly Thread As Threading.Thread
    Private m_IsRunning As Boolean
    ''' <summary>
    ''' Occurs when task was started by user but is still running
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Public Event TaskAborted(ByVal sender As Object, ByVal e As String)

    Protected MustOverride Sub DoTask()

    Public Sub New()
        Thread = New Threading.Thread(AddressOf StartTask)
    End Sub

    Public Overridable Sub Start()
        Thread.Start()
    End Sub

    Public Overridable Sub [Stop]()
        m_IsRunning = False
        Thread.Abort()
        RaiseEvent TaskAborted(Me, "Thread aborted by user.")
    End Sub

    Private Sub StartTask()
        m_IsRunning = True
        DoTask()
        m_IsRunning = False
    End Sub

    Public ReadOnly Property IsRunning() As Boolean
        Get
            Return m_IsRunning
        End Get
    End Property
End Class
