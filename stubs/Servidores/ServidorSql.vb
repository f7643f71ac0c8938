' Stand-in for the company's SQL Server: speaks TDS 7.4 (MS-TDS) to System.Data.SqlClient on 127.0.0.1
' and hands every batch to SQLite (Mono.Data.Sqlite), on a database built at start from a .sql file.
' It checks the login's user and password and answers result sets, row counts, errors and the
' transaction manager's begin, commit and rollback.
Imports Mono.Data.Sqlite

Public Class ServidorSql
    Private ReadOnly usuario As String
    Private ReadOnly clave As String
    Private ReadOnly db As SqliteConnection
    Private ultimaTransaccion As Long = 0

    Public Sub New(ByVal puerto As Integer, ByVal archivoSql As String, ByVal usuario As String, ByVal clave As String)
        Me.usuario = usuario
        Me.clave = clave
        ' Unlike SQL Server, the data lives only in memory and is rebuilt from the .sql file at
        ' every start.
        db = New SqliteConnection("Data Source=:memory:")
        db.Open()
        Using cmd As New SqliteCommand(File.ReadAllText(archivoSql), db)
            cmd.ExecuteNonQuery()
        End Using
        Escuchar(puerto, AddressOf Sesion)
    End Sub

    Private Sub Sesion(ByVal estado As Object)
        Using cliente As TcpClient = CType(estado, TcpClient), red As NetworkStream = cliente.GetStream()
            Dim tipo As Byte
            Dim datos() As Byte = Leer(red, tipo)
            While datos IsNot Nothing
                Dim respuesta As New MemoryStream
                Dim w As New BinaryWriter(respuesta, Encoding.Unicode)
                Dim seguir As Boolean = True
                ' Any other packet type, RPC requests among them, gets an empty reply message,
                ' whereas SQL Server executes RPC calls.
                Select Case tipo
                    Case 18 ' PRELOGIN: version 15.0, encryption not supported
                        w.Write(New Byte() {0, 0, 11, 0, 6, 1, 0, 17, 0, 1, 255, 15, 0, 0, 0, 0, 0, 2})
                    Case 16 ' LOGIN7
                        seguir = Login(datos, w)
                    Case 1 ' SQL batch, after ALL_HEADERS
                        Dim inicio As Integer = BitConverter.ToInt32(datos, 0)
                        Lote(Encoding.Unicode.GetString(datos, inicio, datos.Length - inicio), w)
                    Case 14 ' transaction manager request, after ALL_HEADERS
                        Transaccion(BitConverter.ToUInt16(datos, BitConverter.ToInt32(datos, 0)), w)
                End Select
                Enviar(red, respuesta.ToArray())
                datos = If(seguir, Leer(red, tipo), Nothing)
            End While
        End Using
    End Sub

    Private Function Leer(ByVal red As Stream, ByRef tipo As Byte) As Byte()
        Dim mensaje As New MemoryStream
        Dim cabecera(7) As Byte
        Do
            If Not LeerTodo(red, cabecera) Then Return Nothing
            tipo = cabecera(0)
            Dim cuerpo((CInt(cabecera(2)) << 8 Or cabecera(3)) - 9) As Byte
            If Not LeerTodo(red, cuerpo) Then Return Nothing
            mensaje.Write(cuerpo, 0, cuerpo.Length)
        Loop Until (cabecera(1) And 1) = 1
        Return mensaje.ToArray()
    End Function

    Private Function LeerTodo(ByVal red As Stream, ByVal buffer() As Byte) As Boolean
        Dim leidos As Integer = 0
        While leidos < buffer.Length
            Dim n As Integer = red.Read(buffer, leidos, buffer.Length - leidos)
            If n = 0 Then Return False
            leidos += n
        End While
        Return True
    End Function

    Private Sub Enviar(ByVal red As Stream, ByVal datos() As Byte)
        Dim pos As Integer = 0
        Do
            Dim n As Integer = Math.Min(4088, datos.Length - pos)
            red.Write(New Byte() {4, If(pos + n = datos.Length, 1, 0), (n + 8) >> 8, (n + 8) And 255, 0, 0, 1, 0}, 0, 8)
            red.Write(datos, pos, n)
            pos += n
        Loop While pos < datos.Length
    End Sub

    Private Function Login(ByVal datos() As Byte, ByVal w As BinaryWriter) As Boolean
        Dim usr As String = Encoding.Unicode.GetString(datos, BitConverter.ToUInt16(datos, 40), BitConverter.ToUInt16(datos, 42) * 2)
        Dim psw(BitConverter.ToUInt16(datos, 46) * 2 - 1) As Byte
        Array.Copy(datos, BitConverter.ToUInt16(datos, 44), psw, 0, psw.Length)
        For i As Integer = 0 To psw.Length - 1 ' MS-TDS: XOR 0xA5, then swap the nibbles
            Dim b As Integer = psw(i) Xor &HA5
            psw(i) = ((b << 4) Or (b >> 4)) And &HFF
        Next
        ' Only user and password are checked; the requested database is ignored, whereas SQL
        ' Server refuses a login to a database it cannot open.
        If usr <> usuario OrElse Encoding.Unicode.GetString(psw) <> clave Then
            ErrorToken(w, 18456, 14, "Login failed for user '" & usr & "'.")
            Done(w, 2, 0)
            Return False
        End If
        Dim nombre As String = "ServidorSql"
        w.Write(CByte(&HAD))
        w.Write(CUShort(10 + nombre.Length * 2))
        w.Write(New Byte() {1, &H74, 0, 0, 4})
        w.Write(CByte(nombre.Length))
        w.Write(nombre.ToCharArray())
        w.Write(New Byte() {15, 0, 0, 0})
        Done(w, 0, 0)
        Return True
    End Function

    Private Sub Lote(ByVal sql As String, ByVal w As BinaryWriter)
        SyncLock db
            Try
                ' The batch text goes to SQLite unchanged, so it must be SQLite syntax; T-SQL such
                ' as TOP or GETDATE() fails here though SQL Server accepts it.
                Using cmd As New SqliteCommand(sql, db), rd As SqliteDataReader = cmd.ExecuteReader()
                    Do
                        If rd.FieldCount > 0 Then
                            Dim tipos(rd.FieldCount - 1) As Byte
                            w.Write(CByte(&H81))
                            w.Write(CUShort(rd.FieldCount))
                            For i As Integer = 0 To rd.FieldCount - 1
                                Select Case Type.GetTypeCode(rd.GetFieldType(i))
                                    Case TypeCode.DateTime : tipos(i) = &H6F
                                    Case TypeCode.Int16, TypeCode.Int32, TypeCode.Int64, TypeCode.Boolean : tipos(i) = &H26
                                    Case TypeCode.Single, TypeCode.Double, TypeCode.Decimal : tipos(i) = &H6D
                                    Case Else : tipos(i) = &HE7
                                End Select
                                w.Write(0UI) ' user type
                                w.Write(CUShort(1)) ' nullable
                                w.Write(tipos(i))
                                If tipos(i) = &HE7 Then w.Write(New Byte() {&H40, &H1F, 9, 4, &HD0, 0, &H34}) Else w.Write(CByte(8))
                                w.Write(CByte(rd.GetName(i).Length))
                                w.Write(rd.GetName(i).ToCharArray())
                            Next
                            Dim filas As Integer = 0
                            While rd.Read()
                                w.Write(CByte(&HD1))
                                For i As Integer = 0 To rd.FieldCount - 1
                                    Valor(w, tipos(i), rd.GetValue(i))
                                Next
                                filas += 1
                            End While
                            Done(w, &H11, filas)
                        End If
                    Loop While rd.NextResult()
                    Done(w, If(rd.RecordsAffected >= 0, &H10, 0), Math.Max(rd.RecordsAffected, 0))
                End Using
            Catch ex As SqliteException
                ' Every SQLite failure is reported as error 50000, class 16, instead of the
                ' specific number SQL Server would give.
                ErrorToken(w, 50000, 16, ex.Message)
                Done(w, 2, 0)
            End Try
        End SyncLock
    End Sub

    Private Sub Valor(ByVal w As BinaryWriter, ByVal tipo As Byte, ByVal v As Object)
        If v Is DBNull.Value Then
            If tipo = &HE7 Then w.Write(UShort.MaxValue) Else w.Write(CByte(0))
            Return
        End If
        Select Case tipo
            Case &H6F ' days since 1900-01-01 and 1/300 seconds
                Dim fecha As Date = CDate(v)
                w.Write(CByte(8))
                w.Write(CInt((fecha.Date - New Date(1900, 1, 1)).TotalDays))
                w.Write(CUInt(fecha.TimeOfDay.TotalMilliseconds * 3 / 10))
            Case &H26
                w.Write(CByte(8))
                w.Write(CLng(v))
            Case &H6D
                w.Write(CByte(8))
                w.Write(CDbl(v))
            Case Else
                Dim texto() As Byte = Encoding.Unicode.GetBytes(Convert.ToString(v))
                w.Write(CUShort(texto.Length))
                w.Write(texto)
        End Select
    End Sub

    Private Sub Transaccion(ByVal pedido As UShort, ByVal w As BinaryWriter)
        Dim tipo As Byte = If(pedido = 5, 8, If(pedido = 7, 9, 10)) ' begin, commit, rollback
        SyncLock db
            If tipo = 8 Then ultimaTransaccion += 1
            ' The transaction runs on the one connection all sessions share, so a BEGIN from one
            ' client also covers the other clients' batches, unlike SQL Server's per-session
            ' transactions.
            Using cmd As New SqliteCommand(If(tipo = 8, "BEGIN", If(tipo = 9, "COMMIT", "ROLLBACK")), db)
                cmd.ExecuteNonQuery()
            End Using
        End SyncLock
        w.Write(CByte(&HE3))
        w.Write(CUShort(11))
        w.Write(tipo)
        If tipo = 8 Then w.Write(CByte(8)) : w.Write(ultimaTransaccion) : w.Write(CByte(0))
        If tipo <> 8 Then w.Write(CByte(0)) : w.Write(CByte(8)) : w.Write(ultimaTransaccion)
        Done(w, 0, 0)
    End Sub

    Private Sub ErrorToken(ByVal w As BinaryWriter, ByVal numero As Integer, ByVal clase As Byte, ByVal mensaje As String)
        w.Write(CByte(&HAA))
        w.Write(CUShort(14 + mensaje.Length * 2))
        w.Write(numero)
        w.Write(New Byte() {1, clase})
        w.Write(CUShort(mensaje.Length))
        w.Write(mensaje.ToCharArray())
        w.Write(New Byte() {0, 0, 0, 0, 0, 0})
    End Sub

    Private Sub Done(ByVal w As BinaryWriter, ByVal estado As Integer, ByVal filas As Long)
        w.Write(CByte(&HFD))
        w.Write(CUShort(estado))
        w.Write(CUShort(0))
        w.Write(filas)
    End Sub
End Class
