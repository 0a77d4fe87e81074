''' <summary>One running service for the tests of its file and remote jobs.</summary>
Public Class ServiceFixture
    Implements IDisposable

    Private m_service As Process = StartService()

    ''' <summary>Runs the service from another folder instead.</summary>
    Public Sub Restart(ByVal bin As String)
        StopService(m_service)
        m_service = StartService(bin)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        StopService(m_service)
    End Sub
End Class

<CollectionDefinition("Service")>
Public Class ServiceCollection
    Implements ICollectionFixture(Of ServiceFixture)
End Class
