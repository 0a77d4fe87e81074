''' <summary>
''' Holds one document record as plain values: DokumentId, PartnerNr, PartnerName, Typ,
''' OfficeDokument, DokumentTyp, Auftragnr and Erstellungsdatum. The constructor sets all eight
''' fields at once, and every property is a bare get/set over its private field with no checks, so
''' Nothing or empty strings pass straight through and can be changed later by any holder of the
''' object. Enum_Typ starts at 1, so a value of 0 passed as CType(0, Enum_Typ) is accepted even
''' though it matches no named member. Erstellungsdatum is kept as a String, so no date parsing or
''' validation happens here.
''' </summary>
Public Class clsMehrfachdruck_Data

    Private m_DokumentId As String
    Private m_PartnerNr As String
    Private m_Typ As Enum_Typ
    Private m_OfficeDokument As Boolean
    Private m_DokumentTyp As String
    Private m_Auftragnr As String
    Private m_PartnerName As String
    Private m_Erstellungsdatum As String

    Public Property DokumentId() As String
        Get
            DokumentId = m_DokumentId
        End Get
        Set(ByVal value As String)
            m_DokumentId = value
        End Set
    End Property

    Public Property PartnerNr() As String
        Get
            PartnerNr = m_PartnerNr
        End Get
        Set(ByVal value As String)
            m_PartnerNr = value
        End Set
    End Property


    Public Enum Enum_Typ
        EDOKA = 1
        HOST = 2
        ZV = 3
    End Enum

    Public Property Typ() As Enum_Typ
        Get
            Typ = m_Typ
        End Get
        Set(ByVal value As Enum_Typ)
            m_Typ = value
        End Set
    End Property

    Public Property OfficeDokument() As Boolean
        Get
            OfficeDokument = m_OfficeDokument
        End Get
        Set(ByVal value As Boolean)
            m_OfficeDokument = value
        End Set
    End Property

    Public Property DokumentTyp() As String
        Get
            DokumentTyp = m_DokumentTyp
        End Get
        Set(ByVal value As String)
            m_DokumentTyp = value
        End Set
    End Property

    Public Property Auftragnr() As String
        Get
            Auftragnr = m_Auftragnr
        End Get
        Set(ByVal value As String)
            m_Auftragnr = value
        End Set
    End Property

    Public Property PartnerName() As String
        Get
            PartnerName = m_PartnerName
        End Get
        Set(ByVal value As String)
            m_PartnerName = value
        End Set
    End Property

    Public Property Erstellungsdatum() As String
        Get
            Erstellungsdatum = m_Erstellungsdatum
        End Get
        Set(ByVal value As String)
            m_Erstellungsdatum = value
        End Set
    End Property

    Public Sub New(ByVal DokID As String, _
                    ByVal sPartnerNr As String, _
                    ByVal sTyp As Enum_Typ, _
                    ByVal bOfficeDokument As Boolean, _
                    ByVal sDokTyp As String, _
                    ByVal sAuftragnr As String, _
                    ByVal sPartnerName As String, _
                     ByVal sErstellungsdatum As String)

        m_DokumentId = DokID
        m_PartnerNr = sPartnerNr
        m_Typ = sTyp
        m_OfficeDokument = bOfficeDokument
        m_DokumentTyp = sDokTyp
        m_Auftragnr = sAuftragnr
        m_PartnerName = sPartnerName
        m_Erstellungsdatum = sErstellungsdatum

    End Sub

End Class
