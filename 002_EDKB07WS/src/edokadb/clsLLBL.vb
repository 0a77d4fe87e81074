Option Strict On
Option Explicit On 
Imports System
Imports System.Data
Imports System.Data.SqlClient
Namespace edokadb
''' <summary>
''' Single-table access contract: writes return a success flag, reads return a DataTable.
''' </summary>
Public Interface ICommonDBAccess

    Function Insert() As Boolean

    Function Update() As Boolean

    Function Delete() As Boolean

    Function SelectOne() As System.Data.DataTable

    Function SelectAll() As System.Data.DataTable

End Interface 'ICommonDBAccess

''' <summary>
''' Represents the result of a database query
''' </summary>
Public Enum LLBLError

    AllOk

End Enum 'LLBLError
End Namespace
