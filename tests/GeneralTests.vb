Public Class GeneralTests
    Private Shared ReadOnly nit As String = "900123456"

    <Fact>
    Public Sub DecryptGivesTheCredentialsOfEmpresasXml()
        Dim dt As DataTable = CType(General.desSerializarXml(Path.Combine("datos", nit, "empresas.xml"), GetType(DataTable)), DataTable)
        Dim f As DataRow = dt.Rows.Find(1)
        Assert.Equal("fenva", General.Decrypt(f("sw1").ToString, 1))
        Assert.Equal("Clave.2026", General.Decrypt(f("sw2").ToString, 2))
        Assert.Equal("127.0.0.1,14330", General.Decrypt(f("sw3").ToString, 3))
    End Sub
End Class
