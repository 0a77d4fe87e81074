Imports System.Data.SqlClient
Imports System.Data.SqlTypes

Namespace edokadb
    ''' <summary>
    ''' Base of the table classes: the connection they run on, either one of their own or the one
    ''' of a connection provider, and the error code that their procedures report.
    ''' </summary>
    Public MustInherit Class clsDBInteractionBase
        Implements ICommonDBAccess

        Protected m_scoMainConnection As SqlConnection
        Protected m_bMainConnectionIsCreatedLocal As Boolean
        Protected m_cpMainConnectionProvider As clsConnectionProvider
        Protected m_iErrorCode As SqlInt32

        Public Sub New()
            m_scoMainConnection = New SqlConnection
            m_bMainConnectionIsCreatedLocal = True
            m_iErrorCode = New SqlInt32(LLBLError.AllOk)
        End Sub

        ''' <summary>
        ''' Runs the commands on the provider's connection, which the provider opens and closes.
        ''' </summary>
        Public WriteOnly Property cpMainConnectionProvider() As clsConnectionProvider
            Set(ByVal Value As clsConnectionProvider)
                m_cpMainConnectionProvider = Value
                m_scoMainConnection = Value.scoDBConnection
                m_bMainConnectionIsCreatedLocal = False
            End Set
        End Property

        Public MustOverride Function Insert() As Boolean Implements ICommonDBAccess.Insert
        Public MustOverride Function Update() As Boolean Implements ICommonDBAccess.Update
        Public MustOverride Function Delete() As Boolean Implements ICommonDBAccess.Delete
        Public MustOverride Function SelectOne() As DataTable Implements ICommonDBAccess.SelectOne
        Public MustOverride Function SelectAll() As DataTable Implements ICommonDBAccess.SelectAll
    End Class
End Namespace
