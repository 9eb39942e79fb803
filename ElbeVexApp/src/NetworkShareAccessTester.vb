' Checks that a UNC folder can be read with given credentials. It opens a temporary connection to
' the folder's share root through the Win32 WNetAddConnection2 call, confirms the folder exists
' and reads at most one entry, then cancels the connection in a Finally block. The share root
' comes from NetworkSourcePathDialog.ExtractShareRoot. Every failure surfaces as an exception and
' success returns nothing, so callers such as NetworkSourcePathDialog catch and report it.
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices

''' <summary>
''' Only shared members; the private constructor prevents instances.
''' </summary>
Friend NotInheritable Class NetworkShareAccessTester
    Private Sub New()
    End Sub

    Public Shared Sub TestReadAccess(ByVal path As String,
                                     ByVal username As String,
                                     ByVal password As String,
                                     ByVal domain As String)
        ' The connection targets only \\server\share, not the full path. For example,
        ' "\\nas\backup\daily" connects to "\\nas\backup".
        Dim shareRoot As String = NetworkSourcePathDialog.ExtractShareRoot(path)

        If String.IsNullOrWhiteSpace(shareRoot) Then
            Throw New InvalidOperationException("The network share root could not be determined.")
        End If

        ' No local name is set, so no drive letter is mapped; the remaining fields keep their zero
        ' or Nothing defaults.
        Dim networkResource As New NETRESOURCE() With {
            .dwType = RESOURCETYPE_DISK,
            .lpRemoteName = shareRoot
        }

        Dim didCreateTemporaryConnection As Boolean = False
        ' A bare name combined with a domain becomes DOMAIN\name; see BuildQualifiedUsername.
        Dim qualifiedUsername As String = BuildQualifiedUsername(username, domain)

        ' CONNECT_TEMPORARY keeps the connection from being remembered for later logons. The
        ' function returns a Win32 error code directly.
        Dim connectResult As Integer = WNetAddConnection2(networkResource,
                                                          password,
                                                          qualifiedUsername,
                                                          CONNECT_TEMPORARY)

        If connectResult = NO_ERROR Then
            didCreateTemporaryConnection = True
        ElseIf connectResult = ERROR_SESSION_CREDENTIAL_CONFLICT Then
            Throw New InvalidOperationException($"Windows already has an active session to '{shareRoot}' using different credentials. Disconnect that session or use the same account.")
        Else
            ' Win32Exception turns the numeric code into the system's message text for the error.
            Dim errorMessage As String = New Win32Exception(connectResult).Message
            Throw New InvalidOperationException($"Windows refused access to '{shareRoot}'. Win32Error={connectResult} ({errorMessage})")
        End If

        Try
            ' Directory.Exists also returns False when the folder exists but cannot be accessed,
            ' which is why the message covers both cases.
            If Not Directory.Exists(path) Then
                Throw New DirectoryNotFoundException($"The folder was not found or could not be listed: {path}")
            End If

            ' Take(1) forces a real listing while reading at most one entry; an empty folder still
            ' passes, and the result itself is not used.
            Dim contents As List(Of String) = Directory.EnumerateFileSystemEntries(path).
                                                        Take(1).
                                                        ToList()
        Finally
            If didCreateTemporaryConnection Then
                ' fForce True drops the connection even if files are open, and the return value is
                ' ignored, so a failed disconnect never replaces the test's own outcome or
                ' exception.
                WNetCancelConnection2(shareRoot, 0, True)
            End If
        End Try
    End Sub

    Private Shared Function BuildQualifiedUsername(ByVal username As String,
                                                   ByVal domain As String) As String
        Dim normalizedUsername As String = If(username, String.Empty).Trim()
        Dim normalizedDomain As String = If(domain, String.Empty).Trim()

        If String.IsNullOrWhiteSpace(normalizedUsername) Then
            Return String.Empty
        End If

        If normalizedUsername.Contains("\") OrElse normalizedUsername.Contains("@") Then
            Return normalizedUsername
        End If

        If String.IsNullOrWhiteSpace(normalizedDomain) Then
            Return normalizedUsername
        End If

        Return $"{normalizedDomain}\{normalizedUsername}"
    End Function

    ''' <summary>
    ''' Sequential Unicode layout with fields in this order, matching the Win32 NETRESOURCEW
    ''' structure that mpr.dll reads.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure NETRESOURCE
        Public dwScope As Integer
        Public dwType As Integer
        Public dwDisplayType As Integer
        Public dwUsage As Integer
        <MarshalAs(UnmanagedType.LPWStr)>
        Public lpLocalName As String
        <MarshalAs(UnmanagedType.LPWStr)>
        Public lpRemoteName As String
        <MarshalAs(UnmanagedType.LPWStr)>
        Public lpComment As String
        <MarshalAs(UnmanagedType.LPWStr)>
        Public lpProvider As String
    End Structure

    <DllImport("mpr.dll", EntryPoint:="WNetAddConnection2", CharSet:=CharSet.Unicode)>
    Private Shared Function WNetAddConnection2(ByRef lpNetResource As NETRESOURCE,
                                               ByVal lpPassword As String,
                                               ByVal lpUserName As String,
                                               ByVal dwFlags As Integer) As Integer
    End Function

    <DllImport("mpr.dll", EntryPoint:="WNetCancelConnection2", CharSet:=CharSet.Unicode)>
    Private Shared Function WNetCancelConnection2(ByVal lpName As String,
                                                  ByVal dwFlags As Integer,
                                                  <MarshalAs(UnmanagedType.Bool)> ByVal fForce As Boolean) As Integer
    End Function

    ''' <summary>
    ''' Win32 values: disk resource type, temporary-connection flag, success, and
    ''' credential-conflict error 1219.
    ''' </summary>
    Private Const RESOURCETYPE_DISK As Integer = 1
    Private Const CONNECT_TEMPORARY As Integer = 4
    Private Const NO_ERROR As Integer = 0
    Private Const ERROR_SESSION_CREDENTIAL_CONFLICT As Integer = 1219
End Class
