''' <summary>Cold's return files in ColdOutputFolder.</summary>
<Collection("Service")>
Public Class ColdReturnTests
    ''' <summary>
    ''' Stamp is stored as each job's filetimestamp and is also part of every delivered file name,
    ''' as tgnummer &amp; part &amp; Stamp, so the file names and the job rows agree.
    ''' </summary>
    Private Const Stamp As String = "20261216093000"
    ''' <summary>
    ''' One PDF for the whole class, so the bytes stored by the service can be compared with it.
    ''' </summary>
    Private ReadOnly m_pdf As Byte() = MakePdf("Cold")

    ''' <summary>A print job for a new TG number; returns its number.</summary>
    Private Shared Function NewJob(ByVal tgNummer As String) As Integer
        ' Inserts a job with three documents, and the returning clause hands back the generated
        ' druckjobnr, which Scalar reads from the first row.
        Return CInt(Scalar("edoka", "insert into edex_bl_druckjob (tgnummer, filetimestamp, anzahl_dokumente, nrpar00, bkpar00) values (@p0, @p1, 3, 4711, 'Muster') returning druckjobnr", tgNummer, Stamp))
    End Function

    Private Shared Function Status(ByVal job As Integer) As Integer
        Return CInt(Scalar("edoka", "select status from edex_bl_druckjob where druckjobnr = @p0", job))
    End Function

    Private Shared Function JobPdf(ByVal job As Integer) As Object
        Return Scalar("edoka", "select pdfdokument from edex_bl_druckjob where druckjobnr = @p0", job)
    End Function

    Private Shared Function ColdFile(ByVal name As String) As String
        Return Path.Combine(Setting("ColdOutputFolder"), name)
    End Function

    ''' <summary>
    ''' The PDF goes into EDKB07OutputFolder and the .ret file goes into ColdOutputFolder, under the
    ''' same stem; for example, "TG123456" and part "00" give TG12345600 &amp; Stamp &amp; ".pdf"
    ''' and ".ret". The PDF is written first, so it is already in place when the .ret file appears.
    ''' </summary>
    Private Sub Deliver(ByVal tgNummer As String, ByVal part As String, ByVal retText As String)
        File.WriteAllBytes(Path.Combine(Setting("EDKB07OutputFolder"), tgNummer & part & Stamp & ".pdf"), m_pdf)
        File.WriteAllText(ColdFile(tgNummer & part & Stamp & ".ret"), retText)
    End Sub

    <Fact>
    Public Sub A_ret_file_stores_the_pdf_in_the_job_and_sets_status_2()
        Dim tg As String = NewTgNummer()
        Dim job As Integer = NewJob(tg)
        Deliver(tg, "00", "OK" & vbLf)

        ' WaitUntil polls for up to its default 40 seconds, because the service picks up the file
        ' on its own schedule.
        Assert.True(WaitUntil(Function() Status(job) = 2))
        Assert.Equal(m_pdf, CType(JobPdf(job), Byte()))
        ' After processing, the .ret file must be gone, and it must not be left behind under the
        ' .ret_done name.
        Assert.False(File.Exists(ColdFile(tg & "00" & Stamp & ".ret")))
        Assert.False(File.Exists(ColdFile(tg & "00" & Stamp & ".ret_done")))
    End Sub

    <Fact>
    Public Sub A_ret_file_finds_a_job_whose_user_id_is_stored_in_lower_case()
        Dim tg As String = NewTgNummer()
        ' The job row holds the TG number in lower case while the file name keeps it in upper
        ' case; status 2 shows that the two still matched.
        Dim job As Integer = NewJob(LCase(tg))
        Deliver(tg, "00", "OK" & vbLf)

        Assert.True(WaitUntil(Function() Status(job) = 2))
        Assert.Equal(m_pdf, CType(JobPdf(job), Byte()))
    End Sub

    <Fact>
    Public Sub A_ret_file_of_a_part_stores_the_pdf_in_the_part_row()
        Dim tg As String = NewTgNummer()
        Dim job As Integer = NewJob(tg)
        ' Part row 1 is the one that the file part "01" addresses.
        Query("edoka", "insert into edex_bl_druckjob_part (druckjobnr, partno, anzahl_dokumente) values (@p0, 1, 3)", job)
        Deliver(tg, "01", "OK" & vbLf)

        Assert.True(WaitUntil(Function() Status(job) = 2))
        Assert.Equal(m_pdf, CType(Scalar("edoka", "select pdfdokument from edex_bl_druckjob_part where druckjobnr = @p0 and partno = 1", job), Byte()))
        ' The job row's own pdfdokument stays null, because the PDF went only to the part row.
        Assert.IsType(Of DBNull)(JobPdf(job))
    End Sub

    <Fact>
    Public Sub An_empty_ret_file_of_a_part_sets_status_3_on_the_job_and_the_part()
        Dim tg As String = NewTgNummer()
        Dim job As Integer = NewJob(tg)
        Query("edoka", "insert into edex_bl_druckjob_part (druckjobnr, partno, anzahl_dokumente) values (@p0, 1, 3)", job)
        ' An empty .ret text instead of "OK" has to mark both the job and its part as failed.
        Deliver(tg, "01", "")

        Assert.True(WaitUntil(Function() Status(job) = 3))
        Assert.Equal(3, CInt(Scalar("edoka", "select status from edex_bl_druckjob_part where druckjobnr = @p0 and partno = 1", job)))
        Assert.IsType(Of DBNull)(JobPdf(job))
    End Sub

    <Fact>
    Public Sub A_pdf_that_cannot_be_stored_sets_status_3()
        Dim tg As String = NewTgNummer()
        Dim job As Integer = NewJob(tg)
        ' Only a .ret file is written, with no PDF beside it and no part row for part 01, so
        ' nothing can be stored and the job gets status 3.
        File.WriteAllText(ColdFile(tg & "01" & Stamp & ".ret"), "OK" & vbLf)

        Assert.True(WaitUntil(Function() Status(job) = 3))
    End Sub

    Private Shared Function EdokaConnections() As Integer
        ' Counts the open sessions on the edoka database, so the count after the failures can be
        ' compared with the count before.
        Return CInt(Scalar("edoka", "select count(*) from pg_stat_activity where datname = 'edoka'"))
    End Function

    ''' <summary>No job for part 00, no part row for part 01; the service's pool then serves the next job.</summary>
    <Fact>
    Public Sub Pdfs_that_cannot_be_stored_release_their_database_connections()
        Dim before As Integer = EdokaConnections()
        Dim tg As String = NewTgNummer()
        Dim job As Integer = NewJob(tg)
        ' Two failed stores in a row: part 00 of a TG number that has no job, then part 01 of a
        ' job that has no part row.
        Deliver(NewTgNummer(), "00", "OK" & vbLf)
        Deliver(tg, "01", "OK" & vbLf)
        Assert.True(WaitUntil(Function() Status(job) = 3))

        Dim nextTg As String = NewTgNummer()
        Dim nextJob As Integer = NewJob(nextTg)
        Deliver(nextTg, "00", "OK" & vbLf)
        ' The next job still reaching status 2 shows that the service can still get a database
        ' connection after the failures.
        Assert.True(WaitUntil(Function() Status(nextJob) = 2))
        ' At most one connection more than before the test is accepted.
        Assert.InRange(EdokaConnections(), 0, before + 1)
    End Sub

    <Fact>
    Public Sub A_FAILED_file_sets_status_3()
        Dim tg As String = NewTgNummer()
        Dim job As Integer = NewJob(tg)
        ' An empty .FAILED file, with no .ret file, is enough to set status 3.
        File.WriteAllText(ColdFile(tg & "00" & Stamp & ".FAILED"), "")

        Assert.True(WaitUntil(Function() Status(job) = 3))
    End Sub
End Class
