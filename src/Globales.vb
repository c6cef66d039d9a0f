' Variables y utilidades globales del programa que usa el módulo FTP.
Module Globales
    Public Ejecutando_Tarea As Boolean
    Public Glo_Automatico As Boolean

    ' Añade una línea con fecha al fichero de depuración junto al programa.
    Public Sub Depura(texto As String)
        File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "depura.log"), Now.ToString("yyyy-MM-dd HH:mm:ss ") & texto & vbCrLf)
    End Sub

    Public Function Impar(n As Integer) As Boolean
        Return n Mod 2 <> 0
    End Function
End Module
