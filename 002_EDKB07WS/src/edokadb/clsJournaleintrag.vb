' Maps one row of the table m_journaleintrag onto an object and runs its insert, update, delete
' and select stored procedures. Callers set the key and column values through the SqlTypes
' properties and then call one of the methods; SelectOne copies the first returned row back into
' the fields, and Insert writes the new key back. Connection handling relies on inherited members:
' if the base created its own connection, each method opens and closes it around the call,
' otherwise the provider's connection is reused and its pending transaction joined. Every method
' checks the @iErrorCode output and wraps any failure in an exception naming the class and method.
Imports System.Data.SqlClient
Imports System.Data.SqlTypes

Namespace edokadb
'*******************************************************************************
'
' Table:		m_journaleintrag
' Stored Procedures:	pr_journaleintrag_Insert
' 			pr_journaleintrag_SelectOne
' 			pr_journaleintrag_SelectAll
' 			pr_journaleintrag_Update
' 			pr_journaleintrag_Delete
'
'*******************************************************************************
Public Class clsJournaleintrag
    Inherits clsDBInteractionBase

    ''' <summary>
    ''' Backing fields for the columns; SqlTypes let each hold a database NULL, and as structures
    ''' they start as Null until set or loaded.
    ''' </summary>
    Dim m_daDatumzeit As SqlDateTime
    Dim m_iJournalnr As SqlInt32
    Dim m_iJournaleintragnr As SqlInt32
    Dim m_sEintrag As SqlString


    Sub New()

	' Nada, niente, rien, nothing
    End Sub

	'*******************************************************************************
	'**** Insert method
	'*******************************************************************************
    Public Overrides Function Insert() As Boolean
        Dim cmd As New SqlClient.SqlCommand

        cmd.CommandText = "dbo.[pr_Journaleintrag_Insert]"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Connection = m_scoMainConnection
        Try
            ' Each parameter takes the field's value at the moment of the call; a field still Null
            ' is sent as database NULL.
            cmd.Parameters.Add(New SqlParameter("@ijournalnr", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, m_iJournalnr))
            cmd.Parameters.Add(New SqlParameter("@seintrag", SqlDbType.VarChar, 2048, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, m_sEintrag))
            cmd.Parameters.Add(New SqlParameter("@dadatumzeit", SqlDbType.DateTime, 8, ParameterDirection.Input, True, 23, 3, "", DataRowVersion.Proposed, m_daDatumzeit))
            ' The key is not sent in: @ijournaleintragnr is an output parameter whose value
            ' replaces m_iJournaleintragnr after the call.
            cmd.Parameters.Add(New SqlParameter("@ijournaleintragnr", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, m_iJournaleintragnr))
            cmd.Parameters.Add(New SqlParameter("@iErrorCode", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, m_iErrorCode))

            ' When the base created the connection itself, this method owns it and opens it here,
            ' closing it in Finally. Otherwise the provider's connection is used as it stands; if
            ' a transaction is pending the command must be enlisted in it, because SqlClient
            ' rejects commands on a connection with an open local transaction that are not.
            If m_bMainConnectionIsCreatedLocal = True Then
                m_scoMainConnection.Open()
            ElseIf m_cpMainConnectionProvider.bIsTransactionPending = True Then
                cmd.Transaction = m_cpMainConnectionProvider.stCurrentTransaction
            End If

            cmd.ExecuteNonQuery()

            ' Output values are only available after ExecuteNonQuery has run.
            m_iJournaleintragnr = cmd.Parameters("@ijournaleintragnr").Value
            m_iErrorCode = cmd.Parameters("@iErrorCode").Value

            ' SqlInt32.Equals is true only for a real 0, so a code of 0 passes while a code of 5,
            ' or a Null code, throws.
            If Not m_iErrorCode.Equals(New SqlInt32(0)) Then
                Throw New Exception("Stored Procedure 'pr_Journaleintrag_Insert' reported the ErrorCode: " & m_iErrorCode.ToString)
            End If

            Return True
        Catch ex As Exception
            ' This Catch also receives the error-code exception thrown above, so callers always
            ' get this wrapper with the original as InnerException; the method either returns True
            ' or throws, never False.
            Throw New Exception("clsJournaleintrag::Insert::Error occured.", ex)
        Finally
            ' Closes only a connection this method opened; a provider-owned connection stays open
            ' for later calls in the same transaction.
            If m_bMainConnectionIsCreatedLocal = True Then
                m_scoMainConnection.Close()
            End If
            cmd.Dispose()
        End Try
    End Function

	'*******************************************************************************
	'**** Update method
	'*******************************************************************************
    Public Overrides Function Update() As Boolean
        Dim cmd As New SqlClient.SqlCommand

        cmd.CommandText = "dbo.[pr_Journaleintrag_Update]"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Connection = m_scoMainConnection
        Try
            ' Here the key is an input that picks the row; every other column is sent from its
            ' field, so a field still Null is passed as NULL.
            cmd.Parameters.Add(New SqlParameter("@ijournaleintragnr", SqlDbType.Int, 4, ParameterDirection.Input, False, 10, 0, "", DataRowVersion.Proposed, m_iJournaleintragnr))
            cmd.Parameters.Add(New SqlParameter("@ijournalnr", SqlDbType.Int, 4, ParameterDirection.Input, True, 10, 0, "", DataRowVersion.Proposed, m_iJournalnr))
            cmd.Parameters.Add(New SqlParameter("@seintrag", SqlDbType.VarChar, 2048, ParameterDirection.Input, True, 0, 0, "", DataRowVersion.Proposed, m_sEintrag))
            cmd.Parameters.Add(New SqlParameter("@dadatumzeit", SqlDbType.DateTime, 8, ParameterDirection.Input, True, 23, 3, "", DataRowVersion.Proposed, m_daDatumzeit))
            cmd.Parameters.Add(New SqlParameter("@iErrorCode", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, m_iErrorCode))

            ' Same ownership rule as Insert: open when local, otherwise join the provider's
            ' pending transaction.
            If m_bMainConnectionIsCreatedLocal = True Then
                m_scoMainConnection.Open()
            ElseIf m_cpMainConnectionProvider.bIsTransactionPending = True Then
                cmd.Transaction = m_cpMainConnectionProvider.stCurrentTransaction
            End If

            cmd.ExecuteNonQuery()

            m_iErrorCode = cmd.Parameters("@iErrorCode").Value

            If Not m_iErrorCode.Equals(New SqlInt32(0)) Then
                Throw New Exception("Stored Procedure 'pr_Journaleintrag_Update' reported the ErrorCode: " & m_iErrorCode.ToString)
            End If

            Return True
        Catch ex As Exception
            ' Wraps both database errors and a non-zero error code, as in Insert.
            Throw New Exception("clsJournaleintrag::Update::Error occured.", ex)
        Finally
            If m_bMainConnectionIsCreatedLocal = True Then
                m_scoMainConnection.Close()
            End If
            cmd.Dispose()
        End Try
    End Function


	'*******************************************************************************
	'**** Delete method
	'*******************************************************************************
    Public Overrides Function Delete() As Boolean
        Dim cmd As New SqlClient.SqlCommand

        cmd.CommandText = "dbo.[pr_Journaleintrag_Delete]"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Connection = m_scoMainConnection
        Try
            ' Only the key is sent, so it must be set beforehand; the field starts Null, and the
            ' iJournaleintragnr setter refuses Null.
            cmd.Parameters.Add(New SqlParameter("@ijournaleintragnr", SqlDbType.Int, 4, ParameterDirection.Input, False, 10, 0, "", DataRowVersion.Proposed, m_iJournaleintragnr))
            cmd.Parameters.Add(New SqlParameter("@iErrorCode", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, m_iErrorCode))

            If m_bMainConnectionIsCreatedLocal = True Then
                m_scoMainConnection.Open()
            ElseIf m_cpMainConnectionProvider.bIsTransactionPending = True Then
                cmd.Transaction = m_cpMainConnectionProvider.stCurrentTransaction
            End If

            cmd.ExecuteNonQuery()

            m_iErrorCode = cmd.Parameters("@iErrorCode").Value

            If Not m_iErrorCode.Equals(New SqlInt32(0)) Then
                Throw New Exception("Stored Procedure 'pr_Journaleintrag_Delete' reported the ErrorCode: " & m_iErrorCode.ToString)
            End If

            Return True
        Catch ex As Exception
            Throw New Exception("clsJournaleintrag::Delete::Error occured.", ex)
        Finally
            If m_bMainConnectionIsCreatedLocal = True Then
                m_scoMainConnection.Close()
            End If
            cmd.Dispose()
        End Try
    End Function


	'*******************************************************************************
	'**** SelectOne method
	'*******************************************************************************
   Public Overrides Function SelectOne() As DataTable
        Dim cmd As New SqlClient.SqlCommand

        cmd.CommandText = "dbo.[pr_Journaleintrag_SelectOne]"
        cmd.CommandType = CommandType.StoredProcedure
        Dim dtReturn As New DataTable("Journaleintrag")
        ' The adapter wraps cmd, so the connection and parameters assigned to cmd afterwards are
        ' the ones Fill uses.
        Dim daAdapter As New SqlDataAdapter(cmd)
        cmd.Connection = m_scoMainConnection

        Try
            cmd.Parameters.Add(New SqlParameter("@ijournaleintragnr", SqlDbType.Int, 4, ParameterDirection.Input, False, 10, 0, "", DataRowVersion.Proposed, m_iJournaleintragnr))
            cmd.Parameters.Add(New SqlParameter("@iErrorCode", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, m_iErrorCode))


            If m_bMainConnectionIsCreatedLocal = True Then
                m_scoMainConnection.Open()
            ElseIf m_cpMainConnectionProvider.bIsTransactionPending = True Then
                cmd.Transaction = m_cpMainConnectionProvider.stCurrentTransaction
            End If

            ' Fill opens and closes the connection itself if it finds it closed; when owned
            ' locally it is already open here.
            daAdapter.Fill(dtReturn)
            ' Read after Fill, because SQL Server delivers output parameter values only once the
            ' result rows have been consumed.
            m_iErrorCode = cmd.Parameters("@iErrorCode").Value

            If Not m_iErrorCode.Equals(New SqlInt32(0)) Then
                Throw New Exception("Stored Procedure 'pr_Journaleintrag_SelectOne' reported the ErrorCode: " & m_iErrorCode.ToString)
            End If

            ' On an empty result no field changes and an empty table is returned without error.
            ' Otherwise only row 0 is copied; journaleintragnr is cast directly and so must be
            ' non-null, while the other columns map DBNull to the SqlTypes Null.
            If dtReturn.Rows.Count > 0 Then
                m_iJournaleintragnr = CType(dtReturn.Rows(0).Item("journaleintragnr"), Integer)
                If dtReturn.Rows(0).Item("journalnr") Is System.DBNull.Value Then
                    m_iJournalnr = SqlInt32.Null
                Else
                    m_iJournalnr = CType(dtReturn.Rows(0).Item("journalnr"), Integer)
                End If

                If dtReturn.Rows(0).Item("eintrag") Is System.DBNull.Value Then
                    m_sEintrag = SqlString.Null
                Else
                    m_sEintrag = CType(dtReturn.Rows(0).Item("eintrag"), String)
                End If

                If dtReturn.Rows(0).Item("datumzeit") Is System.DBNull.Value Then
                    m_daDatumzeit = SqlDateTime.Null
                Else
                    m_daDatumzeit = CType(dtReturn.Rows(0).Item("datumzeit"), DateTime)
                End If

            End If

            ' The table is returned as well, so callers can use either the loaded fields or the
            ' raw row.
            Return dtReturn

        Catch ex As Exception
            Throw New Exception("clsJournaleintrag::SelectOne::Error occured.", ex)
        Finally
            If m_bMainConnectionIsCreatedLocal = True Then
                m_scoMainConnection.Close()
            End If
            cmd.Dispose()
            daAdapter.Dispose()
        End Try
    End Function


	'*******************************************************************************
	'**** SelectAll method
	'*******************************************************************************
    Public Overrides Function SelectAll() As DataTable
        Dim cmd As New SqlClient.SqlCommand

        cmd.CommandText = "dbo.[pr_Journaleintrag_SelectAll]"
        cmd.CommandType = CommandType.StoredProcedure
        Dim dtReturn As New DataTable("Journaleintrag")
        Dim daAdapter As New SqlDataAdapter(cmd)
        cmd.Connection = m_scoMainConnection

        Try
            ' No filter is sent, the fields are neither read nor changed, and every row the
            ' procedure returns lands in the table.
            cmd.Parameters.Add(New SqlParameter("@iErrorCode", SqlDbType.Int, 4, ParameterDirection.Output, True, 10, 0, "", DataRowVersion.Proposed, m_iErrorCode))


            If m_bMainConnectionIsCreatedLocal = True Then
                m_scoMainConnection.Open()
            ElseIf m_cpMainConnectionProvider.bIsTransactionPending = True Then
                cmd.Transaction = m_cpMainConnectionProvider.stCurrentTransaction
            End If

            daAdapter.Fill(dtReturn)
            m_iErrorCode = cmd.Parameters("@iErrorCode").Value

            ' A non-zero or Null code throws even when rows were already read into the table.
            If Not m_iErrorCode.Equals(New SqlInt32(0)) Then
                Throw New Exception("Stored Procedure 'pr_Journaleintrag_SelectAll' reported the ErrorCode: " & m_iErrorCode.ToString)
            End If

            Return dtReturn

        Catch ex As Exception
            Throw New Exception("clsJournaleintrag::SelectAll::Error occured.", ex)
        Finally
            ' As in the other methods, only a locally created connection is closed; cmd and the
            ' adapter are disposed in every case.
            If m_bMainConnectionIsCreatedLocal = True Then
                m_scoMainConnection.Close()
            End If
            cmd.Dispose()
            daAdapter.Dispose()
        End Try
    End Function


