''' <summary>
''' Runs fenvaNex.exe in a fresh working folder with each command-line form and checks what it
''' leaves on disk. u: and /r replace a file by its pending .dtf, keep the old copy as .bak and
''' start it; /a starts a path with arguments; /c copies a file, creating missing folders. The
''' started programs are shell scripts that write a .log for Esperar to read.
''' </summary>
Public Class ArgumentosTests
    Private Const Viejo As String = "#!/bin/sh" & vbLf & "echo viejo > reportes.log" & vbLf

    ''' <summary>
    ''' Leaves reportes.sh as an old script and reportes.sh.dtf as the served one, as a pending
    ''' update would.
    ''' </summary>
    Private Function ConDtf() As String
        Dim carpeta As String = NuevaCarpeta()
        Script(Path.Combine(carpeta, "reportes.sh"), Viejo)
        Script(Path.Combine(carpeta, "reportes.sh.dtf"), File.ReadAllText(Servido("reportes.sh")))
        Return carpeta
    End Function

    <Fact>
    Public Sub UAppliesTheDtfAndStartsTheFile()
        Dim carpeta As String = ConDtf()
        Ejecutar(carpeta, "u:reportes.sh")
        Assert.Equal("reportes", Esperar(Path.Combine(carpeta, "reportes.log")))
        Assert.Equal(Viejo, File.ReadAllText(Path.Combine(carpeta, "reportes.sh.bak")))
    End Sub

    <Fact>
    Public Sub RAppliesTheDtfAndStartsTheExeWithItsArguments()
        Dim carpeta As String = ConDtf()
        Ejecutar(carpeta, "/r", "reportes.sh", "mensual")
        Assert.Equal("reportes mensual", Esperar(Path.Combine(carpeta, "reportes.log")))
        Assert.False(File.Exists(Path.Combine(carpeta, "reportes.sh.dtf")))

        ' A second /r with nothing left to apply must still start the script, now without an
        ' argument.
        File.Delete(Path.Combine(carpeta, "reportes.log"))
        Ejecutar(carpeta, "/r", "reportes.sh")
        Assert.Equal("reportes", Esperar(Path.Combine(carpeta, "reportes.log")))
    End Sub

    <Fact>
    Public Sub AStartsThePathWithItsArguments()
        Dim carpeta As String = NuevaCarpeta()
        Dim ruta As String = Path.Combine(carpeta, "admin.sh")
        Script(ruta, "#!/bin/sh" & vbLf & "echo ""$1"" > admin.log" & vbLf)
        Ejecutar(carpeta, "/a", ruta, "total")
        Assert.Equal("total", Esperar(Path.Combine(carpeta, "admin.log")))
    End Sub

    <Fact>
    Public Sub CCopiesIntoFoldersThatDoNotExistYet()
        Dim carpeta As String = NuevaCarpeta()
        File.WriteAllText(Path.Combine(carpeta, "origen.txt"), "copia")
        Ejecutar(carpeta, "/c", "origen.txt", "nueva\sub\destino.txt")
        Assert.Equal("copia", File.ReadAllText(Path.Combine(carpeta, "nueva", "sub", "destino.txt")))

        ' A target ending in a separator names a folder, so the copy keeps the source's name.
        Ejecutar(carpeta, "/c", "origen.txt", "otra\")
        Assert.Equal("copia", File.ReadAllText(Path.Combine(carpeta, "otra", "origen.txt")))
    End Sub

    <Fact>
    Public Sub UpdateRunDownloadsStampsAndStartsTheErp()
        Dim carpeta As String = NuevaCarpeta()
        ' The update run must fetch the served files with fixed modification times and put a
        ' shortcut on the desktop under HOME.
        Ejecutar(carpeta, "/NoVerb")
        Dim ayuda As String = Path.Combine(carpeta, "ayuda.txt")
        Assert.Equal(File.ReadAllText(Servido("ayuda.txt")), File.ReadAllText(ayuda))
        Assert.Equal(New Date(2026, 3, 1, 8, 30, 0), File.GetLastWriteTimeUtc(ayuda))
        Assert.Equal(New Date(2026, 5, 20, 17, 45, 0), File.GetLastWriteTimeUtc(Path.Combine(carpeta, "reportes.sh")))
        Assert.Contains("TargetPath=", File.ReadAllText(Path.Combine(carpeta, "Desktop", "fenvaNex Comercial Andina.lnk")))

        ' Once fenvaNexERP.exe exists, a run without arguments starts it, and the missing
        ' ayuda.txt.bak shows the already current file was not replaced.
        Script(Path.Combine(carpeta, "fenvaNexERP.exe"), "#!/bin/sh" & vbLf & "echo iniciado > erp.log" & vbLf)
        Ejecutar(carpeta)
        Assert.Equal("iniciado", Esperar(Path.Combine(carpeta, "erp.log")))
        Assert.False(File.Exists(ayuda & ".bak"))
    End Sub
End Class
