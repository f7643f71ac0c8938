''' <summary>
''' Entering the NIT with no licencia.txt and pressing OK must leave the dialog open and
''' unsucceeded, writing neither licencia.txt nor empresas.xml, since the update server registers no
''' NIT.
''' </summary>
Public Class LicenciaTests
    <Fact>
    Public Sub AceptoWithAnUnregisteredNitWritesNothingAndStays()
        Dim carpeta As String = NuevaCarpeta()
        File.Delete(Path.Combine(carpeta, "licencia.txt"))
        Using dialogo As New Licencia
            dialogo.Show()
            dialogo.txtNIT.Text = Nit
            dialogo.cmdOK.PerformClick()
            Assert.False(dialogo.succeed)
            Assert.True(dialogo.Visible)
        End Using
        Assert.False(File.Exists(Path.Combine(carpeta, "licencia.txt")))
        Assert.False(File.Exists(Path.Combine(carpeta, "empresas.xml")))
    End Sub
End Class
