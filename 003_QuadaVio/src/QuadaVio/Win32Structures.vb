' Declares Win32 interop structures and enums. Sequential layout makes the marshaler pass their
' fields in declared order, matching the native SECURITY_ATTRIBUTES, STARTUPINFO and
' PROCESS_INFORMATION definitions.
Imports System.Runtime.InteropServices

Namespace QuadaVio
#Region "Structures"
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure SECURITY_ATTRIBUTES
        Public nLength As UInteger
        Public lpSecurityDescriptor As IntPtr
        Public bInheritHandle As Boolean
    End Structure

    ''' <summary>
    ''' By Win32 rules, cb (like nLength in SECURITY_ATTRIBUTES) must hold the structure's marshaled
    ''' size before it is passed to a native call.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> _
    Public Structure STARTUPINFO
        Public cb As UInteger
        Public lpReserved As String
        Public lpDesktop As String
        Public lpTitle As String
        Public dwX As UInteger
        Public dwY As UInteger
        Public dwXSize As UInteger
        Public dwYSize As UInteger
        Public dwXCountChars As UInteger
        Public dwYCountChars As UInteger
        Public dwFillAttribute As UInteger
        Public dwFlags As UInteger
        Public wShowWindow As Short
        Public cbReserved2 As Short
        Public lpReserved2 As IntPtr
        Public hStdInput As IntPtr
        Public hStdOutput As IntPtr
        Public hStdError As IntPtr
    End Structure

    <StructLayout(LayoutKind.Sequential)> _
    Public Structure PROCESS_INFORMATION
        Public hProcess As IntPtr
        Public hThread As IntPtr
        Public dwProcessId As UInteger
        Public dwThreadId As UInteger
    End Structure

    Friend Enum SECURITY_IMPERSONATION_LEVEL
        SecurityAnonymous
        SecurityIdentification
        SecurityImpersonation
        SecurityDelegation
    End Enum

    Friend Enum TOKEN_TYPE
        ''' <summary>
        ''' Starts at 1 to match the native TOKEN_TYPE values, so TokenImpersonation is 2;
        ''' SECURITY_IMPERSONATION_LEVEL starts at 0.
        ''' </summary>
        TokenPrimary = 1
        TokenImpersonation
    End Enum
#End Region
End Namespace
