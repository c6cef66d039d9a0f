Option Explicit On
Imports System.IO
Imports System.Net
Imports Instalacion_Winsofys11.modWinInet

''' <summary>
''' Wraps a single shared WinInet FTP session. Call Abre_Internet first to set hOpen, then
''' ConectaFtp to set hConnection and bActiveSession; every transfer, listing, delete and rename
''' then works through that one connection and its current remote directory.
''' </summary>
Module FtpBraletro
    ''' <summary>
    ''' True only between a successful InternetConnect in ConectaFtp and the next Desconecta;
    ''' transfers refuse to run while it is False.
    ''' </summary>
    Private bActiveSession As Boolean
    ''' <summary>
    ''' Handle from InternetOpen. Desconecta leaves it open, so a later ConectaFtp can reconnect
    ''' without calling Abre_Internet again.
    ''' </summary>
    Private hOpen As Integer
    Private hConnection As Integer
    Private dwType As Integer
    ''' <summary>
    ''' Replaced with new collections on each successful ftp_dir call; ftp_dir returns the name bag
    ''' itself, not a copy.
    ''' </summary>
    Private EnumItemNameBag As New Collection
    Private EnumItemAttributeBag As New Collection


    Public Function Abre_Internet() As Boolean
        Dim sAgent As String
        Dim dwAccessType As Integer

        sAgent = "vb wininet"
        ' Access type 1 is WinInet's direct (no proxy) open type.
        dwAccessType = 1
        hOpen = modWinInet.InternetOpen(sAgent, dwAccessType, vbNullString, vbNullString, 0)
        If hOpen = 0 Then
            ' LastDllError must be read right after the API call, before any other call can
            ' overwrite it.
            Dim lError = Err.LastDllError
            ErrorOut(lError, "InternetOpen", "No tiene acceso a internet")
            Return False
        Else
            Return True
        End If

    End Function
    Public Sub ConectaFtp(ByRef servidor As String, ByRef usuario As String, ByRef password As String, ByRef Conexion_Abierta As Boolean, Mensaje As Boolean)
        Conexion_Abierta = False
        ' The else branch is reached when a session is already active or no internet handle
        ' exists, and it reports the connection as open in both cases.
        If bActiveSession = False And hOpen <> 0 Then
            If servidor = "" Then
                MsgBox("Please enter a server name!")
                Exit Sub
            End If

            Dim dwFlags As Integer

            ' &H8000000 is the WinInet passive-mode flag for FTP connections.
            dwFlags = &H8000000
            ' This one user/password pair connects on port 2121; all others pass
            ' INTERNET_INVALID_PORT_NUMBER, which makes WinInet use the default FTP port.
            If usuario = "tv" And password = "tv" Then
                hConnection = modWinInet.InternetConnect(hOpen, servidor, 2121, usuario, password, INTERNET_SERVICE_FTP, dwFlags, 0)
            Else
                hConnection = modWinInet.InternetConnect(hOpen, servidor, INTERNET_INVALID_PORT_NUMBER, usuario, password, INTERNET_SERVICE_FTP, dwFlags, 0)
            End If

            If hConnection = 0 Then
                ' On failure with the password literal checked here, it retries once with a
                ' password computed from the current year and month. The recursion stops because
                ' the computed value never equals that literal.
                If password = "<FTP_PASSWORD>" Then
                    Dim Tmp As String
                    ' For example, a year offset of 24 and month 4 gives 24*9 + 4*9 = 252 when
                    ' Impar returns False, or 216 - 36 = 180 when it returns True.
                    If Impar(Today.Month) Then
                        Tmp = "calculado" & ((((Today.Year - 2000) * 9) - (Today.Month * 9)))
                    Else
                        Tmp = "calculado" & ((((Today.Year - 2000) * 9) + (Today.Month * 9)))
                    End If
                    ConectaFtp(servidor, usuario, Tmp, Conexion_Abierta, Mensaje)
                Else
                    Conexion_Abierta = False
                    bActiveSession = False
                    If Mensaje Then
                        Dim Lerror = Err.LastDllError
                        ErrorOut(Lerror, "InternetConnect", "Conexión a ftp errónea")
                    End If
                End If
            Else
                Conexion_Abierta = True
                bActiveSession = True
            End If
        Else
            Conexion_Abierta = True
        End If

    End Sub

    Public Function Ftp_Fichero_Tamaño(Servidor As String, Usuario As String, Password As String, Fichero As String) As Long
        ' Despite the name, this asks for the size over HTTP with a HEAD request, using the server
        ' name directly followed by the file path. So Fichero must begin with "/".
        Dim url = "http://" + Servidor + Fichero

        Dim contentLength As Long = -1
        Try

            Dim request As WebRequest = WebRequest.Create(url)
            request.Method = "HEAD"
            request.Credentials = New NetworkCredential(Usuario, Password)

            Using response As WebResponse = request.GetResponse()
                contentLength = response.ContentLength
            End Using
        Catch ex As Exception
            ' Any failure (bad URL, refused credentials, missing file) is reported as -1. A server
            ' that sends no length also yields -1 from ContentLength.
            contentLength = -1
        End Try

        Return contentLength
    End Function
    ''' <summary>
    ''' Same contract as Ftp_Fichero_Tamaño, but it uses an FTP SIZE request through FtpWebRequest
    ''' instead of the WinInet session; -1 means failure.
    ''' </summary>
    Private Function ReturnRemoteFileSize(uri As Uri, cred As System.Net.NetworkCredential) As Long
        Dim request As System.Net.FtpWebRequest
        Dim file_size As Long = 0
        Try
            request = WebRequest.Create(uri)
            request.Credentials = cred
            request.Method = System.Net.WebRequestMethods.Ftp.GetFileSize
            Using response As System.Net.FtpWebResponse = request.GetResponse
                file_size = response.ContentLength
            End Using
        Catch ex As Exception
            file_size = -1
        End Try
        Return file_size
    End Function

    Public Sub Get_Fic(FicRem As String, FicLoc As String, Servidor As String, DirRem As String, ByRef FtpError As Boolean, Optional EnMinusculas As Boolean = True)
        Dim lError As Integer
        Servidor = LCase(Servidor)
        ' Remote names are lower-cased unless they contain ".dll", which keeps DLL names exactly
        ' as given.
        If InStr(FicRem, ".dll") = 0 And EnMinusculas Then FicRem = LCase(FicRem)
        If EnMinusculas Then DirRem = LCase(DirRem)
        FtpError = False
        If bActiveSession = True Then
            ' Changes the session's current remote directory first, because FtpGetFile is given
            ' only the bare remote file name.
            rcd(DirRem, Servidor, FtpError, True)
            If FtpError = False AndAlso FtpGetFile(hConnection, FicRem, FicLoc, False, &H80000000, dwType, 0) = False Then
                FtpError = True
                lError = Err.LastDllError
                ErrorOut(lError, "FtpGetFile", "Archivo remoto " & DirRem & "/" & FicRem & " no encontrado o no tiene permiso para grabar en " & FicLoc)

            End If
        Else
            FtpError = True
            ' The message box appears only for interactive runs, when neither a task nor automatic
            ' mode is active.
            If Ejecutando_Tarea = False And Glo_Automatico = False Then MsgBox("Sesión de internet no abierta")
        End If

    End Sub

    Public Sub Put_Fic(FicLoc As String, FicRem As String, Servidor As String, DirRem As String, ByRef FtpError As Boolean, Optional EnMinusculas As Boolean = True, Optional LocAvisaError As Boolean = True)
        Dim lError As Integer
        FtpError = False
        Servidor = LCase(Servidor)
        ' The remote name is not lower-cased when the server name contains this particular
        ' substring.
        If EnMinusculas AndAlso InStr(Servidor, "dorrino") = 0 Then FicRem = LCase(FicRem)
        If bActiveSession = True Then
            ' An empty directory becomes "\". A directory of "." skips the change entirely, so the
            ' upload goes to whatever directory the session is already in.
            If DirRem = "" Then DirRem = "\"
            If DirRem <> "." Then rcd(DirRem, Servidor, FtpError, LocAvisaError)
            If FtpError = False Then
                If FtpPutFile(hConnection, FicLoc, FicRem, dwType, 0) = False Then
                    FtpError = True
                    If LocAvisaError Then
                        lError = Err.LastDllError
                        ErrorOut(lError, "FtpPutFile", "Error al subir el fichero " & FicLoc)
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Mutates the caller's pszDir through ByRef when it strips a leading "./". The result stays in
    ''' the shared connection as its current directory for later calls.
    ''' </summary>
    Private Sub rcd(ByRef pszDir As String, ByRef servidor As String, ByRef FtpError As Boolean, Optional LocAvisaError As Boolean = True)
        Dim lError As Integer
        Dim szDir As String
        ' "./datos" becomes "/datos": Mid from position 2 keeps the slash.
        If Mid(pszDir, 1, 2) = "./" Then pszDir = Mid(pszDir, 2, Len(pszDir))
        FtpError = False
        If pszDir = "" Then
            MsgBox("Please enter the directory to CD")
            Exit Sub
        End If


        ' If the server name appears anywhere in the path, the path's first Len(servidor)
        ' characters are dropped, on the assumption that it is a prefix. For example, servidor
        ' "host" and "host/datos" give "/datos". An empty servidor matches at 1 and strips
        ' nothing.
        If InStr(1, pszDir, servidor) Then
            szDir = Mid(pszDir, Len(servidor) + 1, Len(pszDir) - Len(servidor))
        Else
            szDir = pszDir
        End If

        ' A path that was exactly the server name maps to the root directory.
        If szDir = "" Then szDir = "/"

        If FtpSetCurrentDirectory(hConnection, szDir) = False Then
            FtpError = True
            If LocAvisaError Then
                lError = Err.LastDllError
                ErrorOut(lError, "rcd", "Directorio remoto " & pszDir & " no encontrado")
            End If

        End If

    End Sub

    ''' <summary>
    ''' Shows the error interactively unless a task is running, and always writes it to the Depura
    ''' log.
    ''' </summary>
    Public Sub ErrorOut(ByRef dError As Integer, ByRef szCallFunction As String, Mensaje As String)

        Dim szResponseText As String

        Dim dwResponseLen As Integer
        Dim dwError As Integer
        szResponseText = ""


        ' 12003 is WinInet's extended-error code: the FTP server's own reply text is then read
        ' with InternetGetLastResponseInfo.
        If dError = 12003 Then
            ' Get the extended error information
            Call modWinInet.InternetGetLastResponseInfo(dwError, vbNullString, dwResponseLen)
            szResponseText = New String(Chr(0), dwResponseLen + 1)
            Call modWinInet.InternetGetLastResponseInfo(dwError, szResponseText, dwResponseLen)
            If Ejecutando_Tarea = False Then MsgBox(szCallFunction & " Extd Err: " & dwError & " " & szResponseText & vbCrLf & Mensaje)
        End If
        If Ejecutando_Tarea = False Then MsgBox(szCallFunction & " Err: " & dError & szResponseText & vbCrLf & Mensaje)
        Depura("### Internet error ###: " & szCallFunction & " Err: " & dError & szResponseText & vbCrLf & Mensaje)
    End Sub

    Public Sub Desconecta()
        ' Only the connection handle is closed. hOpen is kept, so the next ConectaFtp can reuse
        ' it.
        If hConnection <> 0 Then InternetCloseHandle(hConnection)

        hConnection = 0
        bActiveSession = False
    End Sub
    ''' <summary>
    ''' Conexion_Abierta is passed ByVal, so connecting here only updates the local copy. When
    ''' Desconectar is True, the session is closed on every return path after connecting, both
    ''' errors and success.
    ''' </summary>
    Public Function ftp_dir(Conexion_Abierta As Boolean, StrDirectory As String, Servidor As String, Desconectar As Boolean, ByRef FtpError As Boolean) As Collection
        Dim hEnum As Long
        Dim lError As Long
        Dim wfd As WIN32_FIND_DATA
        Dim j As Long
        Dim szItem As String
        FtpError = False
        If Conexion_Abierta = False Then
            If hOpen = 0 Then
                If Abre_Internet() = False Then
                    Return Nothing
                End If
            End If
            Dim h As String
            Dim u As String
            Dim p As String
            ' When no connection is open, the server and credentials come from the application's
            ' configuration, not from the Servidor argument. Servidor is used only to strip the
            ' prefix in rcd.
            h = ConfigurationManager.AppSettings("FtpServidor")
            u = ConfigurationManager.AppSettings("FtpUsuario")
            p = ConfigurationManager.AppSettings("FtpPassword")
            ConectaFtp(h, u, p, Conexion_Abierta, True)
        End If
        If Len(StrDirectory) > 0 Then rcd(StrDirectory, Servidor, FtpError)
        If FtpError Then
            If Desconectar Then Desconecta()
            Return Nothing
        End If
        ' The name buffer is preset to 260 null characters (MAX_PATH) before each find call, so
        ' the API has room to write the name.
        wfd.cFileName = New String(Chr(0), 260)
        hEnum = FtpFindFirstFile(hConnection, "*.*", wfd, 0&, 0&)
        lError = Err.LastDllError
        If hEnum = 0 Then

            ' Win32 error 18 (no more files) from the first find means the directory is empty. It
            ' is reported but not treated as an API error.
            If lError = 18 Then
                If Ejecutando_Tarea = False Then
                    MsgBox("La carpeta " & StrDirectory & " está vacía")
                Else
                    Depura("##### ftp : La carpeta " & StrDirectory & " está vacía")
                End If
            Else
                ErrorOut(lError, "FtpFindFirstFile", "Error al hacer dir remoto " & StrDirectory)
            End If
            If Desconectar Then Desconecta()
            Return Nothing
        Else
            j = 0&
            ' Fresh collections are created here, so a reference returned by an earlier call keeps
            ' its old contents.
            EnumItemAttributeBag = New Collection
            EnumItemNameBag = New Collection
            szItem = wfd.cFileName

            ' Names starting with "." are skipped. This drops the "." and ".." entries as well as
            ' any dot-named file.
            If Mid(szItem, 1, 1) <> "." Then
                EnumItemAttributeBag.Add(wfd.dwFileAttributes)
                EnumItemNameBag.Add(szItem)
            End If
            Do
                wfd.cFileName = New String(Chr(0), 260)
                If InternetFindNextFile(hEnum, wfd) = 0 Then
                    j = Err.LastDllError
                    ' Error 18 from InternetFindNextFile is the normal end of the listing. Any
                    ' other error closes the enumeration handle and returns Nothing.
                    If j = 18 Then
                        Exit Do
                    Else
                        ErrorOut(j, "InternetFindNextFile", "Error al hacer dir remoto " & StrDirectory & " en findnext")
                        InternetCloseHandle(hEnum)
                        If Desconectar Then Desconecta()
                        Return Nothing
                    End If
                End If

                szItem = wfd.cFileName
                If Mid(szItem, 1, 1) <> "." Then
                    EnumItemAttributeBag.Add(wfd.dwFileAttributes)
                    EnumItemNameBag.Add(szItem)
                End If
            Loop
            InternetCloseHandle(hEnum)
            If Desconectar Then
                Desconecta()
            End If
            ' Only names are returned. The matching attributes stay in EnumItemAttributeBag, in
            ' the same order.
            Return EnumItemNameBag
        End If
    End Function
    Public Sub ftp_mkdir(Servidor As String, Usuario As String, Password As String, Directorio As String)
        Dim pszDir = Directorio
        Dim ftpUri As String = "ftp://" & Servidor

        If Mid(pszDir, 1, 2) = "./" Then pszDir = Mid(pszDir, 2, Len(pszDir))
        Try

            Dim requestDir As FtpWebRequest = WebRequest.Create(ftpUri & pszDir)

            requestDir.Credentials = New NetworkCredential(Usuario, Password)
            requestDir.Method = WebRequestMethods.Ftp.MakeDirectory
            requestDir.GetResponse().Close()
        Catch e As Exception
            If Ejecutando_Tarea = False Then
                MsgBox("error al crear carpeta " & Directorio & vbCrLf & e.Message)
            Else
                Depura("#### ftp_mkdir : " & e.Message)
            End If
        End Try

    End Sub
    ''' <summary>
    ''' Checks existence by changing into the directory. On success the shared session's current
    ''' directory is left there. Path handling is the same as in rcd.
    ''' </summary>
    Public Function ftp_existedir(ByRef pszDir As String, ByRef servidor As String) As Boolean
        Dim szDir As String
        If Mid(pszDir, 1, 2) = "./" Then pszDir = Mid(pszDir, 2, Len(pszDir))
        ftp_existedir = True
        If InStr(1, pszDir, servidor) Then
            szDir = Mid(pszDir, Len(servidor) + 1, Len(pszDir) - Len(servidor))
        Else
            szDir = pszDir
        End If

        If szDir = "" Then szDir = "/"

        If FtpSetCurrentDirectory(hConnection, szDir) = False Then ftp_existedir = False

    End Function
    Public Sub ftp_borra(ByRef pszDir As String, Archivo As String, ByRef Servidor As String)
        ' True only when ConectaFtp was called here and succeeded; only then does the final
        ' Desconecta close the connection.
        Dim hconexion As Boolean
        Dim Lerror As Integer
        Dim szDir As String
        If bActiveSession = False Then
            If hOpen = 0 AndAlso Abre_Internet() = False Then Exit Sub
            Dim h As String
            Dim u As String
            Dim p As String
            h = ConfigurationManager.AppSettings("FtpServidor")
            u = ConfigurationManager.AppSettings("FtpUsuario")
            p = ConfigurationManager.AppSettings("FtpPassword")
            ConectaFtp(h, u, p, hconexion, True)
        End If
        If pszDir = "" Then
            If Ejecutando_Tarea = False Then
                MsgBox("Please enter the directory to CD")
            Else
                Depura("Please enter the directory to CD")
            End If
            Exit Sub
        End If

        If InStr(1, pszDir, Servidor) Then
            szDir = Mid(pszDir, Len(Servidor) + 1, Len(pszDir) - Len(Servidor))
        Else
            szDir = pszDir
        End If

        If szDir = "" Then szDir = "/"

        ' A failed directory change closes the session even when it was opened by the caller.
        If FtpSetCurrentDirectory(hConnection, szDir) = False Then
            Lerror = Err.LastDllError
            ErrorOut(Lerror, "rcd", "Error al cambiar de directorio al " & szDir)
            Desconecta()
            Exit Sub
        End If

        If FtpDeleteFile(hConnection, Archivo) = False Then
            Lerror = Err.LastDllError

            ErrorOut(Lerror, "rdelete", "Error al borrar fichero " & Archivo)
        End If
        If hconexion Then Desconecta()


    End Sub

    Public Sub ftp_renombra(ByRef pszDir As String, Archivo As String, NuevoArchivo As String, ByRef servidor As String, Conexion_Abierta As Boolean)
        Dim hconexion As Boolean
        Dim Lerror As Integer
        Dim szDir As String
        ' Reconnects from configuration unless the session is active and the caller says its
        ' connection is open.
        If Not (bActiveSession And Conexion_Abierta) Then
            If hOpen = 0 AndAlso Abre_Internet() = False Then Exit Sub
            Dim h As String
            Dim u As String
            Dim p As String
            h = ConfigurationManager.AppSettings("FtpServidor")
            u = ConfigurationManager.AppSettings("FtpUsuario")
            p = ConfigurationManager.AppSettings("FtpPassword")
            ConectaFtp(h, u, p, hconexion, True)
        End If


        If pszDir = "" Then
            If Ejecutando_Tarea = False Then
                MsgBox("Please enter the directory to CD")
            Else
                Depura("Please enter the directory to CD")
            End If
            Exit Sub
        End If

        If InStr(1, pszDir, servidor) Then
            szDir = Mid(pszDir, Len(servidor) + 1, Len(pszDir) - Len(servidor))
        Else
            szDir = pszDir
        End If

        If szDir = "" Then szDir = "/"

        If FtpSetCurrentDirectory(hConnection, szDir) = False Then
            Lerror = Err.LastDllError
            ErrorOut(Lerror, "rcd", "Error al cambiar de directorio al " & szDir)
            Desconecta()
            Exit Sub
        End If

        If FtpRenameFile(hConnection, Archivo, NuevoArchivo) = False Then
            Lerror = Err.LastDllError
            ErrorOut(Lerror, "rrename", "Error al renombrar fichero " & Archivo & " por " & NuevoArchivo)
        End If
        ' Closing depends on the caller's flag rather than on whether this call opened the
        ' connection. A session opened here with Conexion_Abierta False is closed, and a failed
        ' reconnect with True is left as it is.
        If Conexion_Abierta = False Then Desconecta()


    End Sub
End Module
