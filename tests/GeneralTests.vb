''' <summary>
''' Opens General.dbRemote with the company table read from the served empresas.xml and drives
''' frmUpdate's query helpers through it. A rolled-back insert must leave the Bitacora count
''' unchanged, and a committed one must add one. miLog must record each call kind with its row count
''' and SQL, and closing the session clears conxSQLserver.
''' </summary>
Public Class cgSesionTests
    <Fact>
    Public Sub DatabaseCallsAreLoggedAndTransactionsHold()
        NuevaCarpeta()
        General.dtEmpresa = CType(General.desSerializarXml(Servido("empresas.xml"), GetType(DataTable)), DataTable)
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
            ' Kinds appear in first-use order, and Fill keeps its trailing space as logged.
            Assert.Equal({"Fill ", "ExecuteScalar", "ExecuteNonQuery"}, log.AsEnumerable().Select(Function(r) r("tipo").ToString).Distinct())
            Assert.Equal(2, log.Rows(0)("registros"))
            Assert.Equal("SELECT * FROM Version;", log.Rows(0)("sql"))
        End Using
        General.dbRemote.Close()
        Assert.False(General.conxSQLserver)
    End Sub
End Class
