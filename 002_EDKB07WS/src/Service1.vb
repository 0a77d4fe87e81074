' Runs a Windows service that watches one folder for result files ending in ".ret" or ".FAILED"
' and records each print part's outcome in SQL Server. OnStart starts the BMS logger, reads
' EDKB07.XML into shared settings, enables the folder watcher and then loads
' EDKB07_ColdMehrfach.XML. Each Created event rescans the whole folder. Every matching file is
' renamed with a "_done" suffix, its name is split into user id, part and timestamp, and
' ProcessColdOutput or ProcessColdOutputNOK writes a status through
' SP_EDEX_BL_UPDATE_DRUCK_Status. Both processing methods rescan the folder when they finish.
Imports System.IO
Imports System.Data.SqlClient
Imports System.Runtime.Remoting
Imports EDKB07Verarbeitung
Imports System.Configuration

Public Class Service1
    Inherits System.ServiceProcess.ServiceBase

#Region " Component Designer generated code "

    Public Sub New()
        MyBase.New()

        ' This call is required by the Component Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call

    End Sub

    'UserService overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Only a managed dispose releases the designer container; the base class is disposed in
        ' either case.
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service1}

        ' Run blocks for the life of the process and passes the service control manager's start
        ' and stop requests to OnStart and OnStop.
        System.ServiceProcess.ServiceBase.Run(ServicesToRun)

    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
        Me.ServiceName = "Service1"
    End Sub

