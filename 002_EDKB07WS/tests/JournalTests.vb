Imports System.Data.SqlClient

''' <summary>The journal through clsLog and the journal classes, on the journale database.</summary>
Public Class JournalTests
    ''' <summary>
    ''' xUnit creates the class anew for each test, so every test first sets the connection strings
    ''' and m_log that the journal classes read.
    ''' </summary>
    Public Sub New()
        UseServiceSettings()
    End Sub

    ''' <summary>
    ''' A fresh entry object on conn_journale, keyed by number; its SelectOne, Update and Delete
    ''' address that one row.
    ''' </summary>
    Private Shared Function Entry(ByVal number As Data.SqlTypes.SqlInt32) As edokadb.clsJournaleintrag
        Dim eintrag As New edokadb.clsJournaleintrag
        eintrag.cpMainConnectionProvider = conn_journale
        eintrag.iJournaleintragnr = number
        Return eintrag
    End Function

    <Fact>
    Public Sub Startlog_and_InsertJournale_are_found_again()
        Dim text As String = "EDKB07: Journaltest " & Guid.NewGuid().ToString()
        Dim log As New clsLog
        ' Startlog stores the new journal number in the global m_journalid, which InsertJournale
        ' and the lookup below both read.
        log.Startlog(1)
        log.InsertJournale(text, clsLog.Enum_InfoTyp.Keine)

        Dim journal As New edokadb.clsJournal
        journal.cpMainConnectionProvider = conn_journale
        journal.iJournalnr = CInt(m_journalid)
        ' The table classes run on conn_journale, so the test opens it around its selects, as
        ' clsLog does around its inserts.
        conn_journale.OpenConnection()
        Try
            Assert.Equal(1, journal.SelectOne().Rows.Count)
            Assert.Equal(1, journal.iApplikationnr.Value)
            Dim entries As DataTable = New edokadb.clsJournaleintrag With {.cpMainConnectionProvider = conn_journale}.SelectAll()
            ' SelectAll reads every entry; the GUID in the text, together with the journal number,
            ' picks out this test's own entry.
            Assert.True(entries.Rows.Cast(Of DataRow).Any(Function(r) CStr(r("eintrag")) = text AndAlso CLng(r("journalnr")) = m_journalid))
        Finally
            conn_journale.CloseConnection(True)
        End Try
    End Sub

    <Fact>
    Public Sub Entries_written_from_several_threads_at_once_are_all_stored()
        Dim text As String = "EDKB07: gleichzeitig " & Guid.NewGuid().ToString()
        Dim log As New clsLog
        log.Startlog(1)
        ' Eight inserts run at once on the one shared connection, which clsLog takes under
        ' SyncLock; a count of 8 shows that no entry was lost.
        Threading.Tasks.Parallel.For(0, 8, Sub(i) log.InsertJournale(text, clsLog.Enum_InfoTyp.Keine))
        Assert.Equal(8, CInt(Scalar("journale", "select count(*) from journaleintrag where eintrag = @p0", text)))
    End Sub

    <Fact>
    Public Sub Update_and_Delete_of_an_entry_take_effect()
        Dim log As New clsLog
        log.Startlog(1)
        log.InsertJournale("EDKB07: vor Update", clsLog.Enum_InfoTyp.Keine)
        ' The highest entry number is taken as the entry just written; the tests in the assembly
        ' run one after another.
        Dim number As Integer = LastEntryNumber()

        conn_journale.OpenConnection()
        Try
            Dim eintrag As edokadb.clsJournaleintrag = Entry(number)
            eintrag.SelectOne()
            eintrag.sEintrag = "EDKB07: nach Update"
            eintrag.Update()
            ' Each check uses a new Entry object, so the result is read back from the database and
            ' not from eintrag.
            Assert.Equal("EDKB07: nach Update", Entry(number).SelectOne().Rows(0)("eintrag"))

            Entry(number).Delete()
            Assert.Equal(0, Entry(number).SelectOne().Rows.Count)
        Finally
            conn_journale.CloseConnection(True)
        End Try
    End Sub

    <Fact>
    Public Sub SelectOne_of_a_journal_that_does_not_exist_returns_an_empty_table()
        Dim journal As New edokadb.clsJournal
        journal.cpMainConnectionProvider = conn_journale
        ' No journal has number -1; SelectOne then returns an empty table rather than throwing.
        journal.iJournalnr = -1
        conn_journale.OpenConnection()
        Try
            Assert.Equal(0, journal.SelectOne().Rows.Count)
        Finally
            conn_journale.CloseConnection(True)
        End Try
    End Sub

    <Fact>
    Public Sub Entry_for_a_journal_that_does_not_exist_reaches_the_caller_wrapped()
        ' With m_journalid set to -1, the entry refers to a missing journal, and the foreign key
        ' rejects it; the SqlException arrives as the inner exception of the table class's own
        ' exception.
        m_journalid = -1
        Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() Call New clsLog().InsertJournale("EDKB07: ohne Journal", clsLog.Enum_InfoTyp.Keine))
        Assert.Equal("clsJournaleintrag::Insert::Error occured.", ex.Message)
        Assert.IsType(Of SqlException)(ex.InnerException)
        Assert.Contains("foreign key", ex.InnerException.Message)
    End Sub
End Class
