' Maps one row of dbo.Journal onto member fields and moves it to and from SQL Server through the
' pr_Journal_Insert, _Update, _Delete, _SelectOne and _SelectAll stored procedures. A caller sets
' the properties and then calls a method. Each method builds a SqlCommand whose parameters come
' from the member fields, runs it on the inherited connection and reads back the @iErrorCode
' output parameter. A zero error code means success; any other value, NULL included, becomes an
' exception that the Catch wraps with the class and method name. The connection is opened and
' closed here only when this object created it. Otherwise the command joins the provider's pending
' transaction, if there is one.
Option Strict On
Option Explicit On 

Imports System
Imports System.Data
Imports System.Data.SqlClient


Namespace edokadb

    ''' <summary>
    ''' Works with the inherited connection fields, the connection provider and m_iErrorCode. Insert
    ''' and SelectOne write the key back into m_iJournalnr, so a later Update or Delete on the same
    ''' object reaches the same row.
    ''' </summary>
    Public Class clsJournal
        Inherits clsDBInteractionBase

#Region "Private member variables"
        ''' <summary>
        ''' The fields use SqlTypes, so a column can hold NULL. Each is passed straight as a
        ''' parameter value, and a field left Null is sent to the procedure as a database NULL.
        ''' </summary>
        Private m_bFehlerhaft As SqlTypes.SqlBoolean
        Private m_daEnde As SqlTypes.SqlDateTime
        Private m_daStart As SqlTypes.SqlDateTime
        ''' <summary>
        ''' This is the row key. Update, Delete and SelectOne pass it as their only identifying
        ''' input, so it must be set before those calls.
        ''' </summary>
        Private m_iJournalnr As SqlTypes.SqlInt32
        Private m_iApplikationnr As SqlTypes.SqlInt32
        Private m_sFehlerbeschreibung As SqlTypes.SqlString

#End Region
        'Method to insert a record into table dbo.Journal

        Public Overrides Function Insert() As Boolean

            ' Every method makes a fresh command and disposes it in its Finally, so no command or
            ' parameter set is shared between calls.
            Dim cmdToExecute As SqlCommand = New SqlCommand()
            cmdToExecute.CommandText = "dbo.[pr_Journal_Insert]"
            cmdToExecute.CommandType = CommandType.StoredProcedure

            cmdToExecute.Connection = m_scoMainConnection


            Try

                ' The positional arguments are type, size, direction, nullable, precision, scale,
                ' source column, row version and value. Only the type, size, direction and value
                ' matter for a direct call.
                cmdToExecute.Parameters.Add(New SqlParameter("@iapplikationnr", SqlDbType.Int, 4, _
                        ParameterDirection.Input, True, 10, 0, _
                        "", DataRowVersion.Proposed, m_iApplikationnr))

                cmdToExecute.Parameters.Add(New SqlParameter("@dastart", SqlDbType.DateTime, 8, _
                        ParameterDirection.Input, True, 23, 3, _
                        "", DataRowVersion.Proposed, m_daStart))

                cmdToExecute.Parameters.Add(New SqlParameter("@daende", SqlDbType.DateTime, 8, _
                        ParameterDirection.Input, True, 23, 3, _
                        "", DataRowVersion.Proposed, m_daEnde))

                cmdToExecute.Parameters.Add(New SqlParameter("@bfehlerhaft", SqlDbType.Bit, 1, _
                        ParameterDirection.Input, True, 1, 0, _
                        "", DataRowVersion.Proposed, m_bFehlerhaft))

                ' The size caps the text sent at 1024 characters, so a longer description is cut
                ' before it reaches the procedure.
                cmdToExecute.Parameters.Add(New SqlParameter("@sfehlerbeschreibung", SqlDbType.VarChar, 1024, _
                        ParameterDirection.Input, True, 0, 0, _
                        "", DataRowVersion.Proposed, m_sFehlerbeschreibung))

                ' The key is an output here. The current value of m_iJournalnr goes in only as a
                ' placeholder, and the procedure's value replaces it once the command has run.
                cmdToExecute.Parameters.Add(New SqlParameter("@ijournalnr", SqlDbType.Int, 4, _
                        ParameterDirection.Output, True, 10, 0, _
                        "", DataRowVersion.Proposed, m_iJournalnr))

                ' Every method declares this output. Its value is read after execution and decides
                ' between success and an exception.
                cmdToExecute.Parameters.Add(New SqlParameter("@iErrorCode", SqlDbType.Int, 4, _
                        ParameterDirection.Output, True, 10, 0, _
                            "", DataRowVersion.Proposed, m_iErrorCode))


                'only open connection if this class created it
                If Me.m_bMainConnectionIsCreatedLocal Then
                    ' When the connection belongs to this object it is opened here and closed
                    ' again in Finally. When it comes from a provider, it is assumed to be open
                    ' already and is left open.
                    m_scoMainConnection.Open()
                Else
                    'if the connection is not a local one ask if there 
                    'is an open transaction and attach the command to it
                    If Me.m_cpMainConnectionProvider.bIsTransactionPending Then
                        ' The command must use the provider's open transaction. Otherwise it would
                        ' run outside that transaction, and SqlClient rejects a command without
                        ' the pending transaction on a connection that has one.
                        cmdToExecute.Transaction = Me.m_cpMainConnectionProvider.stCurrentTransaction
                    End If
                End If

                ' The procedure returns no rows. All results come back through the output
                ' parameters read below.
                cmdToExecute.ExecuteNonQuery()


                ' The new key is stored so that the object now stands for the inserted row. An
                ' Update or Delete called next will then reach that row.
                Me.m_iJournalnr = CType(cmdToExecute.Parameters("@ijournalnr").Value, SqlTypes.SqlInt32)

                Me.m_iErrorCode = CType(cmdToExecute.Parameters("@iErrorCode").Value, SqlTypes.SqlInt32)

                ' SqlInt32.Equals gives False when one side is Null, so a NULL error code fails
                ' here just like a non-zero one. For example, a code of 3 throws "...reported the
                ' ErrorCode: 3".
                If Not m_iErrorCode.Equals(New SqlTypes.SqlInt32(0)) Then
                    Throw New Exception("Stored Procedure 'pr_Journal_Insert' reported the ErrorCode: " & m_iErrorCode.ToString())
                Else
                    Return True
                End If


            Catch ex As Exception
                ' Insert writes this log entry before wrapping the exception. Update, Delete and
                ' the two selects only wrap. The exception raised just above, for a non-zero code,
                ' also passes through here, so it is logged and becomes the inner exception.
                Globals.m_log.Log("clsJournal:Insert:" & ex.Message & ex.StackTrace, Common.Common.JournalEntryType.Fehler)
                Throw New Exception("clsJournal::Insert::Error occured.", ex)
            Finally
                'important: close the connection
                If Me.m_bMainConnectionIsCreatedLocal Then
                    ' The Finally also runs after the Return True inside Try, so a connection
                    ' opened here is closed on success and on failure alike.
                    m_scoMainConnection.Close()
                End If
                cmdToExecute.Dispose()

            End Try


        End Function

        'Method to update a record in the dbo.Journal table  

        Public Overrides Function Update() As Boolean


            Dim cmdToExecute As SqlCommand = New SqlCommand()
            cmdToExecute.CommandText = "dbo.[pr_Journal_Update]"
            cmdToExecute.CommandType = CommandType.StoredProcedure

            cmdToExecute.Connection = m_scoMainConnection


            Try

                ' The key is declared non-nullable and goes in first. The remaining fields follow
                ' in the same order as in Insert, minus the key output.
                cmdToExecute.Parameters.Add(New SqlParameter("@ijournalnr", SqlDbType.Int, 4, _
                        ParameterDirection.Input, False, 10, 0, _
                        "", DataRowVersion.Proposed, m_iJournalnr))

                cmdToExecute.Parameters.Add(New SqlParameter("@iapplikationnr", SqlDbType.Int, 4, _
                        ParameterDirection.Input, True, 10, 0, _
                        "", DataRowVersion.Proposed, m_iApplikationnr))

                cmdToExecute.Parameters.Add(New SqlParameter("@dastart", SqlDbType.DateTime, 8, _
                        ParameterDirection.Input, True, 23, 3, _
                        "", DataRowVersion.Proposed, m_daStart))

                cmdToExecute.Parameters.Add(New SqlParameter("@daende", SqlDbType.DateTime, 8, _
                        ParameterDirection.Input, True, 23, 3, _
                        "", DataRowVersion.Proposed, m_daEnde))

                cmdToExecute.Parameters.Add(New SqlParameter("@bfehlerhaft", SqlDbType.Bit, 1, _
                        ParameterDirection.Input, True, 1, 0, _
                        "", DataRowVersion.Proposed, m_bFehlerhaft))

                ' Update sends every field as it stands, including Null ones, so a field never
                ' loaded or set goes to the procedure as NULL.
                cmdToExecute.Parameters.Add(New SqlParameter("@sfehlerbeschreibung", SqlDbType.VarChar, 1024, _
                        ParameterDirection.Input, True, 0, 0, _
                        "", DataRowVersion.Proposed, m_sFehlerbeschreibung))

                cmdToExecute.Parameters.Add(New SqlParameter("@iErrorCode", SqlDbType.Int, 4, _
                        ParameterDirection.Output, True, 10, 0, _
                            "", DataRowVersion.Proposed, m_iErrorCode))


                'only open connection if this class created it
                If Me.m_bMainConnectionIsCreatedLocal Then
                    m_scoMainConnection.Open()
                Else
                    'if the connection is not a local one ask if there 
                    'is an open transaction and attach the command to it
                    If Me.m_cpMainConnectionProvider.bIsTransactionPending Then
                        cmdToExecute.Transaction = Me.m_cpMainConnectionProvider.stCurrentTransaction
                    End If
                End If

                cmdToExecute.ExecuteNonQuery()


                ' No key comes back from Update, so m_iJournalnr keeps the value the caller
                ' supplied.
                Me.m_iErrorCode = CType(cmdToExecute.Parameters("@iErrorCode").Value, SqlTypes.SqlInt32)

                If Not m_iErrorCode.Equals(New SqlTypes.SqlInt32(0)) Then
                    Throw New Exception("Stored Procedure 'pr_Journal_Update' reported the ErrorCode: " & m_iErrorCode.ToString())
                Else
                    Return True
                End If


            Catch ex As Exception
                Throw New Exception("clsJournal::Update::Error occured.", ex)

            Finally
                'important: close the connection
                If Me.m_bMainConnectionIsCreatedLocal Then
                    m_scoMainConnection.Close()
                End If
                cmdToExecute.Dispose()

            End Try


        End Function

        'Method to delete a record from the dbo.Journal table  

        Public Overrides Function Delete() As Boolean

            Dim cmdToExecute As SqlCommand = New SqlCommand()
            cmdToExecute.CommandText = "dbo.[pr_Journal_Delete]"
            cmdToExecute.CommandType = CommandType.StoredProcedure

            cmdToExecute.Connection = m_scoMainConnection

            Try

                ' Delete needs only the key. The other members stay unchanged on the object after
                ' the row is removed.
                cmdToExecute.Parameters.Add(New SqlParameter("@ijournalnr", SqlDbType.Int, 4, _
                                    ParameterDirection.Input, False, 10, 0, _
                                    "", DataRowVersion.Proposed, m_iJournalnr))
                cmdToExecute.Parameters.Add(New SqlParameter("@iErrorCode", SqlDbType.Int, 4, _
                        ParameterDirection.Output, True, 10, 0, _
                            "", DataRowVersion.Proposed, m_iErrorCode))

                'only open connection if this class created it
                If Me.m_bMainConnectionIsCreatedLocal Then
                    m_scoMainConnection.Open()
                Else
                    'if the connection is not a local one ask if there 
                    'is an open transaction and attach the command to it
                    If Me.m_cpMainConnectionProvider.bIsTransactionPending Then
                        cmdToExecute.Transaction = Me.m_cpMainConnectionProvider.stCurrentTransaction
                    End If
                End If

                cmdToExecute.ExecuteNonQuery()


                Me.m_iErrorCode = CType(cmdToExecute.Parameters("@iErrorCode").Value, SqlTypes.SqlInt32)

                If Not m_iErrorCode.Equals(New SqlTypes.SqlInt32(0)) Then
                    Throw New Exception("Stored Procedure 'pr_Journal_Delete' reported the ErrorCode: " & m_iErrorCode.ToString())
                Else
                    Return True
                End If


            Catch ex As Exception
                Throw New Exception("clsJournal::Delete::Error occured.", ex)

            Finally
                'important: close the connection
                If Me.m_bMainConnectionIsCreatedLocal Then
                    m_scoMainConnection.Close()
                End If
                cmdToExecute.Dispose()

            End Try


        End Function

        Public Overrides Function SelectOne() As DataTable


            Dim cmdToExecute As SqlCommand = New SqlCommand()
            cmdToExecute.CommandText = "dbo.[pr_Journal_SelectOne]"
            cmdToExecute.CommandType = CommandType.StoredProcedure

            ' The table is named "Journal" and is filled by the adapter. The same instance is
            ' returned to the caller, and its first row also feeds the member fields.
            Dim oReturnTable As DataTable = New DataTable("Journal")
            Dim oReturnAdapter As SqlDataAdapter = New SqlDataAdapter(cmdToExecute)

            cmdToExecute.Connection = m_scoMainConnection

            Try

                ' The key selects the row. If no row matches, an empty table comes back and the
                ' members are left untouched.
                cmdToExecute.Parameters.Add(New SqlParameter("@ijournalnr", SqlDbType.Int, 4, _
                        ParameterDirection.Input, False, 10, 0, _
                        "", DataRowVersion.Proposed, m_iJournalnr))
                cmdToExecute.Parameters.Add(New SqlParameter("@iErrorCode", SqlDbType.Int, 4, _
                        ParameterDirection.Output, True, 10, 0, _
                            "", DataRowVersion.Proposed, m_iErrorCode))
                'only open connection if this class created it
                If Me.m_bMainConnectionIsCreatedLocal Then
                    m_scoMainConnection.Open()
                Else
                    'if the connection is not a local one ask if there 
                    'is an open transaction and attach the command to it
                    If Me.m_cpMainConnectionProvider.bIsTransactionPending Then
                        cmdToExecute.Transaction = Me.m_cpMainConnectionProvider.stCurrentTransaction
                    End If
                End If

                ' Fill runs the command through the adapter, so the rows land in oReturnTable
                ' instead of a reader held by the caller.
                oReturnAdapter.Fill(oReturnTable)


                ' The error code is read only after Fill has consumed the result set, because that
                ' is when SqlClient makes output values available.
                Me.m_iErrorCode = CType(cmdToExecute.Parameters("@iErrorCode").Value, SqlTypes.SqlInt32)

                'process output parameters

                If Not m_iErrorCode.Equals(New SqlTypes.SqlInt32(0)) Then
                    Throw New Exception("Stored Procedure 'pr_Journal_SelectOne' reported the ErrorCode: " & m_iErrorCode.ToString())
                Else
                    ' Only the first row is loaded into the members. journalnr is cast without a
                    ' DBNull check, so this code depends on the key column never being NULL.
                    If oReturnTable.Rows.Count > 0 Then

                        'load member variables with values

                        Me.m_iJournalnr = CType(oReturnTable.Rows(0).Item("journalnr"), Integer)

                        ' Each nullable column is mapped the same way: DBNull becomes the matching
                        ' SqlTypes Null, and any other value is cast to its CLR type and widened
                        ' implicitly. This keeps NULL distinct from 0, False or an empty string.
                        If oReturnTable.Rows(0).Item("applikationnr") Is System.DBNull.Value Then
                            Me.m_iApplikationnr = System.Data.SqlTypes.SqlInt32.Null
                        Else
                            Me.m_iApplikationnr = CType(oReturnTable.Rows(0).Item("applikationnr"), Integer)
                        End If

                        If oReturnTable.Rows(0).Item("start") Is System.DBNull.Value Then
                            Me.m_daStart = System.Data.SqlTypes.SqlDateTime.Null
                        Else
                            Me.m_daStart = CType(oReturnTable.Rows(0).Item("start"), Date)
                        End If

                        If oReturnTable.Rows(0).Item("ende") Is System.DBNull.Value Then
                            Me.m_daEnde = System.Data.SqlTypes.SqlDateTime.Null
                        Else
                            Me.m_daEnde = CType(oReturnTable.Rows(0).Item("ende"), Date)
                        End If

                        If oReturnTable.Rows(0).Item("fehlerhaft") Is System.DBNull.Value Then
                            Me.m_bFehlerhaft = System.Data.SqlTypes.SqlBoolean.Null
                        Else
                            Me.m_bFehlerhaft = CType(oReturnTable.Rows(0).Item("fehlerhaft"), Boolean)
                        End If

                        If oReturnTable.Rows(0).Item("fehlerbeschreibung") Is System.DBNull.Value Then
                            Me.m_sFehlerbeschreibung = System.Data.SqlTypes.SqlString.Null
                        Else
                            Me.m_sFehlerbeschreibung = CType(oReturnTable.Rows(0).Item("fehlerbeschreibung"), String)
                        End If
                    End If


                    ' On success the filled table is returned whether it holds a row or not.
                    ' Callers must check Rows.Count to tell "not found" from a loaded row.
                    Return oReturnTable
                End If


            Catch ex As Exception
                Throw New Exception("clsJournal::SelectOne::Error occured.", ex)

            Finally
                'important: close the connection
                If Me.m_bMainConnectionIsCreatedLocal Then
                    m_scoMainConnection.Close()
                End If
                cmdToExecute.Dispose()
                oReturnAdapter.Dispose()
            End Try

        End Function

        ''' <summary>
        ''' SelectAll sends only the error code parameter and returns every row the procedure
        ''' yields. It reads nothing into the member fields, so the object's state is unchanged
        ''' apart from m_iErrorCode.
        ''' </summary>
        Public Overrides Function SelectAll() As DataTable


            Dim cmdToExecute As SqlCommand = New SqlCommand()
            cmdToExecute.CommandText = "dbo.[pr_Journal_SelectAll]"
            cmdToExecute.CommandType = CommandType.StoredProcedure

            Dim oReturnTable As DataTable = New DataTable("Journal")
            Dim oReturnAdapter As SqlDataAdapter = New SqlDataAdapter(cmdToExecute)

            cmdToExecute.Connection = m_scoMainConnection

            Try

                cmdToExecute.Parameters.Add(New SqlParameter("@iErrorCode", SqlDbType.Int, 4, _
                        ParameterDirection.Output, True, 10, 0, _
                            "", DataRowVersion.Proposed, m_iErrorCode))
                'only open connection if this class created it
                If Me.m_bMainConnectionIsCreatedLocal Then
                    m_scoMainConnection.Open()
                Else
                    'if the connection is not a local one ask if there 
                    'is an open transaction and attach the command to it
                    If Me.m_cpMainConnectionProvider.bIsTransactionPending Then
                        cmdToExecute.Transaction = Me.m_cpMainConnectionProvider.stCurrentTransaction
                    End If
                End If

                ' As in SelectOne, the connection is already open, and the command already has its
                ' transaction attached, before Fill runs.
                oReturnAdapter.Fill(oReturnTable)


                Me.m_iErrorCode = CType(cmdToExecute.Parameters("@iErrorCode").Value, SqlTypes.SqlInt32)

                'process output parameters

                If Not m_iErrorCode.Equals(New SqlTypes.SqlInt32(0)) Then
                    Throw New Exception("Stored Procedure 'pr_Journal_SelectAll' reported the ErrorCode: " & m_iErrorCode.ToString())
                Else
                    ' The returned table is created by this call and belongs to the caller. Only
                    ' the command and the adapter are disposed in Finally.
                    Return oReturnTable
                End If


            Catch ex As Exception
                Throw New Exception("clsJournal::SelectAll::Error occured.", ex)

            Finally
                'important: close the connection
                If Me.m_bMainConnectionIsCreatedLocal Then
                    m_scoMainConnection.Close()
                End If
                cmdToExecute.Dispose()
                oReturnAdapter.Dispose()
            End Try

        End Function

