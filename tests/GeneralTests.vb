Public Class GeneralTests

    <Fact>
    Public Sub DecryptGivesTheCredentialsOfEmpresasXml()
        Dim dt As DataTable = CType(General.desSerializarXml(Servido("empresas.xml"), GetType(DataTable)), DataTable)
        Dim f As DataRow = dt.Rows.Find(1)
        Assert.Equal("fenva", General.Decrypt(f("sw1").ToString, 1))
        Assert.Equal("Clave.2026", General.Decrypt(f("sw2").ToString, 2))
        Assert.Equal("127.0.0.1,14330", General.Decrypt(f("sw3").ToString, 3))
    End Sub
End Class

Public Class cgSesionTests
    Private Function Empresas() As DataTable
        Return CType(General.desSerializarXml(Servido("empresas.xml"), GetType(DataTable)), DataTable)
    End Function

    <Fact>
    Public Sub DatabaseCallsAreLoggedAndTransactionsHold()
        NuevaCarpeta()
        General.dtEmpresa = Empresas()
        General.dbRemote = New cgSesion(1)
        Assert.True(General.abreConexion())
        Using f As New frmUpdate
            Dim dt As New DataTable
            Assert.Equal(2, f.llenarTabla("SELECT * FROM Version;", dt))
            Assert.IsType(Of Date)(dt.Rows(0)("fecha"))
            Dim filas As Long = CLng(f.ExecuteScalar("SELECT COUNT(*) FROM Bitacora"))

            f.cmdSQL.Transaction = General.dbRemote.BeginTransaction()
            Assert.Equal(1, f.ExecuteNonQuery("INSERT INTO Bitacora DEFAULT VALUES"))
            General.dbRemote.Rollback()
            Assert.Equal(filas, CLng(f.ExecuteScalar("SELECT COUNT(*) FROM Bitacora")))

            f.cmdSQL.Transaction = General.dbRemote.BeginTransaction()
            f.ExecuteNonQuery("INSERT INTO Bitacora DEFAULT VALUES")
            General.dbRemote.Commit()
            Assert.Equal(filas + 1, CLng(f.ExecuteScalar("SELECT COUNT(*) FROM Bitacora")))

            Dim log As DataTable = f.miLog.ver()
            Assert.Equal({"Fill ", "ExecuteScalar", "ExecuteNonQuery"}, log.AsEnumerable().Select(Function(r) r("tipo").ToString).Distinct())
            Assert.Equal(2, log.Rows(0)("registros"))
            Assert.Equal("SELECT * FROM Version;", log.Rows(0)("sql"))
        End Using
        General.dbRemote.Close()
        Assert.False(General.conxSQLserver)
    End Sub

    <Fact>
    Public Sub AWrongPasswordIsRefused()
        NuevaCarpeta()
        General.dtEmpresa = Empresas()
        General.dtEmpresa.Rows(0)("conString") = General.dtEmpresa.Rows(0)("conString").ToString.Replace("[@psw]", "otra")
        Dim sesion As New cgSesion(1)
        Assert.Throws(Of SqlClient.SqlException)(Sub() sesion.Open())
    End Sub
End Class
