''' <summary>The print-ready PDF of RCVerarbeitung.PrintJobF, through remoting.</summary>
<Collection("Service")>
Public Class PrintTests
    ''' <summary>
    ''' A proxy to RCVerarbeitung at the service's TCP address; ServiceUrl registers the client
    ''' channel first.
    ''' </summary>
    Private Shared Function Print() As RCVerarbeitung
        Return CType(Activator.GetObject(GetType(RCVerarbeitung), ServiceUrl()), RCVerarbeitung)
    End Function

    ''' <summary>An order of its print job with three document pages; returns the order number.</summary>
    Private Shared Function NewOrder(ByVal werbung As Boolean, ByRef job As Integer) As Integer
        ' The random order number also forms the receipt's document id; for example, 123456 gives
        ' "Q123456".
        Dim alnr As Integer = NewNumber()
        Dim quittung As String = "Q" & alnr
        ' The job holds a three-page PDF labelled Dok1 to Dok3, and its number goes back to the
        ' caller through the ByRef job parameter.
        job = CInt(Scalar("edoka", "insert into edex_bl_druckjob (tgnummer, pdfdokument) values (@p0, @p1) returning druckjobnr", NewTgNummer(), MakePdf("Dok1", "Dok2", "Dok3")))
        Query("edoka", "insert into edex_bl_auftrag (alnr, druckjobnr, dokumentid_quittung) values (@p0, @p1, @p2)", alnr, job, quittung)
        ' Two contract rows for the order: one with the given werbung and one without.
        Query("edoka", "insert into edex_bl_vertrag (alnr, werbung) values (@p0, @p1), (@p0, false)", alnr, werbung)
        Query("edoka", "insert into dokument (dokumentid, dokumentname) values (@p0, 'Quittung.docx')", quittung)
        ' The receipt document is four bytes, which PrintJobF fetches into the work folder as a
        ' .docx file (checked at 442).
        Query("edoka", "insert into doks (dokumentid, dokument) values (@p0, @p1)", quittung, New Byte() {1, 2, 3, 4})
        Return alnr
    End Function

    <Fact>
    Public Sub PrintJobF_stores_the_print_ready_pdf_of_the_job()
        Dim job As Integer
        Dim alnr As Integer = NewOrder(True, job)

        ' Part number 0 addresses the job row itself; 1 addresses part row 1.
        Print().PrintJobF(alnr, 0)

        Dim pdf = Scalar("edoka", "select pdfdokument_aufbereitet from edex_bl_druckjob where druckjobnr = @p0", job)
        ' With werbung set, the expected output is StartblattWerbung, two blank pages, the three
        ' document pages, Beilage1 and Schlussblatt; a blank page reads as "".
        Assert.Equal({"StartblattWerbung", "", "", "Dok1", "Dok2", "Dok3", "Beilage1", "Schlussblatt"}, PageLabels(CType(pdf, Byte())))
    End Sub

    <Fact>
    Public Sub PrintJobF_of_a_part_without_Werbung_stores_on_the_part_row()
        Dim job As Integer
        Dim alnr As Integer = NewOrder(False, job)
        ' The part row carries its own two-page PDF, which replaces the job's documents in the
        ' output.
        Query("edoka", "insert into edex_bl_druckjob_part (druckjobnr, partno, pdfdokument) values (@p0, 1, @p1)", job, MakePdf("Teil1", "Teil2"))

        Print().PrintJobF(alnr, 1)

        Dim pdf = Scalar("edoka", "select pdfdokument_aufbereitet from edex_bl_druckjob_part where druckjobnr = @p0 and partno = 1", job)
        ' Without werbung, the output is Startblatt, one blank page, then the part's pages,
        ' Beilage1 and Schlussblatt.
        Assert.Equal({"Startblatt", "", "Teil1", "Teil2", "Beilage1", "Schlussblatt"}, PageLabels(CType(pdf, Byte())))
        Assert.IsType(Of DBNull)(Scalar("edoka", "select pdfdokument_aufbereitet from edex_bl_druckjob where druckjobnr = @p0", job))
    End Sub

    <Fact>
    Public Sub PrintJobF_of_documents_that_are_no_pdf_stores_nothing_and_leaves_the_fetched_files_whole()
        Dim job As Integer
        Dim alnr As Integer = NewOrder(False, job)
        ' Bytes that are not a PDF, so the output cannot be built.
        Dim documents As Byte() = Text.Encoding.ASCII.GetBytes("no PDF")
        Query("edoka", "update edex_bl_druckjob set pdfdokument = @p0 where druckjobnr = @p1", documents, job)

        Print().PrintJobF(alnr, 0)

        Assert.IsType(Of DBNull)(Scalar("edoka", "select pdfdokument_aufbereitet from edex_bl_druckjob where druckjobnr = @p0", job))
        Dim work As String = Setting("Workverzeichnis")
        ' Single requires exactly one fetched file of each kind named after the receipt id, and
        ' the equality checks that its bytes arrived unchanged.
        Assert.Equal(documents, File.ReadAllBytes(Directory.GetFiles(work, "*_Q" & alnr & "_docs.pdf").Single()))
        Assert.Equal(New Byte() {1, 2, 3, 4}, File.ReadAllBytes(Directory.GetFiles(work, "*_Q" & alnr & ".docx").Single()))
    End Sub

    <Fact>
    Public Sub PrintJobF_of_an_unknown_order_stores_nothing_and_logs_the_error()
        Dim alnr As Integer = NewNumber()
        ' MONO_EVENTLOG_TYPE has the form "local:" followed by a folder; removing the prefix
        ' leaves the folder that the event log writes into.
        Dim eventLog As String = Environment.GetEnvironmentVariable("MONO_EVENTLOG_TYPE").Substring("local:".Length)

        Print().PrintJobF(alnr, 0)

        ' Every .log file under that folder is searched for "Printjob:" & alnr & ":" for up to 10
        ' seconds.
        Assert.True(WaitUntil(Function() Directory.GetFiles(eventLog, "*.log", SearchOption.AllDirectories) _
                                  .Any(Function(f) File.ReadAllText(f).Contains("Printjob:" & alnr & ":")), 10))
    End Sub
End Class
