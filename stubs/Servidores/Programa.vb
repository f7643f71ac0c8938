' Starts the stand-ins: the vendor's update server (HTTP proxy on 127.0.0.1:8980) and the company's
' SQL Server (TDS on 127.0.0.1:14330, user and password as empresas.xml's sw1 and sw2 decrypt).
Public Module Programa
    Public Const PuertoHttp As Integer = 8980
    Public Const PuertoSql As Integer = 14330

    Public Sub Iniciar()
        Dim carpeta As String = AppDomain.CurrentDomain.BaseDirectory
        Dim http As New ServidorActualizacion(PuertoHttp, Path.Combine(carpeta, "datos"))
        Dim sql As New ServidorSql(PuertoSql, Path.Combine(carpeta, "fenva.sql"), "fenva", "Clave.2026")
    End Sub

    ''' <summary>Hands each connection to 127.0.0.1:puerto to atender, on the thread pool.</summary>
    Public Sub Escuchar(ByVal puerto As Integer, ByVal atender As WaitCallback)
        Dim oyente As New TcpListener(IPAddress.Loopback, puerto)
        oyente.Start()
        Dim hilo As New Thread(Sub()
                                   Do
                                       ThreadPool.QueueUserWorkItem(atender, oyente.AcceptTcpClient())
                                   Loop
                               End Sub) With {.IsBackground = True}
        hilo.Start()
    End Sub

    Sub Main()
        Iniciar()
        Console.WriteLine("Servidores de prueba en 127.0.0.1:" & PuertoHttp & " (HTTP) y 127.0.0.1:" & PuertoSql & " (TDS)")
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