#End Region

    ''' <summary>
    ''' WithEvents lets the Handles clause on fwInput_Created bind to this watcher; it raises
    ''' nothing until OnStart sets Path and EnableRaisingEvents.
    ''' </summary>
    Private WithEvents fwinput As New IO.FileSystemWatcher
  

    ''' <summary>
    ''' The order matters: m_log is created first because CheckForRetFiles, fwInput_Created and
    ''' Init_ColdMehrfachdruck log errors through it, so if it cannot start the method returns
    ''' before any setting is read or the watcher is enabled.
    ''' </summary>
    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Add code here to start your service. Your service will 
        ' start work when this method is called.

        PrintLog("Start EDKB07", EventLogEntryType.Information)

        Try
            m_log = New bms.Logging(6, Common.Common.JobType.SubmitJob)
            m_log.Start()
        Catch ex As Exception
            ' In that case Error.txt beside the executable is the only record, and the service
            ' stays running but idle.
            WriteLog("BMS-Connection / XML: " & ex.Message, ApplicationPath() & "Error.txt")
            Exit Sub
        End Try

        Try

            PrintLog("1", EventLogEntryType.Information)
            PrintLog(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile, EventLogEntryType.Information)
            RemotingConfiguration.Configure(AppDomain.CurrentDomain.SetupInformation.ConfigurationFile, False)
            PrintLog("2", EventLogEntryType.Information)

            Dim doc As New Xml.XmlDocument

            PrintLog("Applpath:" & ApplicationPath(), EventLogEntryType.Information)
            ' Each node below is read with SelectSingleNode(...).InnerText, so a missing node
            ' yields Nothing and a NullReferenceException that jumps to the outer Catch, leaving
            ' later settings and the watcher unset.
            doc.Load(ApplicationPath() & "EDKB07.XML")
            sConnectionString = doc.SelectSingleNode("/Configuration/SQLConnectionString").InnerText
            ' The EDOKA connection string is kept in sConnectionString, which both processing
            ' methods use, and in conn_edoka.
            conn_edoka.sConnectionString = sConnectionString
            PrintLog("EDOKA-Connection::" & sConnectionString, EventLogEntryType.Information)
            conn_journale.sConnectionString = doc.SelectSingleNode("/Configuration/SQLConnectionStringJournale").InnerText
            sConnectionString_journale = doc.SelectSingleNode("/Configuration/SQLConnectionStringJournale").InnerText
            PrintLog("Journale-Connection::" & sConnectionString_journale, EventLogEntryType.Information)

            DruckjobParameter = doc.SelectSingleNode("/Configuration/bldruckjobParam").InnerText
            DruckjobParameterAVQ = doc.SelectSingleNode("/Configuration/bldruckjobParamXOMA").InnerText
            ColdOutputFolder = doc.SelectSingleNode("/Configuration/ColdOutputFolder").InnerText
            Deckblatt = doc.SelectSingleNode("/Configuration/BLDruckDeckblatt").InnerText
            Schlussblatt = doc.SelectSingleNode("/Configuration/BLDruckSchlussblatt").InnerText
            TempPath = doc.SelectSingleNode("/Configuration/TempFilePath").InnerText
            OutputFolder = doc.SelectSingleNode("/Configuration/EDKB07OutputFolder").InnerText
            ' CBool accepts True, False or numeric text; anything else throws and ends start-up
            ' here.
            UseTestMode = CBool(doc.SelectSingleNode("/Configuration/UseTestMode").InnerText)
            TestParamFilePath = doc.SelectSingleNode("/Configuration/TestParamFilePath").InnerText
            ParamFileOutputPath = doc.SelectSingleNode("/Configuration/ParamFileOutputPath").InnerText
            CMDFilePath = doc.SelectSingleNode("/Configuration/CMDFilePath").InnerText
            CMDFile1Content = doc.SelectSingleNode("/Configuration/CMDFile1Content").InnerText
            CMDFile2Content = doc.SelectSingleNode("/Configuration/CMDFile2Content").InnerText
            PSPrinter = doc.SelectSingleNode("/Configuration/PSPrinter").InnerText
            Vorlagenverzeichnis = doc.SelectSingleNode("/Configuration/Vorlagenverzeichnis").InnerText
            Workverzeichnis = doc.SelectSingleNode("/Configuration/Workverzeichnis").InnerText
            psdir = doc.SelectSingleNode("/Configuration/PSDir").InnerText
            PDFdir = doc.SelectSingleNode("/Configuration/PDFDir").InnerText

            PrintLog("Vorlagenverzeichnis:" & Vorlagenverzeichnis, EventLogEntryType.Information)
            PrintLog("Workverzeichnis:" & Workverzeichnis, EventLogEntryType.Information)
            PrintLog("PSDir:" & psdir, EventLogEntryType.Information)
            PrintLog("PDFDir:" & PDFdir, EventLogEntryType.Information)
            PrintLog("PSPrinter:" & PSPrinter, EventLogEntryType.Information)

            ' CInt also throws on non-numeric text; ProcessIdleTime alone has its own fallback,
            ' 525600, instead of aborting start-up.
            DokPerPackage = CInt(doc.SelectSingleNode("/Configuration/DokPerPackage").InnerText)
            ProcessToKill = doc.SelectSingleNode("/Configuration/ProcessToKill").InnerText
            Try
                ProcessIdleTime = CInt(doc.SelectSingleNode("/Configuration/ProcessIdleTime").InnerText)
            Catch ex As Exception
                ProcessIdleTime = 525600
            End Try
            OwnName = doc.SelectSingleNode("/Configuration/OwnName").InnerText
            OtherBatch1 = doc.SelectSingleNode("/Configuration/OtherBatch1").InnerText
            OtherBatch2 = doc.SelectSingleNode("/Configuration/OtherBatch2").InnerText
            OtherBatch3 = doc.SelectSingleNode("/Configuration/OtherBatch3").InnerText
            NameDistiller = doc.SelectSingleNode("/Configuration/NameDistiller").InnerText
            PathDistiller = doc.SelectSingleNode("/Configuration/PathDistiller").InnerText
            OpenModeDistiller = doc.SelectSingleNode("/Configuration/OpenModeDistiller").InnerText
            PrintLog("Vor SHU", EventLogEntryType.Information)

            ' The Beilage settings are optional: a missing node only logs its message, values read
            ' before it keep their assignment and the rest stay unset.
            Try
                Beilage_1 = doc.SelectSingleNode("/Configuration/Beilage_1").InnerText
                PrintLog("Beilage 1 " & Beilage_1, EventLogEntryType.Information)
                Beilage_2 = doc.SelectSingleNode("/Configuration/Beilage_2").InnerText
                PrintLog("Beilage 1 " & Beilage_2, EventLogEntryType.Information)
                Beilage_3 = doc.SelectSingleNode("/Configuration/Beilage_3").InnerText
                PrintLog("Beilage 3 " & Beilage_3, EventLogEntryType.Information)

                Beilage_1_ab = doc.SelectSingleNode("/Configuration/Beilage_1_AbDatum").InnerText
                PrintLog("Beilage 1 ab " & Beilage_1_ab, EventLogEntryType.Information)
                Beilage_2_ab = doc.SelectSingleNode("/Configuration/Beilage_2_AbDatum").InnerText
                PrintLog("Beilage 2 ab " & Beilage_2_ab, EventLogEntryType.Information)
                Beilage_3_ab = doc.SelectSingleNode("/Configuration/Beilage_3_AbDatum").InnerText
                PrintLog("Beilage 3 ab " & Beilage_3_ab, EventLogEntryType.Information)
            Catch ex As Exception
                PrintLog(ex.Message, EventLogEntryType.Information)
            End Try

            ' The watcher is enabled only after every required setting has been read, and no
            ' Filter is set, so any file created in the folder triggers a scan.
            fwinput.Path = ColdOutputFolder ' z.B. "C:test/"
            fwinput.EnableRaisingEvents = True


            Dim myLog As New clsLog()
            PrintLog("Vor Start Log:", EventLogEntryType.Information)
            myLog.Startlog(1)
            myLog.InsertJournale("EDKB07: Start EDKB07 " & Now, clsLog.Enum_InfoTyp.Keine)
            ' Its own Catch keeps a bad EDKB07_ColdMehrfach.XML from reaching the Catch below; the
            ' watcher is already running by then.
            Init_ColdMehrfachdruck()


        Catch ex As Exception
            ' Start-up errors are logged but not rethrown, so the service reports itself as
            ' started even when configuration failed.
            PrintLog(ex.Message, EventLogEntryType.Error)
            Dim myLog As New clsLog()
            myLog.Startlog(1)
            myLog.InsertJournale("EDKB07: Fehler beim Starten von EDKB07 " & Now & " Error: " & ex.Message, clsLog.Enum_InfoTyp.Fehler)
        End Try

    End Sub

    ''' <summary>
    ''' Reads the Global_md_ settings from a second XML file beside the executable. The first
    ''' missing node or bad number skips every read after it and sets Global_md_Error to 1; m_log is
    ''' already set here because OnStart returns early when the logger cannot start.
    ''' </summary>
    Private Sub Init_ColdMehrfachdruck()
        Try
            Dim doc_md As New Xml.XmlDocument
            doc_md.Load(ApplicationPath() & "EDKB07_ColdMehrfach.XML")


            Global_md_ColdMDOutputFolder = doc_md.SelectSingleNode("/Configuration/ColdMDOutputFolder").InnerText
            Global_md_TempFilePath = doc_md.SelectSingleNode("/Configuration/TempFilePath").InnerText
            Global_md_EDKB07_MDOutputFolder = doc_md.SelectSingleNode("/Configuration/EDKB07_MDOutputFolder").InnerText
            Global_md_ParamFileOutputPath = doc_md.SelectSingleNode("/Configuration/ParamFileOutputPath").InnerText
            Global_md_CMDFilePath = doc_md.SelectSingleNode("/Configuration/CMDFilePath").InnerText
            Global_md_CMDFile1Content = doc_md.SelectSingleNode("/Configuration/CMDFile1Content").InnerText
            Global_md_CMDFile2Content = doc_md.SelectSingleNode("/Configuration/CMDFile2Content").InnerText
            Global_md_ParamCfgAvaloq = doc_md.SelectSingleNode("/Configuration/ParamCfgAVALOQ").InnerText
            Global_md_ParamCfgEdoka = doc_md.SelectSingleNode("/Configuration/ParamCfgEdoka").InnerText
            Global_md_ParamCfgHost = doc_md.SelectSingleNode("/Configuration/ParamCfgHost").InnerText
            Global_md_ParamCfgZv = doc_md.SelectSingleNode("/Configuration/ParamCfgZv").InnerText
            Global_md_MaxWaitTime = CInt(doc_md.SelectSingleNode("/Configuration/MaxWaitTime").InnerText)
            Global_md_UseTestMode = CBool(doc_md.SelectSingleNode("/Configuration/UseTestMode").InnerText)

        Catch ex As Exception
            m_log.Log("Service1:Init_ColdMehrfachdruck:" & ex.Message & ex.StackTrace, Common.Common.JournalEntryType.LogError)
            PrintLog(ex.Message, EventLogEntryType.Error)
            Dim myLog As New clsLog()
            myLog.Startlog(1)
            myLog.InsertJournale("EDKB07: Cold Mehrfachdruck Initialisieren fehlgeschlagen. " & Now & " Error: " & ex.Message, clsLog.Enum_InfoTyp.Fehler)
            Global_md_Error = 1
        End Try

    End Sub

    ''' <summary>
    ''' If OnStart returned before m_log was created, Ende throws on Nothing and the Catch writes
    ''' the message to Error.txt instead.
    ''' </summary>
    Protected Overrides Sub OnStop()
        ' Add code here to perform any tear-down necessary to stop your service.
        Try
            Dim myLog As New clsLog()
            myLog.InsertJournale("EDKB07: Stop EDKB07 " & Now, clsLog.Enum_InfoTyp.Keine)
            m_log.Ende()
        Catch ex As Exception
            WriteLog("BMS-Connection / XML: " & ex.Message, ApplicationPath() & "Error.txt")
            Exit Sub
        End Try

    End Sub


    ''' <summary>
    ''' Appends a timestamped error entry, creating the file when it is missing; every exception is
    ''' swallowed so writing this log never throws to OnStart or OnStop.
    ''' </summary>
    Private Sub WriteLog(ByVal stext As String, ByVal sPfad As String)
        Try
            ' Fehlerausgabe in Datei schreiben
            Dim fsServerFilestream As New FileStream(sPfad, FileMode.Append)
            Dim swServerStream As New StreamWriter(fsServerFilestream)
            swServerStream.WriteLine("Fehler: " & Now)
            swServerStream.WriteLine("Fehlertext:" & stext)
            swServerStream.Close()
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' The five-second pause gives the writer of the new file time to finish before the file is
    ''' renamed and read; errors from the whole scan are logged here.
    ''' </summary>
    Private Sub fwInput_Created(ByVal sender As System.Object, ByVal e As System.IO.FileSystemEventArgs) Handles fwinput.Created
        Threading.Thread.Sleep(5000)
        Try
            CheckForRetFiles()
        Catch ex As Exception
            m_log.Log("Service1:fwInput_Created:" & ex.Message & ex.StackTrace, Common.Common.JournalEntryType.LogError)
        End Try
    End Sub

    ''' <summary>
    ''' Takes a snapshot of the folder with GetFiles and matches on the exact extension, so a
    ''' renamed file ending in ".ret_done" no longer matches and is not processed twice. Because the
    ''' processing methods call back into this method, scans nest; the outer loop then meets files
    ''' the inner scan already renamed, and the File.Exists checks skip them.
    ''' </summary>
    Public Sub CheckForRetFiles()
        Dim di As New System.IO.DirectoryInfo(Me.fwinput.Path)
        Dim fi As IO.FileInfo
        Dim fname, fullpath As String
        Threading.Thread.Sleep(1000)
        For Each fi In di.GetFiles()
            If fi.Extension = ".ret" Then
                If IO.File.Exists(fi.FullName) Then
                    fullpath = fi.FullName
                    Try
                        ' A failed rename is logged. Without a "_done" file, the file waits for a
                        ' later scan.
                        Rename(fullpath, fullpath & "_done")
                    Catch ex As Exception
                        m_log.Log("Service1:CheckForRetFiles:" & ex.Message & ex.StackTrace, Common.Common.JournalEntryType.LogError)
                        If Not IO.File.Exists(fullpath & "_done") Then Continue For
                    End Try

                    ' Both fname and fullpath carry the "_done" suffix, which the name parsing in
                    ' the processing methods counts on.
                    fname = fi.Name & "_done"
                    fullpath = fi.FullName & "_done"
                    ProcessColdOutput(fname, fullpath)
                End If
            End If
            ' Same steps as the .ret branch, but the renamed file goes to ProcessColdOutputNOK,
            ' which only records failure.
            If fi.Extension = ".FAILED" Then
                If IO.File.Exists(fi.FullName) Then
                    fullpath = fi.FullName
                    Try
                        Rename(fullpath, fullpath & "_done")
                    Catch ex As Exception
                        m_log.Log("Service1:CheckForFailedFiles:" & ex.Message & ex.StackTrace, Common.Common.JournalEntryType.LogError)
                        If Not IO.File.Exists(fullpath & "_done") Then Continue For
                    End Try

                    fname = fi.Name & "_done"
                    fullpath = fi.FullName & "_done"
                    ProcessColdOutputNOK(fname, fullpath)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' The first line of the file decides the outcome. A non-empty line leads to a lookup of
    ''' document count and partner data, a call to Verarbeitung.AddPageToPDF, and status 2 if that
    ''' returns True or 3 if not; an empty file writes status 3 at once. The "_done" file is deleted
    ''' only after a successful store.
    ''' </summary>
    Public Sub ProcessColdOutput(ByVal fname As String, ByVal fullpath As String)
        Dim ff As Boolean
        Dim myLog As New clsLog()
        Dim sqlConn As New SqlConnection
        sqlConn.ConnectionString = sConnectionString
        Dim sqlComm As New SqlCommand
        Dim TGNr, erstelltam, part As String
        ' The name is TGNr, a two-character part, a 14-character timestamp and ".ret_done" (9
        ' characters), so the last 25 characters are cut off. Example: "AB12" & "01" &
        ' "12345678901234" & ".ret_done" has 29 characters: TGNr is "AB12" (29 - 25 = 4), the
        ' timestamp starts at position 7 and runs 29 - (4 + 11) = 14 characters, and part is "01"
        ' from position 5. A name shorter than 25 characters makes Left throw.
        TGNr = Left(fname, fname.Length - 25)
        erstelltam = Mid(fname, Len(TGNr) + 3, fname.Length - (Len(TGNr) + 11))
        part = Mid(fname, Len(TGNr) + 1, 2)
        Dim timestmp As String = erstelltam
        Dim sr As New IO.StreamReader(fullpath)
        Dim sline As String
        sline = sr.ReadLine()
        Dim AnzahlDokumente, PartnerNr As Integer
        Dim PartnerKurzname As String
        Dim oVerarbeitung As Verarbeitung
        ' VB compares a Nothing line, read from an empty file, as equal to "", so an empty file
        ' also takes the failure branch.
        If sline <> "" Then
            sr.Close()
            myLog.InsertJournale("EDKB07: Rückmeldung von Cold, Aufbereitung OK " & Now & " TGNr: " & TGNr & " Erstelltam: " & timestmp, clsLog.Enum_InfoTyp.Keine)
            PartnerKurzname = ""
            sqlComm.CommandText = "SP_EDEX_BL_GET_DRUCK_PDFParameter"
            sqlComm.CommandType = CommandType.StoredProcedure
            sqlComm.Parameters.AddWithValue("@Userid", TGNr)
            sqlComm.Parameters.AddWithValue("@filetimestamp", timestmp)
            sqlComm.Connection = sqlConn

            sqlConn.Open()
            Try
                Dim read As SqlDataReader = sqlComm.ExecuteReader()
                ' With several rows the last one wins; with none, count and partner number stay 0,
                ' the short name stays empty and AddPageToPDF is still called.
                While read.Read()
                    AnzahlDokumente = CInt(read("anzahl_dokumente"))
                    PartnerNr = CInt(read("nrpar00"))
                    PartnerKurzname = CStr(read("BKPAR00"))
                End While
            Finally
                sqlConn.Close()
            End Try
            sqlComm.Parameters.Clear()
            oVerarbeitung = New Verarbeitung()
            sr.Close()
            ' CInt(part) throws when the two characters after TGNr are not numeric; the exception
            ' leaves this scan and reaches fwInput_Created's Catch.
            ff = oVerarbeitung.AddPageToPDF(TGNr, timestmp, AnzahlDokumente, PartnerNr, PartnerKurzname, CInt(part))
            If ff = True Then
                Try
                    ' A failed delete is only logged; the status is still written, and the
                    ' leftover "_done" file is never matched again.
                    System.IO.File.Delete(fullpath)
                Catch ex As Exception
                    m_log.Log("Service1:CheckForRetFiles:" & ex.Message & ex.StackTrace, Common.Common.JournalEntryType.LogError)
                End Try

                sqlComm.CommandText = "SP_EDEX_BL_UPDATE_DRUCK_Status"
                sqlComm.CommandType = CommandType.StoredProcedure
                sqlComm.Parameters.AddWithValue("@Status", 2)
                sqlComm.Parameters.AddWithValue("@Userid", TGNr)
                sqlComm.Parameters.AddWithValue("@erstelltam", timestmp)
                sqlComm.Parameters.AddWithValue("@part", Val(part))
                sqlComm.Connection = sqlConn
                sqlConn.Open()
                sqlComm.ExecuteNonQuery()
                sqlConn.Close()
                sqlComm.Parameters.Clear()
            Else
                sqlComm.CommandText = "SP_EDEX_BL_UPDATE_DRUCK_Status"
                sqlComm.CommandType = CommandType.StoredProcedure
                sqlComm.Parameters.AddWithValue("@Status", 3)
                sqlComm.Parameters.AddWithValue("@Userid", TGNr)
                sqlComm.Parameters.AddWithValue("@erstelltam", timestmp)
                sqlComm.Parameters.AddWithValue("@part", Val(part))
                sqlComm.Connection = sqlConn
                sqlConn.Open()
                sqlComm.ExecuteNonQuery()
                sqlConn.Close()
                sqlComm.Parameters.Clear()
            End If
        Else
            sr.Close()
            myLog.InsertJournale("EDKB07_BL: Fehler von Cold " & Now & " TGNr: " & TGNr & " Erstelltam: " & timestmp, clsLog.Enum_InfoTyp.Keine)
            sqlComm.CommandText = "SP_EDEX_BL_UPDATE_DRUCK_Status"
            sqlComm.CommandType = CommandType.StoredProcedure
            sqlComm.Parameters.AddWithValue("@Status", 3)
            sqlComm.Parameters.AddWithValue("@Userid", TGNr)
            sqlComm.Parameters.AddWithValue("@erstelltam", timestmp)
            sqlComm.Parameters.AddWithValue("@part", Val(part))
            sqlComm.Connection = sqlConn
            sqlConn.Open()
            sqlComm.ExecuteNonQuery()
            sqlConn.Close()
            sqlComm.Parameters.Clear()
        End If
        CheckForRetFiles()
    End Sub

    ''' <summary>
    ''' Does not read the file: writes status 3 for the part named in the file name, leaves the
    ''' "_done" file in place and rescans the folder.
    ''' </summary>
    Public Sub ProcessColdOutputNOK(ByVal fname As String, ByVal fullpath As String)
        Dim myLog As New clsLog()
        Dim sqlConn As New SqlConnection
        sqlConn.ConnectionString = sConnectionString
        Dim sqlComm As New SqlCommand
        Dim TGNr, erstelltam, part As String
        ' Same layout as in ProcessColdOutput but ending in ".FAILED_done" (12 characters): "AB12"
        ' & "01" & "12345678901234" & ".FAILED_done" has 32 characters, so 32 - 28 = 4 gives TGNr
        ' and 32 - (4 + 14) = 14 gives the timestamp length.
        TGNr = Left(fname, fname.Length - 28)
        erstelltam = Mid(fname, Len(TGNr) + 3, fname.Length - (Len(TGNr) + 14))
        part = Mid(fname, Len(TGNr) + 1, 2)
        Dim timestmp As String = erstelltam

        sqlComm.CommandText = "SP_EDEX_BL_UPDATE_DRUCK_Status"
        sqlComm.CommandType = CommandType.StoredProcedure
        sqlComm.Parameters.AddWithValue("@Status", 3)
        sqlComm.Parameters.AddWithValue("@Userid", TGNr)
        sqlComm.Parameters.AddWithValue("@erstelltam", timestmp)
        ' Val returns 0 for text that does not start with a digit, so unlike CInt it does not
        ' throw on a bad part.
        sqlComm.Parameters.AddWithValue("@part", Val(part))
        sqlComm.Connection = sqlConn
        sqlConn.Open()
        sqlComm.ExecuteNonQuery()
        sqlConn.Close()
        sqlComm.Parameters.Clear()

        CheckForRetFiles()
    End Sub

    ''' <summary>
    ''' Appends a backslash to the entry assembly's folder, so the XML settings and Error.txt are
    ''' found beside the executable whatever the working directory is.
    ''' </summary>
    Public Function ApplicationPath() As String
        Dim strPath As String
        strPath = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetEntryAssembly.Location) & "\"
        ApplicationPath = strPath
    End Function

End Class
