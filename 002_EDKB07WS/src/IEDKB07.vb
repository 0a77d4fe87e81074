Namespace Global.EDKB07Verarbeitung.EDKB07Verarbeitung
    ''' <summary>
    ''' The remoting contract of the service, implemented by RCVerarbeitung.
    ''' </summary>
    Public Interface IEDKB07
        Sub GetDokumentBLPDF(ByVal DruckjobID As Integer)
        Sub GetColdMehrfachDruck(ByVal sTGNummer As String, ByVal iJobID As Integer, ByVal colData As Object, ByRef binOutput As Object)
    End Interface
End Namespace
