' Declaraciones de la API WinINet de Windows (wininet.dll) que usa FtpBraletro.
Module modWinInet
    ''' <summary>
    ''' Passing INTERNET_SERVICE_FTP as lService to InternetConnect opens an FTP session. Port 0
    ''' makes WinINet use the default port of that service.
    ''' </summary>
    Public Const INTERNET_SERVICE_FTP As Integer = 1
    Public Const INTERNET_INVALID_PORT_NUMBER As Short = 0

    ''' <summary>
    ''' The sequential ANSI layout matches the "A" aliases declared below. cFileName and
    ''' cAlternateFileName are therefore marshalled as single-byte text into fixed 260- and
    ''' 14-character buffers.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)>
    Public Structure WIN32_FIND_DATA
        Public dwFileAttributes As Integer
        Public ftCreationTime As ComTypes.FILETIME
        Public ftLastAccessTime As ComTypes.FILETIME
        Public ftLastWriteTime As ComTypes.FILETIME
        ''' <summary>
        ''' The file size comes in two 32-bit halves: size = nFileSizeHigh * 2^32 + nFileSizeLow
        ''' read as unsigned. For example, High 1 and Low 0 give 4294967296. A Low value of 2^31 or
        ''' more arrives negative in this signed field and must be masked before it is added.
        ''' </summary>
        Public nFileSizeHigh As Integer
        Public nFileSizeLow As Integer
        Public dwReserved0 As Integer
        Public dwReserved1 As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=260)> Public cFileName As String
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=14)> Public cAlternateFileName As String
    End Structure

    ''' <summary>
    ''' This returns the root handle, or 0 on failure. That handle becomes hInternetSession for
    ''' InternetConnect. InternetConnect's result is the hFtpSession that every Ftp* call takes.
    ''' Both handles are released with InternetCloseHandle.
    ''' </summary>
    Public Declare Function InternetOpen Lib "wininet.dll" Alias "InternetOpenA" (ByVal sAgent As String, ByVal lAccessType As Integer, <MarshalAs(UnmanagedType.LPStr)> ByVal sProxyName As String, <MarshalAs(UnmanagedType.LPStr)> ByVal sProxyBypass As String, ByVal lFlags As Integer) As Integer
    Public Declare Function InternetConnect Lib "wininet.dll" Alias "InternetConnectA" (ByVal hInternetSession As Integer, ByVal sServerName As String, ByVal nServerPort As Short, ByVal sUsername As String, ByVal sPassword As String, ByVal lService As Integer, ByVal lFlags As Integer, ByVal lContext As Integer) As Integer
    Public Declare Function InternetCloseHandle Lib "wininet.dll" (ByVal hInet As Integer) As Boolean
    Public Declare Function FtpGetFile Lib "wininet.dll" Alias "FtpGetFileA" (ByVal hFtpSession As Integer, ByVal lpszRemoteFile As String, ByVal lpszNewFile As String, ByVal fFailIfExists As Boolean, ByVal dwFlagsAndAttributes As Integer, ByVal dwFlags As Integer, ByVal dwContext As Integer) As Boolean
    Public Declare Function FtpPutFile Lib "wininet.dll" Alias "FtpPutFileA" (ByVal hFtpSession As Integer, ByVal lpszLocalFile As String, ByVal lpszRemoteFile As String, ByVal dwFlags As Integer, ByVal dwContext As Integer) As Boolean
    Public Declare Function FtpSetCurrentDirectory Lib "wininet.dll" Alias "FtpSetCurrentDirectoryA" (ByVal hFtpSession As Integer, ByVal lpszDirectory As String) As Boolean
    ''' <summary>
    ''' This returns a find handle, or 0 when nothing matches or the call fails.
    ''' InternetFindNextFile then walks that handle, refilling the same WIN32_FIND_DATA ByRef on
    ''' each step. The handle must be closed before another FtpFindFirstFile runs on the same
    ''' session.
    ''' </summary>
    Public Declare Function FtpFindFirstFile Lib "wininet.dll" Alias "FtpFindFirstFileA" (ByVal hFtpSession As Integer, ByVal lpszSearchFile As String, ByRef lpFindFileData As WIN32_FIND_DATA, ByVal dwFlags As Integer, ByVal dwContext As Integer) As Integer
    Public Declare Function InternetFindNextFile Lib "wininet.dll" Alias "InternetFindNextFileA" (ByVal hFind As Integer, ByRef lpvFindData As WIN32_FIND_DATA) As Boolean
    Public Declare Function FtpDeleteFile Lib "wininet.dll" Alias "FtpDeleteFileA" (ByVal hFtpSession As Integer, ByVal lpszFileName As String) As Boolean
    Public Declare Function FtpRenameFile Lib "wininet.dll" Alias "FtpRenameFileA" (ByVal hFtpSession As Integer, ByVal lpszExisting As String, ByVal lpszNew As String) As Boolean
    ''' <summary>
    ''' The raw import is private, so callers use the String wrapper below.
    ''' </summary>
    Private Declare Function InternetGetLastResponseInfoA Lib "wininet.dll" (ByRef lpdwError As Integer, ByVal lpszBuffer As StringBuilder, ByRef lpdwBufferLength As Integer) As Boolean

    ' Mono no devuelve el texto que la DLL escribe en un String: se pasa un StringBuilder.
    Public Function InternetGetLastResponseInfo(ByRef lpdwError As Integer, ByRef lpszBuffer As String, ByRef lpdwBufferLength As Integer) As Boolean
        Dim sb As StringBuilder = Nothing
        ' The buffer capacity is taken from the length of the string passed in: a caller that
        ' passes 256 spaces gets room for 256 characters. Passing Nothing sends a null buffer,
        ' which lets the call report only the needed length in lpdwBufferLength.
        If lpszBuffer IsNot Nothing Then sb = New StringBuilder(Len(lpszBuffer))
        InternetGetLastResponseInfo = InternetGetLastResponseInfoA(lpdwError, sb, lpdwBufferLength)
        ' The text is copied back only when a buffer was sent. lpdwError and lpdwBufferLength come
        ' back through ByRef.
        If sb IsNot Nothing Then lpszBuffer = sb.ToString()
    End Function
End Module
