''' <summary>
''' Exercises frmUpdate's update steps on a loaded form against the update server's list for the
''' test NIT. aplicarDtf applies a .dtf that matches the listed file and keeps the old copy as .bak;
''' it drops a listed one of another size and leaves an unlisted one alone. chkEmpresa keeps an
''' identical empresas.xml, downloads a different one, and moves to the second server when the first
''' fails. getWebLenght gives a served file's size, or zero when the file is missing.
''' </summary>
Public Class frmUpdateTests
    <Fact>
    Public Sub PendingDtfFilesFollowTheServersList()
        Dim carpeta As String = NuevaCarpeta()
        Dim ayuda As String = Path.Combine(carpeta, "ayuda.txt")
        File.WriteAllText(ayuda, "antigua")
        File.Copy(Servido("ayuda.txt"), ayuda & ".dtf")
        File.WriteAllText(Path.Combine(carpeta, "reportes.sh.dtf"), "tamaño distinto")
        File.WriteAllText(Path.Combine(carpeta, "otro.txt.dtf"), "no listado")
        Using f As New FormaCargada
            For Each dtf As String In Directory.GetFiles(carpeta, "*.dtf")
                f.aplicarDtf(dtf)
            Next
        End Using
        Assert.Equal(File.ReadAllText(Servido("ayuda.txt")), File.ReadAllText(ayuda))
        Assert.Equal("antigua", File.ReadAllText(ayuda & ".bak"))
        Assert.False(File.Exists(ayuda & ".dtf"))
        Assert.False(File.Exists(Path.Combine(carpeta, "reportes.sh.dtf")))
        Assert.True(File.Exists(Path.Combine(carpeta, "otro.txt.dtf")))
    End Sub

    <Fact>
    Public Sub ChkEmpresaKeepsAMatchingEmpresasXmlAndDownloadsADifferentOne()
        Dim carpeta As String = NuevaCarpeta()
        Dim xml As String = Path.Combine(carpeta, "empresas.xml")
        File.Copy(Servido("empresas.xml"), xml)
        Dim antes As Date = New Date(2020, 1, 1)
        ' An old write time shows that an identical file is left untouched.
        File.SetLastWriteTimeUtc(xml, antes)
        Using f As New FormaCargada
            f.chkEmpresa()
            Assert.Equal(antes, File.GetLastWriteTimeUtc(xml))
            ' One extra byte makes the file differ from the served copy, so the next check must
            ' download it again.
            File.AppendAllText(xml, " ")
            f.chkEmpresa()
        End Using
        Assert.Equal(File.ReadAllText(Servido("empresas.xml")), File.ReadAllText(xml))
    End Sub

    <Fact>
    Public Sub ChkEmpresaFallsBackToTheSecondServer()
        NuevaCarpeta()
        Dim primero As String = frmUpdate.urlUpdate
        frmUpdate.urlUpdate = "http://updates.vendor.example/caido/"
        Try
            Using f As New FormaCargada
                f.chkEmpresa()
            End Using
            Assert.Equal(frmUpdate.urlUpdate2, frmUpdate.urlUpdate)
            Assert.True(File.Exists("empresas.xml"))
        Finally
            ' urlUpdate is shared, so the first server is put back for the other tests.
            frmUpdate.urlUpdate = primero
        End Try
    End Sub

    <Fact>
    Public Sub GetWebLenghtGivesTheServedSizeOrZero()
        Using f As New FormaCargada
            Assert.Equal(New FileInfo(Servido("ayuda.txt")).Length, f.getWebLenght(frmUpdate.urlUpdate & Nit & "/ayuda.txt"))
            Assert.Equal(0L, f.getWebLenght(frmUpdate.urlUpdate & Nit & "/falta.txt"))
        End Using
    End Sub
End Class
