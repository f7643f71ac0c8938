<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>The stand-ins, started once in this process, and working folders behind the licence.</summary>
Module Entorno
    Public Const Nit As String = "900123456"
    ''' <summary>
    ''' Checked without a lock; the assembly attribute above turns off parallel tests, so the
    ''' servers start once per process.
    ''' </summary>
    Private iniciado As Boolean = False

    Public Function NuevaCarpeta() As String
        If Not iniciado Then
            Servidores.Programa.Iniciar()
            ' Web requests made inside the test process go to the update server, which answers for
            ' the vendor hosts; Ejecutar gives started programs the same proxy through http_proxy.
            WebRequest.DefaultWebProxy = New WebProxy("127.0.0.1", Servidores.Programa.PuertoHttp)
            iniciado = True
        End If
        Dim carpeta As String = Path.Combine(Path.GetTempPath(), "fenvaNex-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(carpeta)
        ' The licence holds the NIT whose datos folder the update server serves.
        File.WriteAllText(Path.Combine(carpeta, "licencia.txt"), Nit)
        Directory.SetCurrentDirectory(carpeta)
        Return carpeta
    End Function

    Public Function Servido(ByVal nombre As String) As String
        Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "datos", Nit, nombre)
    End Function

    Public Sub Script(ByVal ruta As String, ByVal texto As String)
        File.WriteAllText(ruta, texto)
        ' Scripts are started as programs, which needs the execute bit; waiting makes sure it is
        ' set before they run.
        Process.Start("chmod", "+x """ & ruta & """").WaitForExit()
    End Sub

    ''' <summary>Runs fenvaNex.exe as its user does: copied into the working folder and started there.</summary>
    Public Sub Ejecutar(ByVal carpeta As String, ByVal ParamArray args() As String)
        Dim salida As String = AppDomain.CurrentDomain.BaseDirectory
        For Each archivo As String In {"fenvaNex.exe", "WScriptShell.dll", "System.Resources.Extensions.dll", "System.Memory.dll",
                                       "System.Buffers.dll", "System.Numerics.Vectors.dll", "System.Runtime.CompilerServices.Unsafe.dll"}
            File.Copy(Path.Combine(salida, archivo), Path.Combine(carpeta, archivo), True)
        Next
        ' Each argument is quoted with its backslashes doubled, so one ending in a backslash, such
        ' as otra\, cannot escape its closing quote.
        Dim info As New ProcessStartInfo("mono", "fenvaNex.exe " & String.Join(" ", args.Select(Function(a) """" & a.Replace("\", "\\") & """"))) With {
            .UseShellExecute = False, .WorkingDirectory = carpeta}
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        ' Puts the Desktop folder that the shortcut goes to inside the working folder, where the
        ' tests look for it.
        info.EnvironmentVariables("HOME") = carpeta
        info.EnvironmentVariables("http_proxy") = "http://127.0.0.1:" & Servidores.Programa.PuertoHttp & "/"
        Using p As Process = Process.Start(info)
            If Not p.WaitForExit(60000) Then p.Kill()
            Assert.Equal(0, p.ExitCode)
        End Using
    End Sub

    ''' <summary>Waits for a file that a started program writes.</summary>
    Public Function Esperar(ByVal ruta As String) As String
        ' Polls 50 times 100 ms apart, about five seconds, and takes the file only once it is
        ' non-empty; Nothing on timeout fails the caller's Assert.Equal.
        For i As Integer = 1 To 50
            If File.Exists(ruta) AndAlso New FileInfo(ruta).Length > 0 Then Return File.ReadAllText(ruta).Trim()
            Threading.Thread.Sleep(100)
        Next
        Return Nothing
    End Function
End Module

''' <summary>frmUpdate after its Load, as the program opens it, without the Shown update run.</summary>
Class FormaCargada
    Inherits frmUpdate

    Public Sub New()
        OnLoad(EventArgs.Empty)
    End Sub
End Class
