' Stand-in for Microsoft Word and Adobe Acrobat, which cannot be had on this machine. It holds only
' the members that EDKB07WS calls. CreateObject finds the classes by their ProgId.
' Word is a renderer and is not rebuilt: a document opens, takes its variables and saves as a
' blank one-page PDF. Acrobat's page work is done for real through PDFsharp.
Imports System.IO
Imports System.Runtime.InteropServices
Imports PdfSharp.Pdf
Imports PdfSharp.Pdf.IO

Namespace Microsoft.Office.Interop.Word

    <ProgId("Word.Application")> _
    Public Class Application
        Public Property Visible As Boolean
        Public ReadOnly Property Documents As New Documents
    End Class

    Public Class Documents
        ''' <summary>Opens a document file; a missing file throws as in Word.</summary>
        Public Function Open(ByVal FileName As Object) As Document
            If Not File.Exists(CStr(FileName)) Then Throw New FileNotFoundException("Word: document not found", CStr(FileName))
            Dim doc As New Document
            doc.FullName = CStr(FileName)
            Return doc
        End Function
    End Class

    Public Class Document
        Public Property FullName As String
        Public ReadOnly Property Variables As New Variables

        ''' <summary>Format 17 (wdFormatPDF) writes the PDF; the page stays blank.</summary>
        Public Sub SaveAs2(ByVal FileName As Object, ByVal FileFormat As Object)
            If CInt(FileFormat) <> 17 Then Throw New NotSupportedException("Word stand-in: only PDF export")
            Using pdf As New PdfDocument
                pdf.Info.Title = Path.GetFileName(FullName)
                pdf.AddPage()
                pdf.Save(CStr(FileName))
            End Using
        End Sub

        Public Sub Close(Optional ByVal SaveChanges As Object = Nothing)
            FullName = Nothing
        End Sub
    End Class

    Public Class Variables
        Private ReadOnly m_values As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public Sub Add(ByVal Name As String, ByVal Value As Object)
            m_values(Name) = CStr(Value)
        End Sub

        Default Public ReadOnly Property Item(ByVal Name As String) As String
            Get
                Return m_values(Name)
            End Get
        End Property
    End Class

End Namespace

Namespace Acrobat

    Public Interface CAcroPDDoc
        Function Open(ByVal szFullPath As String) As Boolean
        Function GetNumPages() As Integer
        Function InsertPages(ByVal nInsertPageAfter As Integer, ByVal iPDDocSource As Object, ByVal nStartPage As Integer, ByVal nNumPages As Integer, ByVal bBookmarks As Integer) As Boolean
        Function Save(ByVal nType As Short, ByVal szFullPath As String) As Boolean
        Function Close() As Boolean
    End Interface

    ''' <summary>
    ''' A PDF document; page numbers are zero-based. InsertPages(-1, ...) puts the pages before the
    ''' first page, as Acrobat does.
    ''' </summary>
    <ProgId("AcroExch.PDDoc")> _
    Public Class AcroPDDoc
        Implements CAcroPDDoc

        Private m_doc As PdfDocument
        Private m_path As String

        Public Function Open(ByVal szFullPath As String) As Boolean Implements CAcroPDDoc.Open
            m_doc = PdfReader.Open(szFullPath, PdfDocumentOpenMode.Modify)
            m_path = szFullPath
            Return True
        End Function

        Public Function GetNumPages() As Integer Implements CAcroPDDoc.GetNumPages
            Return m_doc.PageCount
        End Function

        Public Function InsertPages(ByVal nInsertPageAfter As Integer, ByVal iPDDocSource As Object, ByVal nStartPage As Integer, ByVal nNumPages As Integer, ByVal bBookmarks As Integer) As Boolean Implements CAcroPDDoc.InsertPages
            ' PDFsharp copies pages only out of a document opened for import.
            Using source As PdfDocument = PdfReader.Open(DirectCast(iPDDocSource, AcroPDDoc).m_path, PdfDocumentOpenMode.Import)
                For i As Integer = 0 To nNumPages - 1
                    m_doc.Pages.Insert(nInsertPageAfter + 1 + i, source.Pages(nStartPage + i))
                Next
            End Using
            Return True
        End Function

        Public Function Save(ByVal nType As Short, ByVal szFullPath As String) As Boolean Implements CAcroPDDoc.Save
            m_doc.Save(szFullPath)
            Return True
        End Function

        Public Function Close() As Boolean Implements CAcroPDDoc.Close
            If m_doc IsNot Nothing Then m_doc.Dispose()
            m_doc = Nothing
            Return True
        End Function
    End Class

End Namespace
