''' <summary>
''' Builds one print-ready PDF for an order (alnr) and one party, then stores it back in the
''' print-job table. Print_Docs drives every step: it loads the order row, derives a timestamped set
''' of file names from the Quittung's document id, and copies templates and stored documents into
''' the work directory. Word then fills the summary with the order's columns and saves the summary
''' and the Quittung as PDF into PDFdir, and Acrobat merges all pieces into one file. The
''' module-level fields carry state between steps, so the helpers only work after Print_Docs has set
''' alnr, TmpData, dokumentid, FileExtension and the file names. Party 0 uses edex_bl_druckjob and
''' includes the Quittung; any other number uses the matching edex_bl_druckjob_part row and leaves
''' the Quittung out.
''' </summary>
Module ModPrintjob
  ''' <summary>
  ''' Order number of the current run, set by Print_Docs and read by the helpers that take no order
  ''' argument, such as Get_Filename.
  ''' </summary>
  Dim alnr As Integer

  ''' <summary>
  ''' Word instance used by Generate_Quittung; StartWord replaces it with an attached or newly
  ''' created instance before each run.
  ''' </summary>
  Dim objword As New Microsoft.Office.Interop.Word.Application
  Dim docword As New Microsoft.Office.Interop.Word.Document

  Dim Dokumentname_Dokumente As String
  Dim Dokumentname_Quittung As String
  Dim Dokumentname_Quittung_PS As String
  Dim Dokumentname_Quittung_PDF As String
  Dim Dokumentname_Summary As String
  Dim Dokumentname_Summary_PS As String
  Dim Dokumentname_Summary_PDF As String
  Dim Dokumentname_Startblatt As String
  Dim Dokumentname_Schlussblatt As String
  Dim Dokumentname_Startblatt_PDF As String
  Dim Dokumentname_Schlussblatt_PDF As String
  Dim Dokumentname_Dokumente_PDF As String

  ''' <summary>
  ''' Timestamp prefix in yyyyMMddHHmmss form, shared by all file names of one run so files from
  ''' separate runs do not collide unless they start in the same second.
  ''' </summary>
  Dim DokPrefix As String
  Dim dokumentid As String

  ''' <summary>
  ''' Order row returned by Get_ALDaten; only Rows(0) is read, for the document id, the druckjobnr
  ''' and the Word variables.
  ''' </summary>
  Dim TmpData As New System.Data.DataTable

  ''' <summary>
  ''' Upper-case last five characters of the Quittung's stored file name, reused by
  ''' Dokumente_Bereitstellen to pick the matching summary layout.
  ''' </summary>
  Dim FileExtension As String = ""

  ''' <summary>
  '''   Druckt alle Dokumente eines Auftrages aus
  ''' </summary>
  ''' <param name="intAlnr">Auftragsnummer</param>
  ''' <param name="partno">Parteinummer</param>
  ''' <returns>True=Ok</returns>
  ''' <remarks></remarks>
  Public Function Print_Docs(ByVal intalnr As Integer, ByVal partno As Integer) As Boolean

    Try
      alnr = intalnr
      TmpData = Get_ALDaten(alnr)

      ' Only the first row is used; an empty result throws here and ends in the Catch, which
      ' returns False.
      dokumentid = TmpData.Rows(0)("dokumentid_quittung")

      DokPrefix = Format(Now, "yyyyMMddHHmmss")
      ' Right takes the last five characters and UCase normalises them, so "x.docx" gives ".DOCX",
      ' while a name ending "x.doc" gives "X.DOC", which falls to Case Else and gets the ".doc"
      ' extension.
      Dim extension As String = UCase(Right(Get_Filename(dokumentid), 5))
      FileExtension = extension
      Select Case extension
        Case ".DOCX"
          Dokumentname_Quittung = DokPrefix & "_" & dokumentid & ".docx"
          Dokumentname_Summary = DokPrefix & "_" & dokumentid & "_Su.docx"
        Case ".DOTX"
          Dokumentname_Quittung = DokPrefix & "_" & dokumentid & ".dotx"
          Dokumentname_Summary = DokPrefix & "_" & dokumentid & "_Su.dotx"
        Case ".DOTM"
          Dokumentname_Quittung = DokPrefix & "_" & dokumentid & ".dotm"
          Dokumentname_Summary = DokPrefix & "_" & dokumentid & "_Su.dotm"
        Case ".DOCM"
          Dokumentname_Quittung = DokPrefix & "_" & dokumentid & ".docm"
          Dokumentname_Summary = DokPrefix & "_" & dokumentid & "_Su.docm"
        Case Else
          Dokumentname_Quittung = DokPrefix & "_" & dokumentid & ".doc"
          Dokumentname_Summary = DokPrefix & "_" & dokumentid & "_Su.doc"
      End Select

      ' PostScript and PDF names do not depend on the Word extension, e.g. prefix P and id D give
      ' P_D_Su.pdf for the summary and P_D_docs.pdf for the party documents.
      Dokumentname_Quittung_PS = DokPrefix & "_" & dokumentid & ".ps"
      Dokumentname_Quittung_PDF = DokPrefix & "_" & dokumentid & ".pdf"
      Dokumentname_Summary_PS = DokPrefix & "_" & dokumentid & "_Su.ps"
      Dokumentname_Summary_PDF = DokPrefix & "_" & dokumentid & "_Su.pdf"
      Dokumentname_Startblatt_PDF = DokPrefix & "_" & dokumentid & "_DB.pdf"
      Dokumentname_Schlussblatt_PDF = DokPrefix & "_" & dokumentid & "_SB.pdf"
      Dokumentname_Dokumente_PDF = DokPrefix & "_" & dokumentid & "_docs.pdf"

      ' Must run before Generate_Quittung, because it puts the summary layout, the Quittung and
      ' the party documents into the work directory; its failures throw and end in the Catch.
      Dokumente_Bereitstellen(partno)
      StartWord()

      PrintLog("Generate Quittung:" & alnr.ToString & ":" & partno.ToString, EventLogEntryType.Information)

      Generate_Quittung(alnr, partno)

      Dim warten As Integer

      ' Waits up to 50 one-second polls for the PDFs in PDFdir: party 0 needs both summary and
      ' Quittung, other parties only the summary. On timeout the loop just ends and the merge goes
      ' ahead with whatever exists.
      If partno = 0 Then
        For warten = 1 To 50
          If System.IO.File.Exists(PDFdir & Dokumentname_Quittung_PDF) And System.IO.File.Exists(PDFdir & Dokumentname_Summary_PDF) Then
            Exit For
          Else
            System.Threading.Thread.Sleep(1000)
          End If
        Next

      Else
        For warten = 1 To 50
          If System.IO.File.Exists(PDFdir & Dokumentname_Summary_PDF) Then
            Exit For
          Else
            System.Threading.Thread.Sleep(1000)
          End If
        Next

      End If

      ' Merges everything into Done_<prefix>_<id>_docs.pdf in the work directory, which SavePdf
      ' then reads.
      Generate_PDF(partno)

      SavePdf(partno)

      ' Removes the run's intermediate files from both directories; File.Delete does not throw
      ' when a file is already absent, so names never created for this party are harmless.
      System.IO.File.Delete(Workverzeichnis & Dokumentname_Summary)
      System.IO.File.Delete(Workverzeichnis & Dokumentname_Summary_PDF)
      System.IO.File.Delete(Workverzeichnis & Dokumentname_Quittung)
      System.IO.File.Delete(Workverzeichnis & Dokumentname_Quittung_PDF)
      System.IO.File.Delete(Workverzeichnis & Dokumentname_Schlussblatt_PDF)
      System.IO.File.Delete(Workverzeichnis & Dokumentname_Startblatt_PDF)
      System.IO.File.Delete(PDFdir & Dokumentname_Summary_PDF)
      System.IO.File.Delete(PDFdir & Dokumentname_Summary_PS)
      System.IO.File.Delete(PDFdir & Dokumentname_Quittung_PDF)
      System.IO.File.Delete(PDFdir & Dokumentname_Quittung_PS)
      System.IO.File.Delete(Workverzeichnis & Dokumentname_Dokumente_PDF)
      System.IO.File.Delete(Workverzeichnis & "Done_" & Dokumentname_Dokumente_PDF)

      Return True

    Catch Ex As Exception
      ' Any failure is written to both logs and reported as False; the intermediate files of the
      ' failed run stay in place.
      PrintLog("Printjob:" & LTrim(Str(alnr)) & ":" & Ex.Message, EventLogEntryType.Information)
      m_log.Log("ModPrintJob:Print_Docs:" & Ex.Message & Ex.StackTrace, Common.Common.JournalEntryType.ErrorEntry)
      Return False

    End Try

  End Function

  ''' <summary>
  '''   Erstellt Summary und, für Partei 0, Quittung als PDF im PDFdir
  ''' </summary>
  ''' <param name="alnr">Auftragsnummer</param>
  ''' <param name="partno">Parteinummer</param>
  ''' <remarks>The Summary takes the order's data and the number of contracts as variables.</remarks>
  Private Sub Generate_Quittung(ByVal alnr As Integer, ByVal partno As Integer)
    ' Format code passed to SaveAs2 so Word writes the document as PDF.
    Const wdFormatPDF As Integer = 17

    ' Opens the work copy of the summary layout, not the template in Vorlagenverzeichnis, so the
    ' template itself stays unchanged.
    docword = objword.Documents.Open(Workverzeichnis & Dokumentname_Summary)
    ' Each column of the order row becomes a document variable of the same name holding the value
    ' as text, which the layout can display through its fields.
    For Each col As DataColumn In TmpData.Columns
      docword.Variables.Add(col.ColumnName, TmpData.Rows(0)(col).ToString)
    Next
    ' Adds the contract count; when Get_Anzahl_Vertraege fails the variable holds "?".
    docword.Variables.Add("Anzahl_Vertraege", Get_Anzahl_Vertraege(alnr))
    ' Writes the PDF into PDFdir, the directory Print_Docs polls before merging.
    docword.SaveAs2(PDFdir & Dokumentname_Summary_PDF, wdFormatPDF)
    ' Close(False) discards changes to the Word copy; only the PDF keeps the filled variables.
    docword.Close(False)

    ' The Quittung is converted unchanged, with no variables, and only for party 0.
    If partno = 0 Then
      docword = objword.Documents.Open(Workverzeichnis & Dokumentname_Quittung)
      docword.SaveAs2(PDFdir & Dokumentname_Quittung_PDF, wdFormatPDF)
      docword.Close(False)
    End If
  End Sub

  ''' <summary>
  '''   Speichert die aufbereiteten PDF-Daten in den Druckauftrag
  ''' </summary>
  ''' <param name="partno"> Parteinummer </param>
  ''' <remarks></remarks>
  Private Sub SavePdf(ByVal partno As Integer)
    Dim DbConnection As System.Data.SqlClient.SqlConnection
    Dim DbDataAdapter As System.Data.SqlClient.SqlDataAdapter
    Dim DbDataSet As System.Data.DataSet
    Dim FileStream As System.IO.FileStream
    Dim b() As Byte


    ' Both branches do the same work, reading the merged file and writing it into
    ' pdfdokument_aufbereitet; they differ only in table and filter.
    If partno = 0 Then
      DbConnection = New System.Data.SqlClient.SqlConnection(sConnectionString)
      ' The command builder derives the UPDATE statement from this SELECT, which
      ' DbDataAdapter.Update needs.
      DbDataAdapter = New System.Data.SqlClient.SqlDataAdapter("Select * From edex_bl_druckjob where druckjobnr=" & Trim(Str(TmpData.Rows(0)("druckjobnr"))), DbConnection)
      Dim Cb = New System.Data.SqlClient.SqlCommandBuilder(DbDataAdapter)
      DbDataSet = New System.Data.DataSet

      ' Reads the Done_ file written by Generate_PDF, so SavePdf must run after it.
      FileStream = New System.IO.FileStream(Workverzeichnis & "Done_" & Dokumentname_Dokumente_PDF, IO.FileMode.Open, IO.FileAccess.Read)
      ' ReDim takes the upper bound, so Length - 1 gives an array of exactly Length bytes.
      ReDim b(FileStream.Length - 1)
      FileStream.Read(b, 0, FileStream.Length)
      FileStream.Close()

      DbConnection.Open()
      Try
        DbDataAdapter.Fill(DbDataSet, "edex_bl_druckjob")
        ' Writes into the first matching row; if no row matches, the exception reaches Print_Docs,
        ' which returns False.
        DbDataSet.Tables("edex_bl_druckjob").Rows(0)("pdfdokument_aufbereitet") = b
        DbDataAdapter.Update(DbDataSet, "edex_bl_druckjob")
      Finally
        DbConnection.Close()
      End Try
      FileStream = Nothing
      DbDataSet = Nothing
      DbDataAdapter = Nothing
      DbConnection = Nothing
    Else
      DbConnection = New System.Data.SqlClient.SqlConnection(sConnectionString)
      ' Party rows are keyed by both druckjobnr and partno.
      DbDataAdapter = New System.Data.SqlClient.SqlDataAdapter("Select * From edex_bl_druckjob_part where druckjobnr=" & Trim(Str(TmpData.Rows(0)("druckjobnr"))) & " and partno=" & LTrim(Str(partno)), DbConnection)
      Dim Cb = New System.Data.SqlClient.SqlCommandBuilder(DbDataAdapter)
      DbDataSet = New System.Data.DataSet

      FileStream = New System.IO.FileStream(Workverzeichnis & "Done_" & Dokumentname_Dokumente_PDF, IO.FileMode.Open, IO.FileAccess.Read)
      ReDim b(FileStream.Length - 1)
      FileStream.Read(b, 0, FileStream.Length)
      FileStream.Close()

      DbConnection.Open()
      Try
        DbDataAdapter.Fill(DbDataSet, "edex_bl_druckjob_part")
        DbDataSet.Tables("edex_bl_druckjob_part").Rows(0)("pdfdokument_aufbereitet") = b
        DbDataAdapter.Update(DbDataSet, "edex_bl_druckjob_part")
      Finally
        DbConnection.Close()
      End Try
      FileStream = Nothing
      DbDataSet = Nothing
      DbDataAdapter = Nothing
      DbConnection = Nothing
    End If

  End Sub

  ''' <summary>
  '''   Stellt den Quittungsdruck und alle weiteren Vorlagen bereit
  ''' </summary>
  ''' <param name="partno">Parteinummer</param>
  ''' <remarks></remarks>
  Private Sub Dokumente_Bereitstellen(ByVal partno As Integer)
    'Startblatt, je nachdem ob Werbung oder nicht
    If check_Werbung(alnr) Then
      ' check_Werbung picks the start sheet; when it fails it returns False and the plain
      ' Startblatt is used.
      FileCopy(Vorlagenverzeichnis & "StartblattWerbung.pdf", Workverzeichnis & Dokumentname_Startblatt_PDF)
    Else
      FileCopy(Vorlagenverzeichnis & "Startblatt.pdf", Workverzeichnis & Dokumentname_Startblatt_PDF)
    End If

    'Schlussblatt
    FileCopy(Vorlagenverzeichnis & "Schlussblatt.pdf", Workverzeichnis & Dokumentname_Schlussblatt_PDF)

    ' The summary layout is copied with the same extension as the Quittung, matching the
    ' Dokumentname_Summary chosen in Print_Docs.
    Select Case FileExtension
      Case ".DOCX"
        FileCopy(Vorlagenverzeichnis & "SummaryLyt.docx", Workverzeichnis & Dokumentname_Summary)
      Case ".DOTX"
        FileCopy(Vorlagenverzeichnis & "SummaryLyt.dotx", Workverzeichnis & Dokumentname_Summary)
      Case ".DOTM"
        FileCopy(Vorlagenverzeichnis & "SummaryLyt.dotm", Workverzeichnis & Dokumentname_Summary)
      Case ".DOCM"
        FileCopy(Vorlagenverzeichnis & "SummaryLyt.docm", Workverzeichnis & Dokumentname_Summary)
      Case Else
        FileCopy(Vorlagenverzeichnis & "SummaryLyt.doc", Workverzeichnis & Dokumentname_Summary)
    End Select
    ' The Quittung is merged only for partno 0, so only there does a failed fetch stop the job.
    If Not Get_Quittung() And partno = 0 Then Throw New Exception("Dokumente_Bereitstellen::Get_Quittung::Error occured.")
    ' Get_Quittung is called for every party, since And evaluates both sides, while a failed
    ' Get_Dokumente throws for any party.
    If Not Get_Dokumente(partno) Then Throw New Exception("Dokumente_Bereitstellen::Get_Dokumente::Error occured.")

  End Sub

  ''' <summary>
  '''   Holt die Quittung
  ''' </summary>
  ''' <returns>True=OK</returns>
  ''' <remarks></remarks>
  Private Function Get_Quittung() As Boolean
    ' The connection string is set inside the Try, so opening failures are logged and turned into
    ' False.
    Dim connection As New System.Data.SqlClient.SqlConnection
    Dim dataadapter As System.Data.SqlClient.SqlDataAdapter
    Dim dataset As System.Data.DataSet

    dataadapter = New System.Data.SqlClient.SqlDataAdapter("Select * From doks where DokumentID=@dokumentid", connection)
    ' A Nothing document id is sent as an empty string.
    dataadapter.SelectCommand.Parameters.AddWithValue("@dokumentid", If(dokumentid, ""))
    Dim cb = New System.Data.SqlClient.SqlCommandBuilder(dataadapter)
    dataset = New System.Data.DataSet

    Try
      connection.ConnectionString = sConnectionString
      connection.Open()
      dataadapter.Fill(dataset, "docs")
      ' Takes the second column of the first doks row as bytes; a missing row or a non-binary
      ' value throws and the function returns False.
      Dim b As Byte() = dataset.Tables(0).Rows(0).Item(1)
      ' FileMode.Create overwrites an existing file of the same name.
      Dim fs As New System.IO.FileStream(Workverzeichnis & Dokumentname_Quittung, IO.FileMode.Create, IO.FileAccess.Write)
      fs.Write(b, 0, b.Length)
      fs.Close()

    Catch ex As Exception
      m_log.Log("ModPrintJob:Get_Quittung:" & ex.Message & ex.StackTrace, Common.Common.JournalEntryType.ErrorEntry)
      connection.Close()
      Return False
    End Try

    dataset = Nothing
    dataadapter = Nothing
    connection.Close()
    connection = Nothing
    Return True

  End Function

  ''' <summary>
  '''   Holt die ausgewählten Dokumente der Partei
  ''' </summary>
  ''' <param name="partno">Parteinummer</param>
  ''' <returns>True=OK</returns>
  ''' <remarks></remarks>
  Private Function Get_Dokumente(ByVal partno As Integer) As Boolean
    Dim connection As New System.Data.SqlClient.SqlConnection
    Dim dataadapter As System.Data.SqlClient.SqlDataAdapter
    Dim dataset As System.Data.DataSet

    ' Party 0 reads the whole job's pdfdokument; other parties read their own row in
    ' edex_bl_druckjob_part.
    If partno = 0 Then
      dataadapter = New System.Data.SqlClient.SqlDataAdapter("Select * From edex_bl_druckjob where druckjobnr=" & LTrim(Str(TmpData.Rows(0)("Druckjobnr"))), connection)
      Dim cb = New System.Data.SqlClient.SqlCommandBuilder(dataadapter)
      dataset = New System.Data.DataSet

      Try
        connection.ConnectionString = sConnectionString
        connection.Open()
        dataadapter.Fill(dataset, "docs")

        'Ausgabe der Datendaten aufs Drucken
        Dim b As Byte() = dataset.Tables(0).Rows(0).Item("pdfdokument")
        ' Writes the stored party documents to the _docs.pdf name, which Generate_PDF opens as
        ' pdfDoc1.
        Dim fs As New System.IO.FileStream(Workverzeichnis & Dokumentname_Dokumente_PDF, IO.FileMode.Create, IO.FileAccess.Write)
        fs.Write(b, 0, b.Length)
        fs.Close()

      Catch ex As Exception
        m_log.Log("ModPrintJob:Get_Dokumente:" & ex.Message & ex.StackTrace, Common.Common.JournalEntryType.ErrorEntry)
        connection.Close()
        Return False
      End Try

      dataset = Nothing
      dataadapter = Nothing
      connection.Close()
      connection = Nothing
    Else

      ' Filters on druckjobnr and partno, matching the row SavePdf later updates.
      dataadapter = New System.Data.SqlClient.SqlDataAdapter("Select * From edex_bl_druckjob_part where druckjobnr=" & LTrim(Str(TmpData.Rows(0)("Druckjobnr"))) & " and partno=" & LTrim(Str(partno)), connection)
      Dim cb = New System.Data.SqlClient.SqlCommandBuilder(dataadapter)
      dataset = New System.Data.DataSet

      Try
        connection.ConnectionString = sConnectionString
        connection.Open()

        dataadapter.Fill(dataset, "docs")

        'Ausgabe der Datendaten aufs Drucken
        Dim b As Byte() = dataset.Tables(0).Rows(0)("pdfdokument")
        Dim fs As New System.IO.FileStream(Workverzeichnis & Dokumentname_Dokumente_PDF, IO.FileMode.Create, IO.FileAccess.Write)
        fs.Write(b, 0, b.Length)
        fs.Close()

      Catch ex As Exception
        m_log.Log("ModPrintJob:Get_Dokumente:" & ex.Message & ex.StackTrace, Common.Common.JournalEntryType.ErrorEntry)
        connection.Close()
        Return False
      End Try

      dataset = Nothing
      dataadapter = Nothing
      connection.Close()
      connection = Nothing

    End If

    Return True

  End Function

  ''' <summary>
  '''   Erstellt in pdf-Druckauftrag
  ''' </summary>
  ''' <param name="partno">Parteinummer</param>
  ''' <remarks></remarks>
  Private Sub Generate_PDF(ByVal partno As Integer)
    '* Setup a PDF document to hold all the pages
    Dim pdfDoc As Acrobat.CAcroPDDoc = CreateObject("AcroExch.PDDoc")
    ' pdfDoc is the merge target, starting from the Schlussblatt; pdfDoc1 holds the party
    ' documents, pdfDoc2 the summary, pdfDoc3 the Quittung and pdfDoc5 the start sheet.
    Dim pdfDoc1 As Acrobat.CAcroPDDoc = CreateObject("AcroExch.PDDoc")
    Dim pdfDoc2 As Acrobat.CAcroPDDoc = CreateObject("AcroExch.PDDoc")
    Dim pdfDoc3 As Acrobat.CAcroPDDoc = CreateObject("AcroExch.PDDoc")
    Dim pdfDoc5 As Acrobat.CAcroPDDoc = CreateObject("AcroExch.PDDoc")


    '* Open the Schlussblatt
    pdfDoc.Open(Workverzeichnis & Dokumentname_Schlussblatt_PDF)

    '* Whoops, first insert the other Schlussblätter
    If IsDate(Beilage_1_ab) Then
      ' An insert needs three checks: the Beilage_1_ab setting is a date, the file exists and
      ' check_Beilage returns True for this order.
      If System.IO.File.Exists(Beilage_1) Then
        If check_Beilage(alnr, Beilage_1_ab) Then
          Dim pdfDoc4 As Acrobat.CAcroPDDoc = CreateObject("AcroExch.PDDoc")
          pdfDoc4.Open(Beilage_1)
          ' InsertPages with -1 puts the pages before the first page, so each insert lands in
          ' front of what is already there. For party 0 the final order is start sheet, Quittung,
          ' summary, documents, Beilage 3, 2 and 1, then Schlussblatt.
          pdfDoc.InsertPages(-1, pdfDoc4, 0, pdfDoc4.GetNumPages(), 1)
          pdfDoc4.Close()
        End If
      End If
    End If

    ' Same checks as for Beilage 1; as it is inserted later, Beilage 2 ends up in front of Beilage
    ' 1.
    If IsDate(Beilage_2_ab) Then
      If System.IO.File.Exists(Beilage_2) Then
        If check_Beilage(alnr, Beilage_2_ab) Then
          Dim pdfDoc4 As Acrobat.CAcroPDDoc = CreateObject("AcroExch.PDDoc")
          pdfDoc4.Open(Beilage_2)
          pdfDoc.InsertPages(-1, pdfDoc4, 0, pdfDoc4.GetNumPages(), 1)
          pdfDoc4.Close()
        End If
      End If
    End If

    ' Inserted last of the three, so Beilage 3 comes first among them.
    If IsDate(Beilage_3_ab) Then
      If System.IO.File.Exists(Beilage_3) Then
        If check_Beilage(alnr, Beilage_3_ab) Then
          Dim pdfDoc4 As Acrobat.CAcroPDDoc = CreateObject("AcroExch.PDDoc")
          pdfDoc4.Open(Beilage_3)
          pdfDoc.InsertPages(-1, pdfDoc4, 0, pdfDoc4.GetNumPages(), 1)
          pdfDoc4.Close()
        End If
      End If
    End If

    '*Open the documents
    pdfDoc1.Open(Workverzeichnis & Dokumentname_Dokumente_PDF)
    ' The summary PDF comes from PDFdir, where Word wrote it, while the other pieces come from the
    ' work directory.
    pdfDoc2.Open(PDFdir & Dokumentname_Summary_PDF)
    If partno = 0 Then
      ' pdfDoc3 stays unopened for other parties, and its insert below is skipped for them.
      pdfDoc3.Open(PDFdir & Dokumentname_Quittung_PDF)
    End If
    pdfDoc5.Open(Workverzeichnis & Dokumentname_Startblatt_PDF)

    '* Insert the summary to the main document
    pdfDoc.InsertPages(-1, pdfDoc1, 0, pdfDoc1.GetNumPages(), 1)
    ' Inserted after the party documents, so the summary ends up in front of them.
    pdfDoc.InsertPages(-1, pdfDoc2, 0, pdfDoc2.GetNumPages(), 1)
    '*Insert the Summary and Quittung at the beginning
    If partno = 0 Then
      ' Inserted after the summary, so the Quittung precedes it.
      pdfDoc.InsertPages(-1, pdfDoc3, 0, pdfDoc3.GetNumPages(), 1)
    End If

    'Startsheet
    pdfDoc.InsertPages(-1, pdfDoc5, 0, pdfDoc5.GetNumPages(), 1)

    '*Save and close
    pdfDoc.Save(1, Workverzeichnis & "Done_" & Dokumentname_Dokumente_PDF)
    ' The merge was saved under the Done_ name read by SavePdf; all five documents are closed
    ' afterwards.
    pdfDoc.Close()
    pdfDoc1.Close()
    pdfDoc2.Close()
    pdfDoc3.Close()
    pdfDoc5.Close()

    pdfDoc = Nothing
    pdfDoc1 = Nothing
    pdfDoc2 = Nothing
    pdfDoc3 = Nothing
    pdfDoc5 = Nothing

  End Sub

  ''' <summary>
  '''   Holt alle Auftragsdaten eines Druckauftrages
  ''' </summary>
  ''' <param name="alnr">Auftragsnummer</param>
  ''' <returns>Aktuelle Daten als DataTable</returns>
  ''' <remarks></remarks>
  Public Function Get_ALDaten(ByVal alnr As Integer) As DataTable
    Dim SQL_C As New SqlClient.SqlCommand
    Dim SQL_T As DataTable
    Dim SQL_DA As SqlClient.SqlDataAdapter

    ' The stored procedure returns all order data for the order number; Print_Docs needs at least
    ' dokumentid_quittung and druckjobnr in it.
    SQL_C.CommandText = "dbo.SP_edex_bl_get_aldaten"
    SQL_C.CommandType = CommandType.StoredProcedure

    ' --- New DataTable for the Result
    SQL_T = New DataTable
    ' --- New DataAdapter for the Commandtext
    SQL_DA = New SqlClient.SqlDataAdapter(SQL_C)


    ' Passes alnr as a 4-byte integer input parameter.
    SQL_C.Parameters.Add(New SqlClient.SqlParameter("@alnr", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, alnr))

    ' Uses the shared conn_edoka connection, opened before Fill and closed in Finally whether or
    ' not Fill succeeds.
    SQL_C.Connection = conn_edoka.scoDBConnection
    conn_edoka.OpenConnection()

    Try
      SQL_DA.Fill(SQL_T)
      Get_ALDaten = SQL_T
    Catch ex As Exception
      ' Errors are wrapped with the procedure name and rethrown, so Print_Docs stops and returns
      ' False.
      Throw New Exception("Dokumenterstellung::Generic_Select::" & SQL_C.CommandText & "::Error occured." & ex.Message, ex)
    Finally
      ' ################################################################
      ' --- cleanup
      ' -----------
      SQL_C.Dispose()
      SQL_DA.Dispose()
      conn_edoka.CloseConnection(True)
    End Try

  End Function

  ''' <summary>
  '''   Holt den Dokumentnamen zu einer DokumentenID
  ''' </summary>
  ''' <param name="DokId">Dokumentenidentifikation</param>
  ''' <returns>Dokumentenname als String</returns>
  ''' <remarks></remarks>
  Function Get_Filename(ByVal DokId As String) As String
    Dim DokName As String = ""
    Dim SQL_C As New SqlClient.SqlCommand
    Dim SQL_T As DataTable
    Dim SQL_DA As SqlClient.SqlDataAdapter

    ' Reads the stored file name for the Quittung's document id, from which Print_Docs takes the
    ' extension.
    SQL_C.CommandText = "Select dokumentname from dokument where dokumentid=@dokid"
    SQL_C.CommandType = CommandType.Text

    ' --- New DataTable for the Result
    SQL_T = New DataTable
    ' --- New DataAdapter for the Commandtext
    SQL_DA = New SqlClient.SqlDataAdapter(SQL_C)


    SQL_C.Parameters.Add(New SqlClient.SqlParameter("@alnr", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, alnr))
    ' A Nothing id is sent as an empty string.
    SQL_C.Parameters.AddWithValue("@dokid", If(DokId, ""))

    SQL_C.Connection = conn_edoka.scoDBConnection
    conn_edoka.OpenConnection()

    Try
      SQL_DA.Fill(SQL_T)
      ' Returns the first column of the first row; no row throws, and the wrapped exception ends
      ' Print_Docs with False.
      DokName = SQL_T.Rows(0).Item(0)
      Return DokName
    Catch ex As Exception
      DokName = "error.doc"
      Throw New Exception("Dokumenterstellung::Generic_Select::" & SQL_C.CommandText & "::Error occured." & ex.Message, ex)
    Finally
      ' ################################################################
      ' --- cleanup
      ' -----------
      SQL_C.Dispose()
      SQL_DA.Dispose()
      conn_edoka.CloseConnection(True)
    End Try

  End Function

  ''' <summary>
  '''   holt die Anzahl von Verträgen in einem Druckauftrag
  ''' </summary>
  ''' <param name="alnr">Auftragsnummer</param>
  ''' <returns>Anzahl als String</returns>
  ''' <remarks></remarks>
  Public Function Get_Anzahl_Vertraege(ByVal alnr As Integer) As String
    Dim Tmpstr As String
    Dim SQL_C As New SqlClient.SqlCommand
    Dim SQL_T As DataTable
    Dim SQL_DA As SqlClient.SqlDataAdapter

    SQL_C.CommandText = "dbo.SP_edex_bl_get_anzahl_vertraege"
    SQL_C.CommandType = CommandType.StoredProcedure

    ' --- New DataTable for the Result
    SQL_T = New DataTable
    ' --- New DataAdapter for the Commandtext
    SQL_DA = New SqlClient.SqlDataAdapter(SQL_C)


    SQL_C.Parameters.Add(New SqlClient.SqlParameter("@alnr", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, alnr))
    ' The count comes back through the output parameter, which holds its value only after Fill has
    ' run the procedure.
    SQL_C.Parameters.Add(New SqlClient.SqlParameter("@anzahl", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, 0))

    SQL_C.Connection = conn_edoka.scoDBConnection
    conn_edoka.OpenConnection()

    Try
      SQL_DA.Fill(SQL_T)
      ' Str adds a leading space to non-negative numbers and LTrim removes it, so 12 becomes " 12"
      ' and then "12".
      Tmpstr = LTrim(Str(SQL_C.Parameters("@anzahl").Value))
      Return Tmpstr
    Catch ex As Exception
      m_log.Log("ModPrintJob:Get_Anzahl_Vertraege:" & ex.Message & ex.StackTrace, Common.Common.JournalEntryType.ErrorEntry)
      ' Failure is logged and "?" is returned, so the summary is still produced with "?" as the
      ' count.
      Return "?"
    Finally
      ' ################################################################
      ' --- cleanup
      ' -----------
      SQL_C.Dispose()
      SQL_DA.Dispose()
      conn_edoka.CloseConnection(True)
    End Try
  End Function

  ''' <summary>
  '''   Prüft, ob im Prepaidvertrag Werbeprodukte enthalten sind
  ''' </summary>
  ''' <param name="alnr">Auftragsnummer des Prepaidvertrages</param>
  ''' <returns>True bei vorhandener Werbung</returns>
  ''' <remarks></remarks>
  Private Function check_Werbung(ByVal alnr As Integer) As Boolean
    Dim SQL_C As New SqlClient.SqlCommand
    Dim SQL_T As DataTable
    Dim SQL_DA As SqlClient.SqlDataAdapter

    SQL_C.CommandText = "dbo.sp_edex_bl_check_Werbung"
    SQL_C.CommandType = CommandType.StoredProcedure

    ' --- New DataTable for the Result
    SQL_T = New DataTable
    ' --- New DataAdapter for the Commandtext
    SQL_DA = New SqlClient.SqlDataAdapter(SQL_C)


    ' The procedure reports promotional products in the @werbung output parameter; any value above
    ' 0 counts as advertising.
    SQL_C.Parameters.Add(New SqlClient.SqlParameter("@alnr", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, alnr))
    SQL_C.Parameters.Add(New SqlClient.SqlParameter("@werbung", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, 0))

    SQL_C.Connection = conn_edoka.scoDBConnection
    conn_edoka.OpenConnection()

    ' Defaults to False, so a failed query selects the plain Startblatt.
    check_Werbung = False
    Try
      SQL_DA.Fill(SQL_T)
      If SQL_C.Parameters("@werbung").Value > 0 Then
        check_Werbung = True
      End If
    Catch ex As Exception
      m_log.Log("ModPrintJob:check_Werbung:" & ex.Message & ex.StackTrace, Common.Common.JournalEntryType.ErrorEntry)
    Finally
      ' ################################################################
      ' --- cleanup
      ' -----------
      SQL_C.Dispose()
      SQL_DA.Dispose()
      conn_edoka.CloseConnection(True)
    End Try

  End Function

  ''' <summary>
  '''   Prüft, ob eine Beilage zu drucken ist oder nicht
  ''' </summary>
  ''' <param name="alnr">Auftragsnummer</param>
  ''' <param name="beilagedatum"> Datum der gewünschten Ausgabe der Beilage</param>
  ''' <returns>True=drucken sonst false</returns>
  ''' <remarks></remarks>
  Private Function check_Beilage(ByVal alnr As Integer, ByVal beilagedatum As String) As Boolean
    Dim SQL_C As New SqlClient.SqlCommand
    Dim SQL_T As DataTable
    Dim SQL_DA As SqlClient.SqlDataAdapter
    ' A Beilage whose start date is still in the future is skipped without a database call; a date
    ' of yesterday goes on to the procedure.
    If CDate(beilagedatum) > Now Then
      Return False
    End If
    SQL_C.CommandText = "dbo.sp_edex_bl_check_beilage"
    SQL_C.CommandType = CommandType.StoredProcedure

    ' --- New DataTable for the Result
    SQL_T = New DataTable
    ' --- New DataAdapter for the Commandtext
    SQL_DA = New SqlClient.SqlDataAdapter(SQL_C)


    SQL_C.Parameters.Add(New SqlClient.SqlParameter("@alnr", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, alnr))
    ' The date is passed as text, sized to the string's own length.
    SQL_C.Parameters.Add(New SqlClient.SqlParameter("@beilagedatum", SqlDbType.VarChar, Len(beilagedatum), ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, beilagedatum))
    SQL_C.Parameters.Add(New SqlClient.SqlParameter("@Beilage", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, 0))

    SQL_C.Connection = conn_edoka.scoDBConnection
    conn_edoka.OpenConnection()

    check_Beilage = False
    Try
      SQL_DA.Fill(SQL_T)
      ' Only an output value above 0 prints the Beilage; errors are logged and leave False.
      If SQL_C.Parameters("@Beilage").Value > 0 Then
        check_Beilage = True
      End If
    Catch ex As Exception
      m_log.Log("ModPrintJob:check_Beilage:" & ex.Message & ex.StackTrace, Common.Common.JournalEntryType.ErrorEntry)
    Finally
      ' ################################################################
      ' --- cleanup
      ' -----------
      SQL_C.Dispose()
      SQL_DA.Dispose()
      conn_edoka.CloseConnection(True)
    End Try
  End Function

  ''' <summary>
  '''   Starten von Word
  ''' </summary>
  ''' <remarks></remarks>
  Public Sub StartWord()
    Try

      ' GetObject with no path attaches to a running Word instance and throws when none is
      ' running, which leads to the CreateObject fallback.
      objword = GetObject(, "Word.application")
      objword.Visible = False

    Catch ex As Exception


      m_log.Log("ModPrintJob:StartWord_GetObject:" & ex.Message & ex.StackTrace, Common.Common.JournalEntryType.ErrorEntry)
      Try
        ' Starts a new, hidden Word instance; if this also fails it is only logged and objword
        ' keeps its earlier value.
        objword = CreateObject("Word.application")
        objword.Visible = False


      Catch ex1 As Exception
        m_log.Log("ModPrintJob:StartWord_CreateObject:" & ex1.Message & ex1.StackTrace, Common.Common.JournalEntryType.ErrorEntry)
      End Try
    End Try

  End Sub

End Module
