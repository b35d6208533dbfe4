Imports System.Runtime.InteropServices

''' <summary>
''' The instrument's local user accounts of the Windows CE NTLM provider (ntlmssp.dll), which the
''' FTP server lets in: classusers keeps one for each user with the DATA right.
''' </summary>
Partial Public Module colourandconnect

    ' The provider takes UTF-16 strings (LPWSTR); a Declare's plain ByVal String would be passed
    ' as a VB string buffer instead, so the parameters say so.
    Private Declare Unicode Function ntlmssp_setuserinfo Lib "ntlmssp.dll" Alias "NTLMSetUserInfo" (<MarshalAs(UnmanagedType.LPWStr)> ByVal username As String, <MarshalAs(UnmanagedType.LPWStr)> ByVal password As String) As Boolean
    Private Declare Unicode Function ntlmssp_deleteuser Lib "ntlmssp.dll" Alias "NTLMDeleteUser" (<MarshalAs(UnmanagedType.LPWStr)> ByVal username As String) As Boolean

    ''' <summary>
    ''' Adds the account username with password, or gives an existing one that password. False
    ''' when the provider refuses it or is not there.
    ''' </summary>
    Public Function NTLMSetUserInfo(ByVal username As String, ByVal password As String) As Boolean
        If password Is Nothing Then password = ""
        Try
            Return ntlmssp_setuserinfo(username, password)
        Catch ex As DllNotFoundException
            Return False
        Catch ex As EntryPointNotFoundException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes the account username. False when there is no such account or no provider.
    ''' </summary>
    Public Function NTLMDeleteUser(ByVal username As String) As Boolean
        Try
            Return ntlmssp_deleteuser(username)
        Catch ex As DllNotFoundException
            Return False
        Catch ex As EntryPointNotFoundException
            Return False
        End Try
    End Function

End Module
