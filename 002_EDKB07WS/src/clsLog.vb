''' <summary>
''' The service's journal: Startlog opens a journal in the journale database, InsertJournale adds
''' entries to the journal that was started last in this process. The watcher and the remote calls
''' share the one journal connection, so they write one after the other.
''' </summary>
Public Class clsLog

    Public Enum Enum_InfoTyp
        Keine
        Information
        Warnung
        Fehler
    End Enum

    Public Sub Startlog(ByVal applikationnr As Integer)
        Dim journal As New edokadb.clsJournal
        journal.cpMainConnectionProvider = conn_journale
        journal.iApplikationnr = applikationnr
        journal.daStart = Now
        journal.bFehlerhaft = False
        SyncLock conn_journale
            conn_journale.OpenConnection()
            Try
                journal.Insert()
                m_journalid = journal.iJournalnr.Value
            Finally
                conn_journale.CloseConnection(True)
            End Try
        End SyncLock
    End Sub

    Public Sub InsertJournale(ByVal text As String, ByVal typ As Enum_InfoTyp)
        Dim eintrag As New edokadb.clsJournaleintrag
        eintrag.cpMainConnectionProvider = conn_journale
        eintrag.iJournalnr = CInt(m_journalid)
        eintrag.sEintrag = text
        eintrag.daDatumzeit = Now
        SyncLock conn_journale
            conn_journale.OpenConnection()
            Try
                eintrag.Insert()
            Finally
                conn_journale.CloseConnection(True)
            End Try
        End SyncLock
    End Sub

End Class
