' Types for deserializing a Sogou address reply: a status plus an array of results.
Imports System.Web
Imports Newtonsoft.Json
Namespace Sogou

Public Class SogouAddrResult
    Property status As String
    Property response As Data
End Class

''' <summary>
''' 搜狗获取地址返回
''' </summary>
''' <remarks></remarks>
Public Structure Data
    Property data As SogouStru()
End Structure

End Namespace
