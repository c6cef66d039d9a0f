' Ejemplo: cada trabajo del módulo FTP contra el servidor que se le da, imprimiendo su resultado.
' Uso: Ejemplo.exe servidor usuario password servidor_http:puerto
Module Ejemplo
    Sub Main(args As String())
        Dim servidor = args(0), usuario = args(1), password = args(2)
        Dim conectado, fallo As Boolean
        ' Ejecutando_Tarea is set to True before any FTP call, the same way the test constructor
        ' sets it before it connects.
        Ejecutando_Tarea = True
        Console.WriteLine("Abre_Internet: " & Abre_Internet())
        ConectaFtp(servidor, usuario, password, conectado, True)
        Console.WriteLine("ConectaFtp: " & conectado)
        File.WriteAllText("uno.txt", "uno")
        File.WriteAllText("dos.txt", "dos")
        ' The same fallo variable is given to every call, so each result is printed right after
        ' its own call, before the next call is handed the same variable.
        Put_Fic("uno.txt", "uno.txt", servidor, "/", fallo)
        Console.WriteLine("Put_Fic uno.txt, error: " & fallo)
        Put_Fic("dos.txt", "dos.txt", servidor, "/", fallo)
        Console.WriteLine("Put_Fic dos.txt, error: " & fallo)
        Console.WriteLine("ftp_dir: " & String.Join(", ", ftp_dir(True, "/", servidor, False, fallo).Cast(Of String)))
        Get_Fic("uno.txt", "copia.txt", servidor, "/", fallo)
        Console.WriteLine("Get_Fic uno.txt, error: " & fallo & ", contenido: " & File.ReadAllText("copia.txt"))
        ftp_renombra("/", "dos.txt", "tres.txt", servidor, True)
        ftp_borra("/", "uno.txt", servidor)
        ' ftp_mkdir takes a host with an optional port and its own credentials. With the tv/tv
        ' pair, ":2121" is appended because that is where the test server for those credentials
        ' listens.
        ftp_mkdir(servidor & If(usuario = "tv" And password = "tv", ":2121", ""), usuario, password, "/nueva")
        Console.WriteLine("ftp_dir tras renombrar dos.txt, borrar uno.txt y crear nueva: " & String.Join(", ", ftp_dir(True, "/", servidor, False, fallo).Cast(Of String)))
        Console.WriteLine("ftp_existedir /nueva: " & ftp_existedir("/nueva", servidor))
        ' args(3) is the host:port of an HTTP server, not the FTP server. The tests point this
        ' call at a Python http.server and expect the byte count, or -1 when the file is missing.
        Console.WriteLine("Ftp_Fichero_Tamaño /tres.txt: " & Ftp_Fichero_Tamaño(args(3), usuario, password, "/tres.txt"))
        Desconecta()
        Console.WriteLine("Desconecta: hecho")
    End Sub
End Module