#Region "Parameters"

    Public Property iJournaleintragnr() As SqlInt32
        Get
            Return m_iJournaleintragnr
        End Get
        Set(ByVal Value As SqlInt32)
            ' Null is refused so the key cannot be cleared through the property; assigning
            ' SqlInt32.Null throws ArgumentOutOfRangeException, although the field is still Null
            ' before the first assignment.
            If Value.IsNull Then
                Throw New ArgumentOutOfRangeException("iJournaleintragnr", "iJournaleintragnr can't be NULL")
            End If
            m_iJournaleintragnr = Value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the key, these setters accept Null, which Insert and Update then send as NULL.
    ''' </summary>
    Public Property iJournalnr() As SqlInt32
        Get
            Return m_iJournalnr
        End Get
        Set(ByVal Value As SqlInt32)
            m_iJournalnr = Value
        End Set
    End Property

    Public Property sEintrag() As SqlString
        Get
            Return m_sEintrag
        End Get
        Set(ByVal Value As SqlString)
            m_sEintrag = Value

        End Set
    End Property

    Public Property daDatumzeit() As SqlDateTime
        Get
            Return m_daDatumzeit
        End Get
        Set(ByVal Value As SqlDateTime)
            ' SqlDateTime has a narrower range than DateTime and a precision of about 3 ms,
            ' matching the DateTime parameter's scale of 3, so an out-of-range DateTime fails on
            ' conversion before it reaches this setter.
            m_daDatumzeit = Value
        End Set
    End Property


#End Region


End Class
End Namespace
