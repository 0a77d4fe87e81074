''' <summary>One running service for the tests of its file and remote jobs.</summary>
Public Class ServiceFixture
    Implements IDisposable

    Private ReadOnly m_service As Process = StartService()

    Public Sub Dispose() Implements IDisposable.Dispose
        StopService(m_service)
    End Sub
End Class

<CollectionDefinition("Service")>
Public Class ServiceCollection
    Implements ICollectionFixture(Of ServiceFixture)
End Class
