' Implements a remoting service object that turns a print job stored in the database into one or
' more parameter files and reports the result back to the database. GetDocBLPDF first resets the
' Word and Distiller processes, then reads the job's user id and calls Create_Printjob.
' Create_Printjob fetches the job's documents through get_dokumente, writes them in packages of
' DokPerPackage lines, and records the later packages through insert_part. The instance field part
' carries the highest package number from Create_Printjob back to GetDocBLPDF, which writes it as
' @AnzParts. GetDocBLPDF uses sConnectionString, while get_dokumente and insert_part use the
' shared conn_edoka connection.
Imports EDKB07Verarbeitung.EDKB07Verarbeitung
Imports System.Data
Imports System.Data.SqlClient
Imports EDKB07WS.Globals
Imports EDKB07WS.ModPrintjob

Public NotInheritable Class RCVerarbeitung
    Inherits MarshalByRefObject
    Implements EDKB07Verarbeitung.EDKB07Verarbeitung.IEDKB07

    ''' <summary>
    ''' Package counter that starts at -1, so the first package becomes 0 with the suffix "00".
    ''' Example: 25 documents with DokPerPackage = 10 give packages 0, 1 and 2, and part ends at 2.
    ''' </summary>
    Private part As Integer = -1
    Public Sub GetDocBLPDF(ByVal DruckjobID As Integer) Implements IEDKB07.GetDokumentBLPDF
        ' A 14-digit timestamp that is sent to the procedure and also forms part of every
        ' parameter file name for this job.
        Dim sNow As String = Format(Now, "yyyyMMddHHmmss")

        Dim myLog As New clsLog
        myLog.InsertJournale("EDKB07: Start Remotingaufruf " & Now() & " DruckjobID: " & DruckjobID, clsLog.Enum_InfoTyp.Keine)
        PrepareWordandDistiller()
        Dim sTGNummer As String = ""
        Dim sfiletimestamp As String = ""

        Dim conn As New SqlConnection
        conn.ConnectionString = sConnectionString
        Dim com As New SqlCommand
        com.CommandText = "SP_EDEX_BL_GET_DRUCK_Parameter"
        com.CommandType = CommandType.StoredProcedure

        com.Parameters.AddWithValue("@ID", DruckjobID)
        com.Parameters.AddWithValue("@filetimestamp", sNow)
     
        com.Connection = conn
        Try
            conn.Open()
            Dim dr As SqlDataReader = com.ExecuteReader()
            ' If several rows come back, the last one sets the user id; if none do, sTGNummer
            ' stays empty and file names begin directly with the package number.
            While dr.Read()

                sTGNummer = dr("userid")
                sTGNummer = UCase(sTGNummer)
                Dim timestamp As Date = dr("erstellt_am")
            End While
            conn.Close()
            com.Parameters.Clear()
            ' Set only on success, so after a read error the file names are built with an empty
            ' timestamp.
            sfiletimestamp = sNow
        Catch ex As Exception
            conn.Close()
            com.Parameters.Clear()
            myLog.InsertJournale("EDKB07: Fehler beim Auslesen von UserID und Erstelltam-Datum " & Now() & " Error: " & ex.Message & " DruckjobID: " & DruckjobID, clsLog.Enum_InfoTyp.Warnung)
        End Try
        If Not UseTestMode Then
            Try
                ' Create_Printjob logs its own loop errors without rethrowing, but get_dokumente
                ' runs outside its Try. A failed document query or a failed status update
                ' therefore lands in the Catch below and marks the job with status 3 instead of 1.
                Create_Printjob(DruckjobID, sfiletimestamp, sTGNummer)

                com.CommandText = "SP_EDEX_BL_UPDATE_DRUCK_StatusByID"
                com.CommandType = CommandType.StoredProcedure

                com.Parameters.AddWithValue("@Status", 1)
                com.Parameters.AddWithValue("@ID", DruckjobID)
                com.Parameters.AddWithValue("@AnzParts", part)
                com.Connection = conn
                conn.Open()
                com.ExecuteNonQuery()
                conn.Close()
                com.Parameters.Clear()
            Catch ex As Exception
                myLog.InsertJournale("EDKB07: Fehler bei Übergabe des Parameterfiles an Cold " & Now() & " Error: " & ex.Message & " DruckjobID: " & DruckjobID, clsLog.Enum_InfoTyp.Warnung)
                conn.Close()
                com.Parameters.Clear()

                com.CommandText = "SP_EDEX_BL_UPDATE_DRUCK_StatusByID"
                com.CommandType = CommandType.StoredProcedure

                com.Parameters.AddWithValue("@Status", 3)
                com.Parameters.AddWithValue("@ID", DruckjobID)
                com.Parameters.AddWithValue("@AnzParts", part)
                com.Connection = conn
                conn.Open()
                com.ExecuteNonQuery()
                conn.Close()
                com.Parameters.Clear()
            End Try
        Else
            ' Test mode writes only a marker file named user id + "00" + timestamp and leaves the
            ' job status unchanged.
            Dim testFile As IO.StreamWriter = IO.File.CreateText(TestParamFilePath & "\" & sTGNummer & "00" & sfiletimestamp & ".txt")
            testFile.WriteLine("Test BL-Dokumentanforderung")
            testFile.Close()
        End If
    End Sub

    ''' <summary>
    ''' Writes one line per document into package files named user id + two-digit package number +
    ''' timestamp + ".123", starting a new file after every DokPerPackage documents. It returns the
    ''' number of document rows.
    ''' </summary>
    Private Function Create_Printjob(ByVal druckjobid As Integer, ByVal timestamp As String, ByVal userid As String) As Integer
        Dim myLog As New clsLog

        Dim dt_dokumentid As New Data.DataTable
        Dim partstr As String = ""
        dt_dokumentid = get_dokumente(druckjobid)
        Dim anz As Integer = dt_dokumentid.Rows.Count
        Dim druckbareID As String = ""
        Dim cpart As Integer = 0

        Dim i As Integer
        Dim first As Boolean = True
        Dim mypfile As IO.StreamWriter = Nothing
        Try
            For i = 0 To dt_dokumentid.Rows.Count - 1
                ' first is True at the start and again after each full package, so the next
                ' document opens a new file. Padding turns part 3 into "03", while 12 stays "12".
                If first Then
                    first = False
                    part = part + 1
                    partstr = LTrim(Str(part))
                    While Len(partstr) < 2
                        partstr = "0" & partstr
                    End While

                    If UseTestMode Then
                        mypfile = IO.File.CreateText(TestParamFilePath & "\" & userid & partstr & timestamp & ".123")
                    Else
                        mypfile = IO.File.CreateText(ParamFileOutputPath & "\" & userid & partstr & timestamp & ".123")
                    End If
                End If

                Try
                    ' If this read fails, druckbareID is empty.
                    druckbareID = dt_dokumentid.Rows(i).Item("nrpar00")
                Catch ex As Exception
                    druckbareID = ""
                    m_log.Log("RCVerarbeitung:Create_Printjob:" & ex.Message & ex.StackTrace, Common.Common.JournalEntryType.Error)
                End Try

                ' Type 3 documents with an id longer than 8 characters, and all other types,
                ' select by NRPAR00 with DruckjobParameter. Short type 3 ids use
                ' DruckjobParameterAVQ and BPKEYNRINHAB/MAILINGID. The output name uses the index
                ' across the whole job, so i = 7 gives Dok00007.pdf even in the second package.
                If dt_dokumentid.Rows(i).Item("Typ") = 3 Then
                    If Len(druckbareID) > 8 Then
                        druckbareID = "'" & druckbareID & "'"
                        mypfile.WriteLine(DruckjobParameter & " [-o Dok" & Format(i, "D5") & ".pdf] " & "[-i where NRPAR00 = " & druckbareID & " and NRDOK00 = '" & dt_dokumentid.Rows(i).Item("dokumentid") & "']")
                    Else
                        druckbareID = "'" & druckbareID & "'"
                        mypfile.WriteLine(DruckjobParameterAVQ & " [-o Dok" & Format(i, "D5") & ".pdf] " & "[-i where BPKEYNRINHAB = " & druckbareID & " and MAILINGID = '" & dt_dokumentid.Rows(i).Item("dokumentid") & "']")
                    End If
                Else
                    druckbareID = "'" & druckbareID & "'"
                    mypfile.WriteLine(DruckjobParameter & " [-o Dok" & Format(i, "D5") & ".pdf] " & "[-i where NRPAR00 = " & druckbareID & " and NRDOC00 = '" & dt_dokumentid.Rows(i).Item("dokumentid") & "']")
                End If

                cpart = cpart + 1
                ' A full package is recorded only when part > 0, so package 0 never gets an
                ' insert_part row here.
                If cpart = DokPerPackage Then
                    If part > 0 Then
                        insert_part(druckjobid, part, cpart)
                    End If

                    cpart = 0
                    first = True
                    mypfile.Close()
                End If

            Next
            ' With zero document rows mypfile is still Nothing, so this call throws, and the Catch
            ' logs a warning. Closing a writer that a full package already closed has no further
            ' effect.
            mypfile.Close()
            ' Records a final, partly filled package. When the last package was exactly full,
            ' first is True and this block is skipped because the package was already recorded.
            If Not first Then
                If part > 0 Then
                    insert_part(druckjobid, part, cpart)
                End If
                dt_dokumentid.Dispose()
            End If
        Catch ex As Exception
            If mypfile IsNot Nothing Then mypfile.Close()
            myLog.InsertJournale("EDKB07: Fehler bei Create_Printjob " & Now() & " Error: " & ex.Message & " DruckjobID: " & druckjobid, clsLog.Enum_InfoTyp.Warnung)
        Finally
            Try
                ' Files keep the .123 extension while being written and become .txt only here,
                ' from the highest package down to 0. The first rename that fails ends the loop,
                ' leaving the lower-numbered files as .123.
                For i = part To 0 Step -1
                    partstr = LTrim(Str(i))
                    While Len(partstr) < 2
                        partstr = "0" & partstr
                    End While
                    If UseTestMode Then
                        Rename(TestParamFilePath & "\" & userid & partstr & timestamp & ".123", TestParamFilePath & "\" & userid & partstr & timestamp & ".txt")
                    Else
                        Rename(ParamFileOutputPath & "\" & userid & partstr & timestamp & ".123", ParamFileOutputPath & "\" & userid & partstr & timestamp & ".txt")
                    End If
                Next
            Catch ex As Exception
                m_log.Log("EDKB07: Fehler beim umbenennen " & Now() & " Error: " & ex.Message & " DruckjobID: " & druckjobid, Common.Common.JournalEntryType.Error)
            End Try
        End Try
        Return anz
    End Function

    ''' <summary>
    ''' Inserts one package row through the shared conn_edoka connection and returns whatever the
    ''' procedure selects. Errors are rethrown with the procedure name attached, and the connection
    ''' is closed in every case.
    ''' </summary>
    Private Function insert_part(ByVal druckjobid As Integer, ByVal part As Integer, ByVal anzdok As Integer) As Data.DataTable
        Dim com As New SqlCommand
        com.CommandText = "dbo.sp_edex_bl_insert_druckjobpart"
        com.CommandType = CommandType.StoredProcedure
        Dim data As New Data.DataTable
        Dim comAdapter As New SqlDataAdapter(com)

        com.Parameters.Add(New SqlParameter("@druckjobid", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, druckjobid))
        com.Parameters.Add(New SqlParameter("@partno", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, part))
        com.Parameters.Add(New SqlParameter("@anzahl_dokumente", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, anzdok))
        com.Connection = conn_edoka.scoDBConnection
        conn_edoka.OpenConnection()
        Try
            comAdapter.Fill(data)
            Return data
        Catch ex As Exception
            Throw New Exception("Dokumenterstellung::Generic_Select::" & com.CommandText & "::Error occured." & ex.Message, ex)

        Finally
            com.Dispose()
            comAdapter.Dispose()
            conn_edoka.CloseConnection(True)
        End Try

    End Function

    ''' <summary>
    ''' Returns the job's document rows. Create_Printjob reads the columns nrpar00, Typ and
    ''' dokumentid from these rows.
    ''' </summary>
    Private Function get_dokumente(ByVal druckjobid As Integer) As Data.DataTable
        Dim com As New SqlCommand
        com.CommandText = "dbo.SP_EDEX_BL_GET_DRUCK_Dokumente"
        com.CommandType = CommandType.StoredProcedure
        Dim data As New Data.DataTable
        Dim comAdapter As New SqlDataAdapter(com)

        com.Parameters.Add(New SqlParameter("@id", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, druckjobid))
        com.Connection = conn_edoka.scoDBConnection
        conn_edoka.OpenConnection()
        Try
            comAdapter.Fill(data)
            Return data
        Catch ex As Exception
            Throw New Exception("Dokumenterstellung::Generic_Select::" & com.CommandText & "::Error occured." & ex.Message, ex)

        Finally
            com.Dispose()
            comAdapter.Dispose()
            conn_edoka.CloseConnection(True)
        End Try


    End Function

    ''' <summary>
    ''' Hands the job number and package number straight to Print_Docs.
    ''' </summary>
    Public Sub PrintJobF(ByVal alnr As Integer, ByVal partno As Integer)
        Print_Docs(alnr, partno)
    End Sub



    ''' <summary>
    ''' Does nothing when Office2010 is set. If more than one process named OwnName is running, it
    ''' returns before touching any process, so only a single running instance cleans up.
    ''' </summary>
    Public Sub PrepareWordandDistiller()
        If Not Office2010 Then
            Dim myLog As New clsLog
            Dim clnumber As Integer = 0
            For Each p As Process In Process.GetProcessesByName(OwnName)
                clnumber = clnumber + 1

                If clnumber > 1 Then
                    Exit Sub
                End If
            Next
            'Word beenden
            For Each p As Process In Process.GetProcessesByName(ProcessToKill)
                Try
                    ' Ends only instances older than ProcessIdleTime minutes. Example: with 30 at
                    ' 10:00, a process started at 09:20 is killed and one started at 09:45 is
                    ' kept.
                    If p.StartTime < DateAdd(DateInterval.Minute, -ProcessIdleTime, Now()) Then
                        myLog.InsertJournale("EDKB07: Beenden Prozess: " & p.ProcessName, clsLog.Enum_InfoTyp.Keine)
                        p.Kill()
                    End If
                Catch ex As Exception
                    myLog.InsertJournale("EDKB07: Fehler beim Killen von Programminstanz", clsLog.Enum_InfoTyp.Keine)
                End Try
            Next
            ' If any of the configured OtherBatch processes is running, the method returns before
            ' Distiller is stopped or restarted. Blank names skip their check.
            If Trim(OtherBatch1) <> "" Then
                For Each p As Process In Process.GetProcessesByName(OtherBatch1)
                    Exit Sub
                Next
            End If
            If Trim(OtherBatch2) <> "" Then
                For Each p As Process In Process.GetProcessesByName(OtherBatch2)
                    Exit Sub
                Next
            End If
            If Trim(OtherBatch3) <> "" Then
                For Each p As Process In Process.GetProcessesByName(OtherBatch3)
                    Exit Sub
                Next
            End If
            If Trim(NameDistiller) <> "" Then
                For Each p As Process In Process.GetProcessesByName(NameDistiller)
                    Try
                        myLog.InsertJournale("EDKB07: Distiller Close", clsLog.Enum_InfoTyp.Information)
                        ' Process.Close releases this object's handle to the process rather than
                        ' ending it. The next loop ends any remaining Distiller instance with
                        ' Kill.
                        p.Close()

                        Threading.Thread.Sleep(2000)
                    Catch ex As Exception
                        myLog.InsertJournale("EDKB07: Fehler beim Regulären Beenden der Distiller Instanz", clsLog.Enum_InfoTyp.Keine)
                    End Try
                Next
            End If
            If Trim(NameDistiller) <> "" Then
                For Each p As Process In Process.GetProcessesByName(NameDistiller)
                    Try
                        myLog.InsertJournale("EDKB07: Distiller Kill", clsLog.Enum_InfoTyp.Keine)
                        p.Kill()

                    Catch ex As Exception
                        myLog.InsertJournale("EDKB07: Fehler beim Killen der Distiller Instanz", clsLog.Enum_InfoTyp.Keine)
                    End Try
                Next
            End If
            Try
                ' When OpenModeDistiller is "TRUE" in any letter case, Shell waits with no time
                ' limit until Distiller exits. Otherwise it returns right after the start.
                If UCase(OpenModeDistiller) = "TRUE" Then
                    myLog.InsertJournale("EDKB07: Distiller Start", clsLog.Enum_InfoTyp.Keine)
                    Shell(PathDistiller, AppWinStyle.NormalNoFocus, True, -1)
                Else
                    myLog.InsertJournale("EDKB07: Distiller Start", clsLog.Enum_InfoTyp.Keine)
                    Shell(PathDistiller, AppWinStyle.NormalNoFocus, False, -1)
                End If
            Catch ex As Exception
                myLog.InsertJournale("EDKB07: Fehler beim Start von Distiller", clsLog.Enum_InfoTyp.Keine)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Delegates to StartMehrfachDruck, passing binOutput ByRef so the result reaches the remote
    ''' caller. Any exception is logged as a warning and not rethrown, so the caller then receives
    ''' binOutput as it was passed in.
    ''' </summary>
    Public Sub GetColdMehrfachDruck(ByVal sTGNummer As String, ByVal iJobID As Integer, ByVal colData As Object, ByRef binOutput As Object) Implements EDKB07Verarbeitung.EDKB07Verarbeitung.IEDKB07.GetColdMehrfachDruck
        Dim myLog As New clsLog
        Try
            myLog.InsertJournale("EDKB07: Mehrfachdruck von " & sTGNummer & " angefordert " & Now() & " DruckjobID: " & iJobID, clsLog.Enum_InfoTyp.Keine)
            modMehrfachdruck.StartMehrfachDruck(sTGNummer, iJobID, colData, binOutput)
            myLog.InsertJournale("EDKB07: Mehrfachdruck von " & sTGNummer & " angeschlossen " & Now() & " DruckjobID: " & iJobID, clsLog.Enum_InfoTyp.Keine)
        Catch ex As Exception
            myLog.InsertJournale("EDKB07: Mehrfachdruck Allg. Fehler: " & Now() & " Error: " & ex.Message & " DruckjobID: " & iJobID, clsLog.Enum_InfoTyp.Warnung)
        End Try


    End Sub

End Class
