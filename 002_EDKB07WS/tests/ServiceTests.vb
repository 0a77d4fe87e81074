''' <summary>The service started and stopped as mono-service runs it.</summary>
Public Class ServiceTests
    Private Shared Function IsRunning() As Boolean
        ' Program 6 is the program whose running flag bms.Logging sets in Start and clears in
        ' Ende.
        Return CBool(Scalar("bms", "select isrunning from programm where programmid = 6"))
    End Function

    <Fact>
    Public Sub Start_and_stop_are_journalled_and_mark_the_program_running()
        Dim before As Integer = LastEntryNumber()
        ' The class is not in the "Service" collection, so it starts and stops its own service
        ' process.
        Dim service As Process = StartService()
        Try
            Assert.Contains(EntriesSince(before), Function(e) e.StartsWith("EDKB07: Start EDKB07"))
            Assert.True(IsRunning())
        Finally
            StopService(service)
        End Try
        Assert.Contains(EntriesSince(before), Function(e) e.StartsWith("EDKB07: Stop EDKB07"))
        Assert.False(IsRunning())
    End Sub

    <Fact>
    Public Sub A_node_missing_from_the_settings_stops_the_start_with_a_journal_entry()
        ' The copy lacks the DokPerPackage node, so the start must fail with an error entry and no
        ' start entry.
        Dim bin As String = CopyOfServiceBin(Sub(doc) doc.DocumentElement.RemoveChild(doc.SelectSingleNode("/Configuration/DokPerPackage")))
        Dim before As Integer = LastEntryNumber()
        ' StartService returns on an error entry as well as on a start entry, so a failed start
        ' does not time out.
        StopService(StartService(bin))
        Assert.Contains(EntriesSince(before), Function(e) e.StartsWith("EDKB07: Fehler beim Starten von EDKB07"))
        Assert.DoesNotContain(EntriesSince(before), Function(e) e.StartsWith("EDKB07: Start EDKB07"))
        Directory.Delete(bin, True)
    End Sub
End Class
