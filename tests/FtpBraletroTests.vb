' Pruebas de cada trabajo de FtpBraletro contra servidores FTP y HTTP en 127.0.0.1 que arrancan ellas mismas.
Public Class Servidores
    Implements IDisposable
    ''' <summary>
    ''' The folder name includes the process id, so concurrent test runs do not share files. All
    ''' three servers use this folder as their root.
    ''' </summary>
    Public Shared ReadOnly Carpeta As String = Path.Combine(Path.GetTempPath(), "ftp_pruebas_" & Process.GetCurrentProcess().Id)
    Private ReadOnly procesos As New List(Of Process)

    ''' <summary>
    ''' The result changes every month. It starts from (year - 2000) * 9, then subtracts month * 9
    ''' in odd months and adds it in even months. The port 21 server is started with this value as
    ''' its password.
    ''' </summary>
    Public Shared Function PasswordDelMes() As String
        Return "calculado" & ((Today.Year - 2000) * 9 + If(Today.Month Mod 2 = 1, -1, 1) * Today.Month * 9)
    End Function

    Public Sub New()
        ' "vacia" is created before the servers start, so the listing and existence tests find an
        ' empty directory that already exists.
        Directory.CreateDirectory(Path.Combine(Carpeta, "vacia"))
        ' -w grants write permission, which the upload, rename, delete and mkdir tests need.
        Arranca("-m pyftpdlib -i 127.0.0.1 -p 2121 -u tv -P tv -w -d " & Carpeta, 2121)
        Arranca("-m pyftpdlib -i 127.0.0.1 -p 21 -u usuario -P " & PasswordDelMes() & " -w -d " & Carpeta, 21)
        ' The HTTP server shares the FTP root, so Ftp_Fichero_Tamaño can read the size of files
        ' the tests write there.
        Arranca("-m http.server --bind 127.0.0.1 8021 --directory " & Carpeta, 8021)
    End Sub

    Private Sub Arranca(argumentos As String, puerto As Integer)
        procesos.Add(Process.Start("/usr/bin/python3", argumentos))
        ' This polls up to 100 times, 100 ms apart (about 10 s), and returns at the first accepted
        ' TCP connection. If the port never opens, the loop ends silently and the later tests are
        ' the ones that fail.
        For i = 1 To 100
            Try
                Using cliente As New Net.Sockets.TcpClient("127.0.0.1", puerto)
                    Return
                End Using
            Catch ex As Net.Sockets.SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Each server process is killed. The Carpeta folder is left on disk.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        For Each proceso In procesos
            proceso.Kill()
        Next
    End Sub
End Class

''' <summary>
''' xUnit builds one Servidores instance for the whole class and disposes it afterwards. It builds a
''' new FtpBraletroTests instance per test, so the constructor runs before every test.
''' </summary>
Public Class FtpBraletroTests
    Implements IClassFixture(Of Servidores)
    ''' <summary>
    ''' This is the same path Depura appends to, so the tests read exactly what the module logs.
    ''' </summary>
    Private ReadOnly registro As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "depura.log")
    Private servidor As String = "127.0.0.1"
    Private conectado, fallo As Boolean

    Public Sub New()
        Ejecutando_Tarea = True
        ' The log is deleted so that each Assert.Contains only sees entries from the current test.
        ' Desconecta then clears any session left by the previous test before a new one is opened.
        File.Delete(registro)
        Desconecta()
        Abre_Internet()
        ConectaFtp(servidor, "tv", "tv", conectado, True)
    End Sub

    ''' <summary>
    ''' Remoto maps a name into the served folder. It writes the file only when content is given, so
    ''' it also serves to get just the path.
    ''' </summary>
    Private Function Remoto(nombre As String, Optional contenido As String = Nothing) As String
        Dim fichero = Path.Combine(Servidores.Carpeta, nombre)
        If contenido IsNot Nothing Then File.WriteAllText(fichero, contenido)
        Return fichero
    End Function

    <Fact>
    Public Sub ErrorOut_escribe_el_error_en_el_registro()
        ErrorOut(12029, "InternetConnect", "Conexión a ftp errónea")
        Assert.Contains("### Internet error ###: InternetConnect Err: 12029" & vbCrLf & "Conexión a ftp errónea", File.ReadAllText(registro))
    End Sub

    <Fact>
    Public Sub ConectaFtp_abre_la_sesion_y_registra_el_rechazo()
        Assert.True(conectado)
        Desconecta()
        ConectaFtp(servidor, "tv", "mala", conectado, True)
        Assert.False(conectado)
        Assert.Contains("InternetConnect Err: 12003530", File.ReadAllText(registro))
    End Sub

    <Fact>
    Public Sub ConectaFtp_reintenta_con_la_password_del_mes()
        Desconecta()
        ConectaFtp(servidor, "usuario", "<FTP_PASSWORD>", conectado, True)
        Assert.True(conectado)
    End Sub

    <Fact>
    Public Sub Put_Fic_sube_el_fichero_en_minusculas()
        File.WriteAllText("subir.txt", "subido")
        ' The remote name is given in mixed case, but the check reads "subido.txt", so the stored
        ' name must be the lowercased one.
        Put_Fic("subir.txt", "Subido.TXT", servidor, "/", fallo)
        Assert.False(fallo)
        Assert.Equal("subido", File.ReadAllText(Remoto("subido.txt")))
        Put_Fic("subir.txt", "otro.txt", servidor, "/no_hay", fallo)
        Assert.True(fallo)
    End Sub

    <Fact>
    Public Sub Get_Fic_baja_el_fichero_o_registra_la_respuesta_del_servidor()
        Remoto("bajar.txt", "contenido")
        Get_Fic("bajar.txt", "bajado.txt", servidor, "/", fallo)
        Assert.False(fallo)
        Assert.Equal("contenido", File.ReadAllText("bajado.txt"))
        Get_Fic("no_existe.txt", "bajado.txt", servidor, "/", fallo)
        Assert.True(fallo)
        Assert.Contains("FtpGetFile Err: 12003550", File.ReadAllText(registro))
        ' "local" is written first. The assertion below that it is unchanged shows that a failed
        ' Get_Fic leaves an existing local file untouched.
        File.WriteAllText("bajado.txt", "local")
        Get_Fic("bajar.txt", "bajado.txt", servidor, "/no_hay", fallo)
        Assert.True(fallo)
        Assert.Equal("local", File.ReadAllText("bajado.txt"))
    End Sub

    <Fact>
    Public Sub ftp_dir_lista_la_carpeta_sin_ficheros_ocultos()
        Directory.CreateDirectory(Remoto("lista"))
        Remoto("lista/a.txt", "a")
        Remoto("lista/.oculto", "o")
        Directory.CreateDirectory(Remoto("lista/b"))
        ' The names are sorted because the server's listing order is not fixed. The expected list
        ' leaves out ".oculto" but keeps the directory "b".
        Dim nombres = ftp_dir(True, "/lista", servidor, False, fallo).Cast(Of String).OrderBy(Function(n) n)
        Assert.Equal({"a.txt", "b"}, nombres)
        ' A missing directory and an empty one both give Nothing. Only the missing one is checked
        ' for fallo.
        Assert.Null(ftp_dir(True, "/no_hay", servidor, False, fallo))
        Assert.True(fallo)
        Assert.Null(ftp_dir(True, "/vacia", servidor, False, fallo))
    End Sub

    <Fact>
    Public Sub ftp_existedir_dice_si_la_carpeta_existe()
        Assert.True(ftp_existedir("/vacia", servidor))
        Assert.False(ftp_existedir("/no_hay", servidor))
    End Sub

    <Fact>
    Public Sub ftp_renombra_cambia_el_nombre()
        Remoto("viejo.txt", "v")
        ftp_renombra("/", "viejo.txt", "nuevo.txt", servidor, True)
        Assert.True(File.Exists(Remoto("nuevo.txt")))
        Assert.False(File.Exists(Remoto("viejo.txt")))
    End Sub

    <Fact>
    Public Sub ftp_borra_borra_el_fichero()
        Remoto("borrar.txt", "b")
        ftp_borra("/", "borrar.txt", servidor)
        Assert.False(File.Exists(Remoto("borrar.txt")))
        ' The second delete runs with no open session and is still expected to remove the file.
        Desconecta()
        Remoto("borrar.txt", "b")
        ftp_borra("/", "borrar.txt", servidor)
        Assert.False(File.Exists(Remoto("borrar.txt")))
    End Sub

    <Fact>
    Public Sub ftp_mkdir_crea_la_carpeta()
        ftp_mkdir(servidor & ":2121", "tv", "tv", "/creada")
        Assert.True(Directory.Exists(Remoto("creada")))
    End Sub

    <Fact>
    Public Sub Ftp_Fichero_Tamaño_da_el_tamaño_o_menos_uno()
        Remoto("tamano.txt", "12345")
        ' "12345" is five bytes on the port 8021 HTTP server. A missing path gives -1.
        Assert.Equal(5, Ftp_Fichero_Tamaño(servidor & ":8021", "tv", "tv", "/tamano.txt"))
        Assert.Equal(-1, Ftp_Fichero_Tamaño(servidor & ":8021", "tv", "tv", "/no_hay.txt"))
        Using oyente As New Net.HttpListener()
            oyente.Prefixes.Add("http://127.0.0.1:8022/")
            oyente.Start()
            Task.Run(Sub()
                         Do
                             Dim contexto = oyente.GetContext()
                             ' The listener answers 200 only when the Authorization header equals
                             ' Basic plus base64 of "tv:tv". Otherwise it answers 401 with a Basic
                             ' challenge. Both answers declare a length of 5.
                             Dim autenticado = contexto.Request.Headers("Authorization") = "Basic " & Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("tv:tv"))
                             contexto.Response.StatusCode = If(autenticado, 200, 401)
                             contexto.Response.AddHeader("WWW-Authenticate", "Basic")
                             contexto.Response.ContentLength64 = 5
                             contexto.Response.Close()
                         Loop
                     End Sub)
            Assert.Equal(5, Ftp_Fichero_Tamaño(servidor & ":8022", "tv", "tv", "/tamano.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub Desconecta_cierra_la_sesion()
        ' After Desconecta, Get_Fic is expected to fail, unlike ftp_borra in its own test.
        Desconecta()
        Get_Fic("bajar.txt", "bajado.txt", servidor, "/", fallo)
        Assert.True(fallo)
    End Sub
End Class
