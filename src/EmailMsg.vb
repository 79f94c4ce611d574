' Holds the details of one email message as public fields, covering request, server and client
' context plus error text; all string fields start empty rather than Nothing.
Imports System.Data.Common
Imports System.Security.Cryptography
Imports OnlineAsset.Libraries.Database
Imports OnlineAsset.Libraries.EncryptCharacter

Public Class EmailMsg
    Public timestamp As String = ""
    Public server_info As String = ""
    Public user_agent As String = ""
    Public source_version As String = ""
    Public remote_host As String = ""
    Public remote_addr As String = ""
    Public local_addr As String = ""
    Public http_client_ip As String = ""
    Public msg As String = ""
    Public detail As String = ""
    Public client_os_detail As String = ""
    Public client_app_version As String = ""
    Public device_name As String = ""
    ''' <summary>
    ''' Starts as an empty list, never Nothing, so callers can add entries straight away.
    ''' </summary>
    Public error_details As New List(Of String)() 'The detail of an error
    Public error_desc As String = ""
    ''' <summary>
    ''' Defaults to error, which is the only member of enumMsgStatus.
    ''' </summary>
    Public msg_status As enumMsgStatus = enumMsgStatus.error
    Public ex_msg As String = ""

    Public url As String = ""
    Public ab_uri As String = ""
    Public scheme As String = ""
    ''' <summary>
    ''' Kept as a String rather than a Boolean, so it stays empty until something is assigned.
    ''' </summary>
    Public is_secure_connection As String = ""
    Public server_protocol As String = ""

End Class

''' <summary>
''' Its single member, error, has the underlying value 0.
''' </summary>
Public Enum enumMsgStatus
    [error]
End Enum
