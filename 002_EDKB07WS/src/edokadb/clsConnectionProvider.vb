Imports System.Data.SqlClient

Namespace edokadb
    ''' <summary>
    ''' One connection that several table classes share. No transaction is begun on it, so commands
    ''' run on their own.
    ''' </summary>
    Public Class clsConnectionProvider
        Private ReadOnly m_scoDBConnection As New SqlConnection
        Private m_stCurrentTransaction As SqlTransaction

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
                Return m_stCurrentTransaction IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property stCurrentTransaction() As SqlTransaction
            Get
                Return m_stCurrentTransaction
            End Get
        End Property

        ''' <summary>Opens the connection unless it is open already.</summary>
        Public Function OpenConnection() As Boolean
            If m_scoDBConnection.State <> ConnectionState.Open Then
                m_scoDBConnection.Open()
            End If
            Return True
        End Function

        ''' <summary>
        ''' Ends a pending transaction, committed or rolled back as asked, and closes the connection.
        ''' </summary>
        Public Function CloseConnection(ByVal bCommitPendingTransaction As Boolean) As Boolean
            If bIsTransactionPending Then
                If bCommitPendingTransaction Then
                    m_stCurrentTransaction.Commit()
                Else
                    m_stCurrentTransaction.Rollback()
                End If
                m_stCurrentTransaction = Nothing
            End If
            m_scoDBConnection.Close()
            Return True
        End Function
    End Class
End Namespace
