' Reads the current user's name and domain name from System.Environment and hands both back
' through the ByRef parameters. Alongside it, the module declares Win32 token and account-lookup
' entry points with their token-class and SID-type constants, but the public function fills its
' outputs from the .NET Environment properties.
Imports System.Runtime.InteropServices
Imports System.Security.Principal

'Module to get the user name and domain name in NT
Module modGetDomainNT
    ''' <summary>
    ''' RtlMoveMemory copies cbCopy raw bytes starting at lpvSource into lpvDest, so a byte buffer
    ''' can be reinterpreted as an Integer.
    ''' </summary>
    Private Declare Sub CopyMemory_FromBYTEtoINT32 Lib "kernel32" Alias "RtlMoveMemory" (ByRef lpvDest As Integer, ByRef lpvSource As Byte, ByVal cbCopy As Integer)

    ''' <summary>
    ''' Access right for opening a token for query; value 8 in the access-mask space, distinct from
    ''' TokenType below.
    ''' </summary>
    Private Const TOKEN_QUERY As Integer = 8
    ''' <summary>
    ''' Token information classes passed to GetTokenInformation to choose which record it fills in.
    ''' </summary>
    Private Const TokenDefaultDacl As Integer = 6
    Private Const TokenGroups As Integer = 2
    Private Const TokenImpersonationLevel As Integer = 9
    Private Const TokenOwner As Integer = 4
    Private Const TokenPrimaryGroup As Integer = 5
    Private Const TokenPrivileges As Integer = 3
    Private Const TokenSource As Integer = 7
    Private Const TokenStatistics As Integer = 10
    Private Const TokenType As Integer = 8
    ''' <summary>
    ''' Declared Short so it matches the ByRef Short class parameter of GetTokenInformation.
    ''' </summary>
    Private Const TokenUser As Short = 1

    ''' <summary>
    ''' SID_NAME_USE values that LookupAccountSid reports through peUse.
    ''' </summary>
    Private Const SidTypeUser As Integer = 1
    Private Const SidTypeGroup As Integer = 2
    Private Const SidTypeDomain As Integer = 3
    Private Const SidTypeAlias As Integer = 4
    Private Const SidTypeWellKnownGroup As Integer = 5
    Private Const SidTypeDeletedAccount As Integer = 6
    Private Const SidTypeInvalid As Integer = 7
    Private Const SidTypeUnknown As Integer = 8

    Private Declare Function GetCurrentThread Lib "kernel32" () As Integer
    Private Declare Function OpenThreadToken Lib "advapi32.dll" (ByVal ThreadHandle As Integer, ByVal DesiredAccess As Integer, ByVal OpenAsSelf As Integer, ByRef TokenHandle As Integer) As Integer
    Private Declare Function CloseHandle Lib "kernel32" (ByVal hObject As Integer) As Integer
    Private Declare Function GetCurrentProcess Lib "kernel32" () As Integer
    Private Declare Function OpenProcessToken Lib "advapi32.dll" (ByVal ProcessHandle As Integer, ByVal DesiredAccess As Integer, ByRef TokenHandle As Integer) As Integer
    Private Declare Function GetTokenInformation Lib "advapi32.dll" (ByVal TokenHandle As Integer, ByRef TokenInformationClass As Short, ByRef TokenInformation As Byte, ByVal TokenInformationLength As Integer, ByRef ReturnLength As Integer) As Integer
    ''' <summary>
    ''' The ANSI entry point LookupAccountSidA; cbName and cbReferencedDomainName are in/out buffer
    ''' sizes for the two String buffers.
    ''' </summary>
    Private Declare Function LookupAccountSid Lib "advapi32.dll" Alias "LookupAccountSidA" (ByVal lpSystemName As String, ByRef Sid As Integer, ByVal name As String, ByRef cbName As Integer, ByVal ReferencedDomainName As String, ByRef cbReferencedDomainName As Integer, ByRef peUse As Short) As Integer

    'if With ByVal in header files
    Private Declare Function GetTokenInformation_ByVal Lib "advapi32.dll" Alias "GetTokenInformation" (ByVal TokenHandle As Integer, ByVal TokenInformationClass As Short, ByVal TokenInformation As Byte, ByVal TokenInformationLength As Integer, ByRef ReturnLength As Integer) As Integer
    ''' <summary>
    ''' Sid is passed ByVal here, so the Integer itself is sent as the pointer value instead of its
    ''' address.
    ''' </summary>
    Private Declare Function LookupAccountSid_ByVal Lib "advapi32.dll" Alias "LookupAccountSidA" (ByVal lpSystemName As String, ByVal Sid As Integer, ByVal name As String, ByRef cbName As Integer, ByVal ReferencedDomainName As String, ByRef cbReferencedDomainName As Integer, ByRef peUse As Short) As Integer

    'return the User name and domain in NT from the current thread
    Public Function Network_GetUserAndDomain(ByRef retUserName As String, ByRef retDomainName As String) As Boolean
        ' Name of the account the current thread runs under.
        retUserName = System.Environment.UserName.ToString
        ' Domain of that account; on a machine outside a domain this is the computer name.
        retDomainName = System.Environment.UserDomainName.ToString
        ' fall over in WinXP, so do it the .NET way
        Exit Function

    End Function
End Module
