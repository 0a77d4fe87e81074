' Holds process-wide state shared by the whole program: connection strings, two shared connection
' providers, run parameters such as folders, printer and distiller settings, and the Global_md_
' values. Every member is Public and mutable, so any module can read or overwrite it at any time.
' Only the two providers, the error flag, Office2010 and the event-log object get an initial value
' here; all other members stay Nothing, 0 or False until a caller assigns them. PrintLog is the
' single routine, writing a message to the Windows event log and registering its event source on
' first use.
Imports System.IO

Module Globals
    Public sConnectionString As String

    ''' <summary>
    ''' Single instances created when the module is first used and kept for the life of the process,
    ''' so every caller that takes one works through the same object.
    ''' </summary>
    Public conn_journale As New EDKB07WS.edokadb.clsConnectionProvider
    Public conn_edoka As New EDKB07WS.edokadb.clsConnectionProvider

    ''' <summary>
    ''' Starts at 0 and is shared by all callers, so a value set by one step stays visible to later
    ''' steps until something resets it.
    ''' </summary>
    Public Global_md_Error As Integer = 0
#Region "Globale Parameter"
    Public DruckjobParameter As String
    Public DruckjobParameterAVQ As String
    Public ColdOutputFolder As String
    Public Deckblatt As String
    Public Schlussblatt As String
    Public TempPath As String
    Public OutputFolder As String
    Public m_journalid As Int64
    Public Office2010 As Boolean = True
    Public sConnectionString_journale As String

    Public UseTestMode As Boolean
    Public TestParamFilePath As String
    Public ParamFileOutputPath As String
    Public CMDFilePath As String
    Public CMDFile1Content As String
    Public CMDFile2Content As String

    Public DokPerPackage As Integer

    Public Vorlagenverzeichnis As String
    Public Workverzeichnis As String

    Public psdir As String
    Public PDFdir As String

    Public PSPrinter As String

    Public oread As StreamReader

    Public ProcessToKill As String
    Public ProcessIdleTime As Integer

    Public OwnName As String
    Public OtherBatch1, OtherBatch2, OtherBatch3 As String

    Public NameDistiller As String
    Public PathDistiller As String
    Public OpenModeDistiller As String

    Public Beilage_1_ab As String
    Public Beilage_2_ab As String
    Public Beilage_3_ab As String
    Public Beilage_1 As String
    Public Beilage_2 As String
    Public Beilage_3 As String

    ''' <summary>
    ''' Constructed with the log name Log_EDKB07, but PrintLog only uses it to hold a source name
    ''' and writes through the static EventLog.WriteEntry.
    ''' </summary>
    Private EVLog As New System.Diagnostics.EventLog("Log_EDKB07")

#End Region

#Region "Globale Funktionen"
    Public m_log As bms.Logging


    ''' <summary>
    ''' Registers the source EDKB07 under the log EDKB07 Log when it is missing, then writes the
    ''' message with the given entry type, Information by default. Creating an event source needs
    ''' administrative rights, so the first call can throw if the process lacks them.
    ''' </summary>
    Public Sub PrintLog(ByVal message As String, _
    Optional ByVal entrytype As System.Diagnostics.EventLogEntryType = _
    System.Diagnostics.EventLogEntryType.Information)
        If Not System.Diagnostics.EventLog.SourceExists("EDKB07") Then
            System.Diagnostics.EventLog.CreateEventSource("EDKB07", _
            "EDKB07 Log")
        End If
        EVLog.Source = "EDKB07 Log"
        System.Diagnostics.EventLog.WriteEntry(EVLog.Source, message, _
        entrytype)
    End Sub



#End Region

#Region "Deklaration der Variablen aus der Datenbank"
    ''' <summary>
    ''' Nothing in this module sets these; they keep Nothing, 0 or False until some caller assigns
    ''' them.
    ''' </summary>
    Public Global_md_ColdMDOutputFolder As String
    Public Global_md_TempFilePath As String
    Public Global_md_EDKB07_MDOutputFolder As String
    Public Global_md_ParamFileOutputPath As String
    Public Global_md_CMDFilePath As String
    Public Global_md_CMDFile1Content As String
    Public Global_md_CMDFile2Content As String
    Public Global_md_ParamCfgAvaloq As String
    Public Global_md_ParamCfgEdoka As String
    Public Global_md_ParamCfgHost As String
    Public Global_md_ParamCfgZv As String

    Public Global_md_MaxWaitTime As Integer
    Public Global_md_UseTestMode As Boolean

#End Region

End Module
