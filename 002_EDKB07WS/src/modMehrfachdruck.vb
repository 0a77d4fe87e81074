' Builds a multi-document print request from a table of document rows, then waits for an external
' process to return the combined PDF. StartMehrfachDruck turns each row into a
' clsMehrfachdruck_Data item and passes them to gen_txtfile. gen_txtfile writes one line per item
' into a file named user id + "00" + timestamp, using a template chosen by document type and
' filled in by ParsParamCfg. WaitForFile then polls for .ret and .pdf replies with the same base
' name. The shared timestamp and the fixed part "00" link request and reply, and the error flag
' set while writing tells WaitForFile not to wait.
Option Strict Off
Option Explicit On 

Imports System.IO

Module modMehrfachdruck

    ''' <summary>
    ''' Startfunktion Mehrfachdruck
    ''' </summary>
    Public Sub StartMehrfachDruck(ByVal userid As String, ByVal iJobID As Integer, ByVal dtData As DataTable, ByRef binOutput As Object)
        Dim log As New clsLog
        Dim bret As Boolean
        Dim cFileStempel As String
        Dim colData As Collection
        Dim giRet As Object
        Dim dtRow As DataRow

        Try
            'Dokumentstempel setzen
            cFileStempel = Format(Now, "yyyyMMddHHmmss")
            colData = New Collection
            ' Each row must have all eight named columns; a missing column throws, is logged below
            ' and leaves binOutput unchanged.
            For Each dtRow In dtData.Rows
                colData.Add(New clsMehrfachdruck_Data(dtRow("DokumentId"), _
                                                      dtRow("PartnerNr"), _
                                                      dtRow("Typ"), _
                                                      dtRow("OfficeDokument"), _
                                                      dtRow("DokumentTyp"), _
                                                      dtRow("Auftragnr"), _
                                                      dtRow("PartnerName"), _
                                                      dtRow("Erstellungsdatum")))
            Next

            ' bret is passed by reference and becomes True if writing fails, which makes
            ' WaitForFile return Nothing at once.
            gen_txtfile(userid, iJobID, colData, cFileStempel, bret)
            'Jetzt kann ich nur noch auf den Return und das pdf-File warten
            giRet = WaitForFile(userid, cFileStempel, "00", iJobID, bret)
            ' binOutput receives the PDF as a Byte array, or Nothing after a FAILED reply, a
            ' timeout or an earlier error.
            binOutput = giRet

        Catch ex As Exception
            log.InsertJournale("EDKB07: Beim Warten auf das Cold-Mehrfachdokument " & Now & " Error: " & ex.Message & " DruckjobID: " & iJobID, clsLog.Enum_InfoTyp.Warnung)
        End Try

    End Sub


    ''' <summary>
    ''' Codeproject-Text erstellen
    ''' </summary>
    Private Sub gen_txtfile(ByVal userid As String, ByVal iJobID As Integer, ByVal colData As Collection, ByVal timestamp As String, ByRef bError As Boolean)
        Dim i As Integer
        Dim log As New clsLog
        Dim bFirst As Boolean
        Dim t As StreamWriter
        Dim partno As String
        Dim print_title As String
        Dim cFilename As String

        Try
            ' Because of bFirst, the file is created only when the first item is handled, so an
            ' empty collection creates no .123 file.
            bFirst = True
            t = Nothing
            partno = "00"
            Dim genDok As clsMehrfachdruck_Data
            Dim sPartnerNr As String = ""

            ' With user "ABC" the base name is "ABC00" followed by the timestamp digits, matching
            ' what WaitForFile builds from the same parts.
            cFilename = userid & partno & timestamp

            For i = 1 To colData.Count
                'Anhand der Datenarten aufsplitten
                'Ist das Typ Dokument, so schreibe ich einen
                'Eintrag in die Datei

                If bFirst Then
                    bFirst = False
                    'Neues Mehrfachdokument
                    t = System.IO.File.CreateText(Global_md_ParamFileOutputPath & cFilename & ".123")
                End If

                genDok = colData(i)
                'Nun muss ich den Cold-Paginator 3-Stellig umwandeln
                print_title = i.ToString.Trim
                ' Pads the running item number to at least three digits: item 7 gives "007" and
                ' item 12 gives "012", while 1000 stays "1000".
                Do Until Len(print_title) >= 3
                    print_title = "0" & print_title
                Loop

                ' If PartnerNr throws, the error is logged and sPartnerNr is "".
                Try
                    'PartnerNr nochmals separat abfangen
                    'wegen Ausnahme bei ZVPapier-Ablage
                    sPartnerNr = genDok.PartnerNr
                Catch ex As Exception
                    sPartnerNr = ""
                    m_log.Log("modMehrfachdruck:gen_txtfile:" & ex.Message & ex.StackTrace, Common.Common.JournalEntryType.Fehler)
                End Try

                'Nun Zeile schreiben
                Select Case genDok.Typ
                    Case clsMehrfachdruck_Data.Enum_Typ.EDOKA
                        t.WriteLine(ParsParamCfg(Global_md_ParamCfgEdoka, sPartnerNr, genDok, cFilename, print_title))
                    Case clsMehrfachdruck_Data.Enum_Typ.HOST
                        'Bei den HOST-Dokumenten wird zwischen 9-stelliger (Host) und >9-stelligen (Avaloq) Personenummern unterschieden
                        If Len(sPartnerNr) = 9 Then
                            t.WriteLine(ParsParamCfg(Global_md_ParamCfgHost, sPartnerNr, genDok, cFilename, print_title))
                        Else
                            t.WriteLine(ParsParamCfg(Global_md_ParamCfgAvaloq, sPartnerNr, genDok, cFilename, print_title))
                        End If
                    Case clsMehrfachdruck_Data.Enum_Typ.ZV
                        t.WriteLine(ParsParamCfg(Global_md_ParamCfgZv, sPartnerNr, genDok, cFilename, print_title))
                End Select
            Next
            ' Closing flushes the written lines before the Finally block renames the file.
            t.Close()
        Catch ex As Exception
            If t IsNot Nothing Then t.Close()
            log.InsertJournale("EDKB07: Fehler bei der Erstellung des TXT-Files (Mehrfachdruck) " & Now & " Error: " & ex.Message & " DruckjobID: " & iJobID, clsLog.Enum_InfoTyp.Warnung)
            ' The flag reaches StartMehrfachDruck through bError, so WaitForFile skips polling.
            bError = True
        Finally
            ' The rename runs after both success and failure.
            FileSystem.Rename(Global_md_ParamFileOutputPath & cFilename & ".123", _
                          Global_md_ParamFileOutputPath & cFilename & ".txt")
            log = Nothing
        End Try
    End Sub

    Private Function ParsParamCfg(ByVal sOrgString As String, _
                                  ByVal snrpar00 As String, _
                                  ByVal gendok As clsMehrfachdruck_Data, _
                                  ByVal sFilename As String, _
                                  ByVal sDokumentNr As String) As String

        ' Each placeholder replacement is stored in sRet straight away, so if an exception occurs,
        ' the string is returned with the replacements done up to that point.
        Dim sRet As String = ""

        Try
            sRet = sOrgString.Replace("##PartnerNR##", snrpar00)
            sRet = sRet.Replace("##DokID##", gendok.DokumentId)
            If gendok.Typ = clsMehrfachdruck_Data.Enum_Typ.ZV Then
                ' For ZV only the first 6 characters are used; a shorter DokumentTyp is used whole.
                sRet = sRet.Replace("##DokTyp##", Left(gendok.DokumentTyp, 6))
            Else
                sRet = sRet.Replace("##DokTyp##", gendok.DokumentTyp)
            End If
            sRet = sRet.Replace("##AuftragNr##", gendok.Auftragnr)
            ' The paginator placeholder takes the DokumentId, while the padded item number only
            ' goes into ##FileName##, for example base name + "007".
            sRet = sRet.Replace("##Paginator##", gendok.DokumentId)
            sRet = sRet.Replace("##FileName##", sFilename & sDokumentNr)
        Catch ex As Exception
            m_log.Log("modMehrfachdruck:ParsParamCfg:" & ex.Message & ex.StackTrace, Common.Common.JournalEntryType.Fehler)
        End Try

        ParsParamCfg = sRet

    End Function

    ''' <summary>
    ''' Max.Wartezeit abwarten, bis das richtige PDF vorhanden ist.
    ''' </summary>
    Private Function WaitForFile(ByVal userid As String, ByVal timestamp As String, _
                                 ByVal partno As String, ByVal jobid As Integer, _
                                 ByRef bError As Boolean) As Object
        Dim giRet As Object = Nothing
        Dim dtBeginzeit As DateTime
        Dim log As New clsLog
        Dim myFile As FileStream
        Dim myBytes() As Byte

        ' If writing already failed, the function returns Nothing without polling.
        If bError = True Then
            log.InsertJournale("EDKB07: Beim Anfordern ist ein Fehler aufgetreten " & Now.ToString & " DruckjobID: " & jobid, clsLog.Enum_InfoTyp.Keine)
            Exit Function
        End If

        Try
            dtBeginzeit = Now
            ' DateDiff with DateInterval.Minute counts minute boundaries crossed, not full elapsed
            ' minutes, so the real wait can fall up to almost a minute short of
            ' Global_md_MaxWaitTime.
            Do While DateAndTime.DateDiff(DateInterval.Minute, dtBeginzeit, Now) < Global_md_MaxWaitTime
                ' Both the .ret and the .pdf file must exist before the PDF is read; either one
                ' alone keeps the loop waiting.
                If (IO.File.Exists(Global_md_ParamFileOutputPath & userid & partno & timestamp & ".ret")) AndAlso _
                   (IO.File.Exists(Global_md_ParamFileOutputPath & userid & partno & timestamp & ".pdf")) Then
                    'Aufgrund eines Fehlers bei Feiertagspapierversand (PDF-File für einen Auftrag gestempelt, der nicht hier ist)
                    'wird ab 1.5.2012 das PDF im Working-Folder abgestellt
                    'Lesen des Files
                    myFile = New FileStream(Global_md_ColdMDOutputFolder & userid & partno & timestamp & ".pdf", FileMode.OpenOrCreate, FileAccess.Read)
                    ' The one-second pause comes after opening the stream and before its length is
                    ' read.
                    System.Threading.Thread.Sleep(1000)

                    ' ReDim to Length - 1 gives an array of exactly Length bytes, which a single
                    ' Read then fills.
                    ReDim myBytes(myFile.Length - 1)
                    myFile.Read(myBytes, 0, myFile.Length)
                    'Jetzt File schliessen
                    myFile.Close()
                    myFile = Nothing

                    giRet = myBytes
                    Exit Do
                Else
                    ' A .FAILED reply ends waiting early and leaves giRet as Nothing.
                    If IO.File.Exists(Global_md_ParamFileOutputPath & userid & partno & timestamp & ".FAILED") Then
                        log.InsertJournale("EDKB07: FAILED Rückmeldung: " & Now & " - Benutzer: " & _
                        userid & " DruckjobID: " & jobid, clsLog.Enum_InfoTyp.Warnung)
                        Exit Do
                    End If
                    ' Polls about once per second until a reply arrives or the time limit is
                    ' reached.
                    System.Threading.Thread.Sleep(1000)
                End If
            Loop
        Catch ex As Exception
            log.InsertJournale("EDKB07: Beim Warten auf das Cold-Mehrfachdokument " & Now & " Error: " & ex.Message & " DruckjobID: " & jobid, clsLog.Enum_InfoTyp.Warnung)
            ' On an exception, giRet keeps its last value and the caller sees bError set to True.
            bError = True
        Finally
            log = Nothing
        End Try

        WaitForFile = giRet

    End Function


End Module
