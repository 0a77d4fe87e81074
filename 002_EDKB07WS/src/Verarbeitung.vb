' Copies a finished PDF from the output folder into the database and tells ProcessColdOutput
' whether it worked. AddPageToPDF builds the file name from TGNr, a two-digit part number and the
' timestamp, reads the file into memory and stores it in the pdfdokument column through a
' SqlDataAdapter whose UPDATE comes from a SqlCommandBuilder. Part 0 is stored on the
' edex_bl_druckjob row itself; other parts go to edex_bl_druckjob_part, found through that row's
' druckjobnr.
Imports System.IO
Public Class Verarbeitung
    Function AddPageToPDF(TGNr As String, timestmp As String, AnzahlDokumente As Integer, PartnerNr As Integer, PartnerKurzname As String, partno As Integer) As Boolean
        Dim myLog As New clsLog()
        Dim sPartNo As String
        ' Str puts a space before non-negative numbers, hence LTrim; the loop pads to two digits,
        ' so 3 becomes "03" while 12 stays "12", matching the two characters cut from the result
        ' file name.
        sPartNo = LTrim(Str(partno))
        Do Until Len(sPartNo) >= 2
            sPartNo = "0" & sPartNo
        Loop
        Try

            If partno = 0 Then
                Dim SQLcn As New SqlClient.SqlConnection(Globals.sConnectionString)

                Dim da_Druckjob As New SqlClient.SqlDataAdapter _
                    ("Select * From edex_bl_druckjob where tgnummer =@tgnummer and filetimestamp=@erstelltam", SQLcn)

                da_Druckjob.SelectCommand.Parameters.AddWithValue("@tgnummer", TGNr)
                da_Druckjob.SelectCommand.Parameters.AddWithValue("@erstelltam", timestmp)
                Dim cb_Druckjob As New SqlClient.SqlCommandBuilder(da_Druckjob)
                Dim ds_Druckjob As New DataSet
                ' OpenOrCreate creates a missing PDF empty instead of failing; its length is then
                ' 0, the array is empty, and an empty value is stored.
                Dim fileDruckjob As New FileStream(Globals.OutputFolder & "\" & TGNr & sPartNo & timestmp & ".pdf", FileMode.OpenOrCreate, FileAccess.Read)
                Dim byteimageDruckjob(CInt(fileDruckjob.Length) - 1) As Byte
                fileDruckjob.Read(byteimageDruckjob, 0, CInt(fileDruckjob.Length))
                fileDruckjob.Close()
                SQLcn.Open()
                Try
                    da_Druckjob.Fill(ds_Druckjob, "edex_bl_druckjob")
                    ' Only the first row matching user id and timestamp is updated; when none
                    ' matches, Rows(0) throws and the method returns False.
                    ds_Druckjob.Tables("edex_bl_druckjob").Rows(0)("pdfdokument") = byteimageDruckjob
                    da_Druckjob.Update(ds_Druckjob, "edex_bl_druckjob")
                Finally
                    SQLcn.Close()
                End Try

                fileDruckjob = Nothing
                ds_Druckjob = Nothing
                da_Druckjob = Nothing
                SQLcn = Nothing




                ' File.Delete raises no error for a missing summary file, so this cleanup does not
                ' fail the store.
                System.IO.File.Delete(Globals.TempPath & "\" & TGNr & sPartNo & timestmp & "_summary.pdf")


                myLog.InsertJournale("EDKB07: PDF-Ergänzung erfolgreich " & Now & " TGNr: " & TGNr & " Erstelltam: " & timestmp, clsLog.Enum_InfoTyp.Keine)
                Return True
            End If

            Dim SQLcs As New SqlClient.SqlConnection(Globals.sConnectionString)

            Dim da As New SqlClient.SqlDataAdapter("Select * From edex_bl_druckjob where tgnummer =@tgnummer and filetimestamp=@erstelltam", SQLcs)
            da.SelectCommand.Parameters.AddWithValue("@tgnummer", TGNr)
            da.SelectCommand.Parameters.AddWithValue("@erstelltam", timestmp)
            Dim cb As New SqlClient.SqlCommandBuilder(da)
            Dim ds As New DataSet
            ' Fill opens and closes the connection itself; a missing row makes Rows(0) throw into
            ' the Catch.
            da.Fill(ds, "druckjob")
            Dim DJobNr As Integer
            DJobNr = CInt(ds.Tables(0).Rows(0).Item("druckjobnr"))

            SQLcs.Dispose()
            da.Dispose()
            cb.Dispose()
            ds.Dispose()


            Dim SQLc As New SqlClient.SqlConnection(Globals.sConnectionString)

            ' DJobNr and partno enter the query as integer text; the command builder derives the
            ' UPDATE from this SELECT.
            Dim dap As New SqlClient.SqlDataAdapter("Select * From edex_bl_druckjob_part where druckjobnr=" & LTrim(Str(DJobNr)) & "  and partno=" & LTrim(Str(partno)), SQLc)
            Dim cbp As New SqlClient.SqlCommandBuilder(dap)
            Dim dsp As New DataSet
            Dim file As New FileStream(Globals.OutputFolder & "\" & TGNr & sPartNo & timestmp & ".pdf", FileMode.OpenOrCreate, FileAccess.Read)
            Dim byteimage(CInt(file.Length) - 1) As Byte
            file.Read(byteimage, 0, CInt(file.Length))
            file.Close()
            SQLc.Open()
            Try
                dap.Fill(dsp, "edex_bl_druckjob_part")
                dsp.Tables("edex_bl_druckjob_part").Rows(0)("pdfdokument") = byteimage
                dap.Update(dsp, "edex_bl_druckjob_part")
            Finally
                SQLc.Close()
            End Try

            file = Nothing
            dsp = Nothing
            dap = Nothing
            SQLc = Nothing

            System.IO.File.Delete(Globals.TempPath & "\" & TGNr & sPartNo & timestmp & "_summary.pdf")
            myLog.InsertJournale("EDKB07: PDF-Ergänzung erfolgreich " & Now & " TGNr: " & TGNr & " Erstelltam: " & timestmp, clsLog.Enum_InfoTyp.Keine)
            Return True

        Catch ex As Exception
            ' Any failure in reading the file, looking up the row or updating it is journaled as a
            ' warning and returns False, and ProcessColdOutput then writes status 3.
            myLog.InsertJournale("EDKB07: PDF-Ergänzung gescheitert " & Now & " Error: " & ex.Message & " TGNr: " & TGNr & " Erstelltam: " & timestmp, clsLog.Enum_InfoTyp.Warnung)
            Return False
        Finally
            myLog = Nothing
        End Try

    End Function

End Class