#Region "Properties"
        Public Property iJournalnr() As SqlTypes.SqlInt32
            Get

                Return Me.m_iJournalnr
            End Get
            Set(ByVal Value As SqlTypes.SqlInt32)

                ' Only this setter rejects Null, because the key parameters are declared
                ' non-nullable. Insert and SelectOne assign the field directly and skip this
                ' check.
                If (Value.IsNull) Then
                    Throw New ArgumentOutOfRangeException("iJournalnr", "iJournalnr can't be NULL")
                Else
                    Me.m_iJournalnr = Value
                End If

            End Set
        End Property

        ''' <summary>
        ''' This setter and the ones below accept Null without checks. A Null value reaches the
        ''' procedures as a database NULL on the next Insert or Update.
        ''' </summary>
        Public Property iApplikationnr() As SqlTypes.SqlInt32
            Get

                Return Me.m_iApplikationnr
            End Get
            Set(ByVal Value As SqlTypes.SqlInt32)

                Me.m_iApplikationnr = Value

            End Set
        End Property

        Public Property daStart() As SqlTypes.SqlDateTime
            Get

                Return Me.m_daStart
            End Get
            Set(ByVal Value As SqlTypes.SqlDateTime)

                Me.m_daStart = Value

            End Set
        End Property

        Public Property daEnde() As SqlTypes.SqlDateTime
            Get

                Return Me.m_daEnde
            End Get
            Set(ByVal Value As SqlTypes.SqlDateTime)

                Me.m_daEnde = Value

            End Set
        End Property

        Public Property bFehlerhaft() As SqlTypes.SqlBoolean
            Get

                Return Me.m_bFehlerhaft
            End Get
            Set(ByVal Value As SqlTypes.SqlBoolean)

                Me.m_bFehlerhaft = Value

            End Set
        End Property
        ''' <summary>
        ''' No length check happens here. Text longer than 1024 characters is cut only when Insert
        ''' or Update passes it as a parameter.
        ''' </summary>
        Public Property sFehlerbeschreibung() As SqlTypes.SqlString
            Get

                Return Me.m_sFehlerbeschreibung
            End Get
            Set(ByVal Value As SqlTypes.SqlString)

                Me.m_sFehlerbeschreibung = Value

            End Set
        End Property

#End Region

    End Class
End Namespace
