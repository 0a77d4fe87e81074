Imports System.Data.SqlClient
Imports System.Runtime.Remoting.Channels
Imports System.Runtime.Remoting.Channels.Tcp
Imports System.Text
Imports EDKB07Verarbeitung.EDKB07Verarbeitung

' The service and its folders exist once on the machine, so the tests run one after the other.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The service's own settings, its databases through the SQL Server stand-in, and the service
''' started as its users start it (002_EDKB07WS/start.sh, under mono-service).
''' </summary>
Module TestSupport
    ''' <summary>
    ''' The service's build output lies four folders above the test output; start.sh lies four
    ''' folders above that.
    ''' </summary>
    Public ReadOnly ServiceBin As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../src/bin/Debug/net48"))
    Private ReadOnly StartScript As String = Path.GetFullPath(Path.Combine(ServiceBin, "../../../../start.sh"))
    Private m_channel As TcpClientChannel
    Private ReadOnly m_random As New Random

    ''' <summary>
    ''' Reads settings from ServiceBin, never from a copy; a missing node makes SelectSingleNode
    ''' return Nothing, so InnerText throws.
    ''' </summary>
    Function Setting(ByVal name As String, Optional ByVal file As String = "EDKB07.XML") As String
        Dim doc As New Xml.XmlDocument
        doc.Load(Path.Combine(ServiceBin, file))
        Return doc.SelectSingleNode("/Configuration/" & name).InnerText
    End Function

    Function ConnectionString(ByVal db As String) As String
        Select Case db
            Case "edoka" : Return Setting("SQLConnectionString")
            Case "journale" : Return Setting("SQLConnectionStringJournale")
            ' Any other name, such as "bms", uses the DSN of Common.
            Case Else : Return New Common.Common().DSN
        End Select
    End Function

    ''' <summary>The service's globals as OnStart sets them, for the classes called in process.</summary>
    Sub UseServiceSettings()
        ' The module-level globals that the service's classes read, set here because those classes
        ' run inside the test process.
        sConnectionString = ConnectionString("edoka")
        conn_edoka.sConnectionString = sConnectionString
        conn_journale.sConnectionString = ConnectionString("journale")
        ' m_log is created only once per test process.
        If m_log Is Nothing Then m_log = New bms.Logging(6, Common.Common.JobType.SubmitJob)
    End Sub

    ''' <summary>Runs SQL with the values as parameters @p0, @p1, … and returns its rows.</summary>
    Function Query(ByVal db As String, ByVal sql As String, ByVal ParamArray values() As Object) As DataTable
        Using conn As New SqlConnection(ConnectionString(db)), cmd As New SqlCommand(sql, conn)
            For i As Integer = 0 To values.Length - 1
                ' Nothing is passed as DBNull.Value, so the parameter reaches SQL as NULL.
                cmd.Parameters.AddWithValue("@p" & i, If(values(i), DBNull.Value))
            Next
            Dim table As New DataTable
            conn.Open()
            ' A statement that returns no rows, such as a plain insert, loads an empty table, so
            ' Query serves both reads and writes.
            table.Load(cmd.ExecuteReader())
            Return table
        End Using
    End Function

    Function Scalar(ByVal db As String, ByVal sql As String, ByVal ParamArray values() As Object) As Object
        Dim table As DataTable = Query(db, sql, values)
        ' Returns Nothing when there are no rows, and otherwise the first column of the first row,
        ' which may be DBNull.
        Return If(table.Rows.Count = 0, Nothing, table.Rows(0)(0))
    End Function

    ''' <summary>A six-digit number for the keys of a test's own rows.</summary>
    Function NewNumber() As Integer
        ' The upper bound of Random.Next is exclusive, so the numbers run from 100000 to 999998.
        Return m_random.Next(100000, 999999)
    End Function

    Function NewTgNummer() As String
        Return "TG" & NewNumber()
    End Function

    Function LastEntryNumber() As Integer
        ' coalesce gives 0 for an empty table, and EntriesSince(0) then returns every entry.
        Return CInt(Scalar("journale", "select coalesce(max(journaleintragnr), 0) from journaleintrag"))
    End Function

    ''' <summary>The journal entries written since the entry with the given number.</summary>
    Function EntriesSince(ByVal entryNumber As Integer) As List(Of String)
        Return Query("journale", "select eintrag from journaleintrag where journaleintragnr > @p0 order by journaleintragnr", entryNumber) _
            .Rows.Cast(Of DataRow).Select(Function(r) CStr(r(0))).ToList()
    End Function

    ''' <summary>
    ''' The condition is checked before the deadline, so it is always checked at least once; with 40
    ''' seconds and 250 ms pauses, that is about 160 checks.
    ''' </summary>
    Function WaitUntil(ByVal condition As Func(Of Boolean), Optional ByVal seconds As Integer = 40) As Boolean
        Dim deadline As DateTime = Now.AddSeconds(seconds)
        Do Until condition()
            If Now > deadline Then Return False
            Threading.Thread.Sleep(250)
        Loop
        Return True
    End Function

    ''' <summary>Starts the service from the given folder and waits for its start entry.</summary>
    Function StartService(Optional ByVal bin As String = Nothing) As Process
        Dim before As Integer = LastEntryNumber()
        ' The returned Process is the bash process running start.sh; both paths are quoted so that
        ' folders with spaces work.
        Dim service As Process = Process.Start(New ProcessStartInfo("bash", """" & StartScript & """ """ & If(bin, ServiceBin) & """") With {.UseShellExecute = False})
        ' Waits for either entry, because some tests make the start fail on purpose.
        Assert.True(WaitUntil(Function() EntriesSince(before).Any(Function(e) e.StartsWith("EDKB07: Start EDKB07") OrElse e.StartsWith("EDKB07: Fehler beim Starten"))), "the service did not start")
        Return service
    End Function

    ''' <summary>Stops the service as the service manager does, with SIGTERM.</summary>
    Sub StopService(ByVal service As Process)
        ' Sends TERM to the process id and then waits up to 30 seconds for it to exit.
        Process.Start("kill", "-TERM " & service.Id).WaitForExit()
        Assert.True(service.WaitForExit(30000), "the service did not stop")
    End Sub

    ''' <summary>A copy of the service's folder whose settings file the test may change.</summary>
    Function CopyOfServiceBin(ByVal changeSettings As Action(Of Xml.XmlDocument)) As String
        Dim target As String = Path.Combine(Path.GetTempPath(), "EDKB07WS-" & Guid.NewGuid().ToString("N"))
        For Each file As String In Directory.GetFiles(ServiceBin, "*", SearchOption.AllDirectories)
            ' The relative path is what remains after ServiceBin and its separator are cut off.
            Dim copy As String = Path.Combine(target, file.Substring(ServiceBin.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(copy))
            IO.File.Copy(file, copy)
        Next
        Dim doc As New Xml.XmlDocument
        doc.Load(Path.Combine(target, "EDKB07.XML"))
        ' The callback edits the loaded settings before they are saved back into the copy.
        changeSettings(doc)
        doc.Save(Path.Combine(target, "EDKB07.XML"))
        Return target
    End Function

    Function ServiceUrl() As String
        ' The client channel is registered only once per process and reused for every proxy.
        If m_channel Is Nothing Then
            m_channel = New TcpClientChannel()
            ChannelServices.RegisterChannel(m_channel, False)
        End If
        ' Port 8085, with the object URI RCVerarbeitung.rem.
        Return "tcp://127.0.0.1:8085/RCVerarbeitung.rem"
    End Function

    Function RemoteService() As IEDKB07
        ' A proxy typed by the interface, as a client sees it.
        Return CType(Activator.GetObject(GetType(IEDKB07), ServiceUrl()), IEDKB07)
    End Function

    ''' <summary>A PDF with one page a label; each page shows its label as text.</summary>
    Function MakePdf(ByVal ParamArray labels() As String) As Byte()
        ' Objects are numbered by list position plus 1: 1 is the catalog, and 2 is a placeholder
        ' for the page tree, filled in once the pages are known.
        Dim objects As New List(Of String) From {"<< /Type /Catalog /Pages 2 0 R >>", ""}
        Dim kids As New List(Of String)
        For Each label As String In labels
            Dim content As String = "BT /F1 12 Tf 72 770 Td (" & label & ") Tj ET"
            ' Each label adds a content stream followed by the page that uses it; the page refers
            ' to objects.Count, which is the stream's number. For example, the first label gives
            ' stream 3 and page 4, so the first kid is "4 0 R".
            objects.Add("<< /Length " & content.Length & " >>" & vbLf & "stream" & vbLf & content & vbLf & "endstream")
            objects.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Contents " & objects.Count & " 0 R >>")
            kids.Add(objects.Count & " 0 R")
        Next
        ' The page tree lists the kids and their count, so a call without labels gives an empty
        ' tree.
        objects(1) = "<< /Type /Pages /Kids [" & String.Join(" ", kids) & "] /Count " & labels.Length & " >>"
        Dim pdf As New StringBuilder("%PDF-1.4" & vbLf)
        Dim offsets As New List(Of Integer)
        For i As Integer = 0 To objects.Count - 1
            ' Offsets are counted in characters, which equal bytes because the result is encoded
            ' as ASCII.
            offsets.Add(pdf.Length)
            pdf.Append(i + 1 & " 0 obj" & vbLf & objects(i) & vbLf & "endobj" & vbLf)
        Next
        Dim xref As Integer = pdf.Length
        ' The xref table holds the free entry 0 plus one entry per object, so Size is
        ' objects.Count + 1.
        pdf.Append("xref" & vbLf & "0 " & objects.Count + 1 & vbLf & "0000000000 65535 f " & vbLf)
        For Each offset As Integer In offsets
            ' Each offset is written as ten zero-padded digits.
            pdf.Append(offset.ToString("D10") & " 00000 n " & vbLf)
        Next
        pdf.Append("trailer" & vbLf & "<< /Size " & objects.Count + 1 & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
        Return Encoding.ASCII.GetBytes(pdf.ToString())
    End Function

    ''' <summary>The label of each page of a PDF, "" for a blank page.</summary>
    Function PageLabels(ByVal pdf As Byte()) As List(Of String)
        Using doc As PdfSharp.Pdf.PdfDocument = PdfSharp.Pdf.IO.PdfReader.Open(New MemoryStream(pdf), PdfSharp.Pdf.IO.PdfDocumentOpenMode.Import)
            Return doc.Pages.Cast(Of PdfSharp.Pdf.PdfPage).Select(Function(p) PageLabel(p)).ToList()
        End Using
    End Function

    Private Function PageLabel(ByVal page As PdfSharp.Pdf.PdfPage) As String
        ' A page without a content stream counts as blank.
        If page.Contents.Elements.Count = 0 Then Return ""
        Dim text As String = Encoding.ASCII.GetString(page.Contents.CreateSingleContent().Stream.UnfilteredValue)
        ' Takes the first parenthesised text before Tj, as MakePdf writes it; a page with other
        ' content gives "".
        Dim m As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(text, "\((.*?)\) Tj")
        Return If(m.Success, m.Groups(1).Value, "")
    End Function
End Module
