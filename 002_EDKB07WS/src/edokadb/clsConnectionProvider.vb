Imports System.Data.SqlClient

Namespace edokadb
    ''' <summary>
    ''' One connection that several table classes share. No transaction is begun on it, so commands
    ''' run on their own.
    ''' </summary>
    Public Class clsConnectionProvider
        Private ReadOnly m_scoDBConnection As New SqlConnection

        Public Property sConnectionString() As String
            Get
                Return m_scoDBConnection.ConnectionString
            End Get
            Set(ByVal Value As String)
                m_scoDBConnection.ConnectionString = Value
            End Set
        End Property

        Public ReadOnly Property scoDBConnection() As SqlConnection
            Get
                Return m_scoDBConnection
            End Get
        End Property

        Public ReadOnly Property bIsTransactionPending() As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property stCurrentTransaction() As SqlTransaction
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>Opens the connection unless it is open already.</summary>
        Public Function OpenConnection() As Boolean
            If m_scoDBConnection.State <> ConnectionState.Open Then
                m_scoDBConnection.Open()
            End If
            Return True
        End Function

        ''' <summary>Closes the connection; no transaction is pending to commit.</summary>
        Public Function CloseConnection(ByVal bCommitPendingTransaction As Boolean) As Boolean
            m_scoDBConnection.Close()
            Return True
        End Function
    End Class
End Namespace
