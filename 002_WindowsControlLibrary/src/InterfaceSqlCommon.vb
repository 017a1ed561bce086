Imports System.Data.SqlClient

''' <summary>
''' Generic data-access contract for rows mapped to T. Each operation comes in a variant that takes
''' a connection string and one that takes an existing SqlConnection. GetClassByFlag and
''' GetListByFlag also accept the flag as either Integer or String. Delete, DeleteByFlag, Insert and
''' Update return an Integer. GetClassByFlag returns a single T and GetListByFlag returns a List(Of
''' T).
''' </summary>
Public Interface InterfaceSqlCommon(Of T)
    Function Delete(ByVal dbStr As String, ByVal obj As T) As Integer
    Function Delete(ByVal sqlConn As SqlConnection, ByVal obj As T) As Integer
    Function DeleteByFlag(ByVal dbStr As String, ByVal flag As Integer) As Integer
    Function DeleteByFlag(ByVal sqlConn As SqlConnection, ByVal flag As Integer) As Integer
    Function GetClassByFlag(ByVal dbStr As String, ByVal flag As Integer) As T
    Function GetClassByFlag(ByVal dbStr As String, ByVal flag As String) As T
    Function GetClassByFlag(ByVal sqlConn As SqlConnection, ByVal flag As Integer) As T
    Function GetClassByFlag(ByVal sqlConn As SqlConnection, ByVal flag As String) As T
    Function GetListByFlag(ByVal dbStr As String, ByVal flag As Integer) As List(Of T)
    Function GetListByFlag(ByVal dbStr As String, ByVal flag As String) As List(Of T)
    Function GetListByFlag(ByVal sqlConn As SqlConnection, ByVal flag As Integer) As List(Of T)
    Function GetListByFlag(ByVal sqlConn As SqlConnection, ByVal flag As String) As List(Of T)
    Function Insert(ByVal dbStr As String, ByVal obj As T) As Integer
    Function Insert(ByVal sqlConn As SqlConnection, ByVal obj As T) As Integer
    Function Update(ByVal dbStr As String, ByVal obj As T) As Integer
    Function Update(ByVal sqlConn As SqlConnection, ByVal obj As T) As Integer
End Interface
