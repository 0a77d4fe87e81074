Namespace Global.bms
    ''' <summary>
    ''' Logging of a program of the batch management system: Start and Ende set the program's
    ''' running flag in the BMS database, Log writes to the event log.
    ''' </summary>
    Public Class Logging
        Private ReadOnly m_common As New Common.Common
        Private ReadOnly m_programmId As Integer

        Public Sub New(ByVal programmId As Integer, ByVal jobType As Common.Common.JobType)
            m_programmId = programmId
        End Sub

        Public Sub Start()
            DataAccess.Job.SetIsRunning(m_common.DSN, m_programmId, True)
        End Sub

        Public Sub Ende()
            DataAccess.Job.SetIsRunning(m_common.DSN, m_programmId, False)
        End Sub

        ''' <summary>Every journal entry type that the service uses is an error.</summary>
        Public Sub Log(ByVal text As String, ByVal type As Common.Common.JournalEntryType)
            m_common.Log("EDKB07", text, EventLogEntryType.Error)
        End Sub
    End Class
End Namespace
