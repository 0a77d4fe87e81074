''' <summary>The remote calls of IEDKB07, through remoting as a client makes them.</summary>
<Collection("Service")>
Public Class RemoteCallTests
    ''' <summary>
    ''' xUnit passes in the collection's one ServiceFixture, which the test-mode test uses to
    ''' restart the service.
    ''' </summary>
    Private ReadOnly m_service As ServiceFixture

    Public Sub New(ByVal service As ServiceFixture)
        m_service = service
    End Sub

    ''' <summary>A print job with documents of the given types and partner numbers.</summary>
    Private Shared Function NewJob(ByVal tgNummer As String, ByVal documents As IEnumerable(Of Tuple(Of Object, String))) As Integer
        ' Only the TG number is set here; ParamFile reads the job's filetimestamp back from the
        ' row.
        Dim job As Integer = CInt(Scalar("edoka", "insert into edex_bl_druckjob (tgnummer) values (@p0) returning druckjobnr", tgNummer))
        Dim position As Integer = 0
        For Each document As Tuple(Of Object, String) In documents
            ' Positions count from 0, and the document id is "D" & position; for example, the
            ' third document gets position 2 and "D2". Item1 becomes typ and Item2 becomes
            ' nrpar00.
            Query("edoka", "insert into edex_bl_druckjob_dokument (druckjobnr, position, nrpar00, typ, dokumentid) values (@p0, @p1, @p2, @p3, @p4)",
                  job, position, document.Item2, document.Item1, "D" & position)
            position += 1
        Next
        Return job
    End Function

    Private Shared Function ParamFile(ByVal folderSetting As String, ByVal tg As String, ByVal part As String, ByVal job As Integer, ByVal extension As String) As String
        ' Builds the parameter file path as tg & part & filetimestamp & extension inside the
        ' folder that the named setting gives.
        Dim stamp As String = CStr(Scalar("edoka", "select filetimestamp from edex_bl_druckjob where druckjobnr = @p0", job))
        Return Path.Combine(Setting(folderSetting), tg & part & stamp & extension)
    End Function

    <Fact>
    Public Sub GetDokumentBLPDF_writes_the_parameter_files_in_packages_and_sets_status_1()
        Dim tg As String = NewTgNummer()
        ' 25 documents: type 1 where i Mod 3 = 2, otherwise type 3; partner "123456789" at even i
        ' and "4711" at odd i, but none at i = 3. For example, i = 2 gives type 1 with
        ' "123456789", and i = 21 gives type 3 with "4711".
        Dim documents = Enumerable.Range(0, 25).Select(Function(i) Tuple.Create(Of Object, String)(If(i Mod 3 = 2, 1, 3), If(i = 3, Nothing, If(i Mod 2 = 0, "123456789", "4711"))))
        Dim job As Integer = NewJob(tg, documents)

        RemoteService().GetDokumentBLPDF(job)

        ' 25 documents in packages of 10 give the files 00, 01 and 02, with 10, 10 and 5 lines.
        Dim lines = {"00", "01", "02"}.Select(Function(part) File.ReadAllLines(ParamFile("ParamFileOutputPath", tg, part, job, ".txt"))).ToList()
        Assert.Equal({10, 10, 5}, lines.Select(Function(l) l.Length))
        ' Document 0 (type 3, nine-digit partner) gives BLDRUCK with NRDOK00, document 2 (type 1)
        ' gives BLDRUCK with NRDOC00, and documents 1 and 3 (partner "4711" or none) give
        ' BLDRUCKAVQ, where a missing partner is written as ''.
        Assert.Equal("BLDRUCK [-o Dok00000.pdf] [-i where NRPAR00 = '123456789' and NRDOK00 = 'D0']", lines(0)(0))
        Assert.Equal("BLDRUCKAVQ [-o Dok00001.pdf] [-i where BPKEYNRINHAB = '4711' and MAILINGID = 'D1']", lines(0)(1))
        Assert.Equal("BLDRUCK [-o Dok00002.pdf] [-i where NRPAR00 = '123456789' and NRDOC00 = 'D2']", lines(0)(2))
        Assert.Equal("BLDRUCKAVQ [-o Dok00003.pdf] [-i where BPKEYNRINHAB = '' and MAILINGID = 'D3']", lines(0)(3))
        ' Output names keep counting across files: document 21 is the second line of file 02.
        Assert.Equal("BLDRUCKAVQ [-o Dok00021.pdf] [-i where BPKEYNRINHAB = '4711' and MAILINGID = 'D21']", lines(2)(1))
        Dim parts As DataTable = Query("edoka", "select partno, anzahl_dokumente from edex_bl_druckjob_part where druckjobnr = @p0 order by partno", job)
        ' Part rows exist only for files 01 and 02, as parts 1 and 2 with their document counts;
        ' the job row gets status 1 and anzparts 2.
        Assert.Equal({"1:10", "2:5"}, parts.Rows.Cast(Of DataRow).Select(Function(r) r(0) & ":" & r(1)))
        Dim row As DataRow = Query("edoka", "select status, anzparts from edex_bl_druckjob where druckjobnr = @p0", job).Rows(0)
        Assert.Equal({1, 2}, {CInt(row(0)), CInt(row(1))})
    End Sub

    <Fact>
    Public Sub GetDokumentBLPDF_renames_the_files_when_a_part_cannot_be_recorded()
        Dim tg As String = NewTgNummer()
        Dim job As Integer = NewJob(tg, Enumerable.Range(0, 12).Select(Function(i) Tuple.Create(Of Object, String)(1, "4711")))
        ' Part row 1 exists before the call, so recording part 1 fails.
        Query("edoka", "insert into edex_bl_druckjob_part (druckjobnr, partno) values (@p0, 1)", job)
        Dim before As Integer = LastEntryNumber()

        RemoteService().GetDokumentBLPDF(job)

        Assert.Contains(EntriesSince(before), Function(e) e.StartsWith("EDKB07: Fehler bei Create_Printjob"))
        ' Despite the journalled error, 12 documents still end up as a file of 10 lines and a file
        ' of 2 lines.
        Assert.Equal(10, File.ReadAllLines(ParamFile("ParamFileOutputPath", tg, "00", job, ".txt")).Length)
        Assert.Equal(2, File.ReadAllLines(ParamFile("ParamFileOutputPath", tg, "01", job, ".txt")).Length)
    End Sub

    <Fact>
    Public Sub GetDokumentBLPDF_of_a_job_without_creation_date_still_sets_status_1()
        Dim tg As String = NewTgNummer()
        Dim job As Integer = NewJob(tg, {Tuple.Create(Of Object, String)(1, "4711")})
        ' Removes the creation date, so the call must cope with a null erstellt_am.
        Query("edoka", "update edex_bl_druckjob set erstellt_am = null where druckjobnr = @p0", job)

        RemoteService().GetDokumentBLPDF(job)

        Assert.Equal(1, CInt(Scalar("edoka", "select status from edex_bl_druckjob where druckjobnr = @p0", job)))
    End Sub

    <Fact>
    Public Sub GetDokumentBLPDF_in_test_mode_writes_only_the_marker_file()
        Dim tg As String = NewTgNummer()
        Dim job As Integer = NewJob(tg, {Tuple.Create(Of Object, String)(3, "123456789")})
        ' A copy of the service folder with UseTestMode set to True, from which the service is
        ' restarted.
        Dim bin As String = CopyOfServiceBin(Sub(doc) doc.SelectSingleNode("/Configuration/UseTestMode").InnerText = "True")
        m_service.Restart(bin)
        Try
            RemoteService().GetDokumentBLPDF(job)
        Finally
            ' Finally restores the normal service even when the call throws, so the later tests in
            ' the collection run on the usual settings; the copy is deleted afterwards.
            m_service.Restart(ServiceBin)
            Directory.Delete(bin, True)
        End Try

        Assert.Equal("Test BL-Dokumentanforderung", File.ReadAllText(ParamFile("TestParamFilePath", tg, "00", job, ".txt")).Trim())
        Assert.False(File.Exists(ParamFile("ParamFileOutputPath", tg, "00", job, ".txt")))
        ' Test mode writes only the marker text, writes no file to ParamFileOutputPath, and leaves
        ' the status at 0.
        Assert.Equal(0, CInt(Scalar("edoka", "select status from edex_bl_druckjob where druckjobnr = @p0", job)))
    End Sub
    ''' <summary>
    ''' Four documents: Typ 1 as an Office document, Typ 2 with a nine-digit and with a ten-digit
    ''' partner number, and Typ 3 of type ZVPAPIER01.
    ''' </summary>
    Private Shared Function MehrfachRows() As DataTable
        Dim table As New DataTable("Dokumente")
        table.Columns.Add("DokumentId") : table.Columns.Add("PartnerNr") : table.Columns.Add("Typ", GetType(Integer))
        table.Columns.Add("OfficeDokument", GetType(Boolean)) : table.Columns.Add("DokumentTyp") : table.Columns.Add("Auftragnr")
        table.Columns.Add("PartnerName") : table.Columns.Add("Erstellungsdatum")
        table.Rows.Add("E1", "12345", 1, True, "Vertrag", "A1", "Muster", "2026-12-01")
        table.Rows.Add("H2", "123456789", 2, False, "Auszug", "A2", "Muster", "2026-12-01")
        table.Rows.Add("H3", "1234567890", 2, False, "Auszug", "A3", "Muster", "2026-12-01")
        table.Rows.Add("Z4", "555", 3, False, "ZVPAPIER01", "A4", "Muster", "2026-12-01")
        Return table
    End Function

    ''' <summary>Calls GetColdMehrfachDruck, plays Cold on its request file and returns the output.</summary>
    Private Shared Function MehrfachDruck(ByVal tg As String, ByVal cold As Action(Of String)) As Object
        ' This folder comes from the separate settings file EDKB07_ColdMehrfach.XML.
        Dim folder As String = Setting("ParamFileOutputPath", "EDKB07_ColdMehrfach.XML")
        ' "not set" tells an output that the call never touched apart from one that it set to
        ' Nothing.
        Dim output As Object = "not set"
        ' The remote call blocks until Cold answers, so it runs on a task while the test plays
        ' Cold.
        Dim remoteCall As Threading.Tasks.Task = Threading.Tasks.Task.Run(Sub() RemoteService().GetColdMehrfachDruck(tg, 77, MehrfachRows(), output))
        Dim request As String = Nothing
        Assert.True(WaitUntil(Function()
                                  request = Directory.GetFiles(folder, tg & "00*.txt").FirstOrDefault()
                                  Return request IsNot Nothing
                              End Function))
        ' Removing ".txt" (4 characters) leaves the stem, to which the cold action appends .pdf,
        ' .ret or .FAILED.
        cold(request.Substring(0, request.Length - 4))
        ' Waits up to 30 seconds for the call to return once the answer is written.
        Assert.True(remoteCall.Wait(30000))
        Return output
    End Function

    <Fact>
    Public Sub GetColdMehrfachDruck_writes_the_request_and_returns_the_pdf_of_Cold()
        Dim tg As String = NewTgNummer()
        Dim pdf As Byte() = MakePdf("Mehrfach")
        Dim name As String = Nothing
        Dim output As Object = MehrfachDruck(tg, Sub(request)
                                                      name = Path.GetFileName(request)
                                                      File.WriteAllBytes(request & ".pdf", pdf)
                                                      File.WriteAllText(request & ".ret", "OK")
                                                  End Sub)

        ' Each line's output name is the stem followed by a counter 001 to 004. Typ 1 gives
        ' MDEDOKA with PAGINATOR, Typ 2 with nine digits gives MDHOST, Typ 2 with ten digits gives
        ' MDAVQ with AUFTRAG, and Typ 3 gives MDZV with DOKTYP cut to six characters, so
        ' "ZVPAPIER01" becomes "ZVPAPI".
        Assert.Equal({"MDEDOKA [-o " & name & "001.pdf] [-i where NRPAR00 = '12345' and DOKID = 'E1' and DOKTYP = 'Vertrag' and PAGINATOR = 'E1']",
                      "MDHOST [-o " & name & "002.pdf] [-i where NRPAR00 = '123456789' and NRDOC00 = 'H2' and DOKTYP = 'Auszug']",
                      "MDAVQ [-o " & name & "003.pdf] [-i where BPKEYNRINHAB = '1234567890' and MAILINGID = 'H3' and AUFTRAG = 'A3']",
                      "MDZV [-o " & name & "004.pdf] [-i where NRPAR00 = '555' and DOKID = 'Z4' and DOKTYP = 'ZVPAPI']"},
                     File.ReadAllLines(Path.Combine(Setting("ParamFileOutputPath", "EDKB07_ColdMehrfach.XML"), name & ".txt")))
        Assert.Equal(pdf, CType(output, Byte()))
    End Sub

    <Fact>
    Public Sub GetColdMehrfachDruck_returns_Nothing_when_Cold_fails()
        Dim tg As String = NewTgNummer()
        Dim output As Object = MehrfachDruck(tg, Sub(request) File.WriteAllText(request & ".FAILED", ""))
        ' After a .FAILED answer, the ByRef output is replaced by Nothing.
        Assert.Null(output)
    End Sub
End Class
