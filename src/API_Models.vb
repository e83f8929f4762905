' Defines the JSON shapes for the subscription API: a credential check request, and a policy of
' limits and allowed backup targets.
Imports System.Text.Json.Serialization

Public Class ApiCheckSubscriptionRequest
    <JsonPropertyName("username")>
    Public Property Username As String = ""
    <JsonPropertyName("password")>
    Public Property Password As String = ""
    ''' <summary>
    ''' Serialized under the upper-case key HWID, unlike the lower-case keys above.
    ''' </summary>
    <JsonPropertyName("HWID")>
    Public Property HWID As String = ""

End Class

''' <summary>
''' Has no JsonPropertyName attributes, so its JSON keys are the property names as written.
''' </summary>
Public Class ApiPolicy
    Public Property MaxDatabasesAllowed As Integer
    Public Property AllowAutoBackup As Boolean
    Public Property AllowGoogleDrive As Boolean
    Public Property AllowProgramFtp As Boolean
    Public Property AllowUserFtp As Boolean
    Public Property AllowLocalFolder As Boolean
    Public Property AllowFolderBackup As Boolean = False
    Public Property MaxRetention As Integer
End Class
