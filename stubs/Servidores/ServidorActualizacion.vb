' Stand-in for the vendor's update server and licence registry: an HTTP proxy on 127.0.0.1 that answers
' for both vendor hosts. empresas.aspx refuses every NIT (empty body); <NIT>/files.aspx lists the files
' of datos/<NIT> (name,length,md5 separated by Chr(13), empresas.xml first); <NIT>/<file> serves the
' file (GET and HEAD); anything else is 404.
Public Class ServidorActualizacion
    Private ReadOnly datos As String

    Public Sub New(ByVal puerto As Integer, ByVal datos As String)
        Me.datos = datos
        Escuchar(puerto, AddressOf Responder)
    End Sub

    Private Sub Responder(ByVal estado As Object)
        Using cliente As TcpClient = CType(estado, TcpClient), red As NetworkStream = cliente.GetStream()
            Dim lector As New StreamReader(red, Encoding.ASCII)
            Dim pedido() As String = lector.ReadLine().Split(" "c)
            ' Headers are read up to the blank line and discarded, and any request body is never
            ' read, so each connection answers one request only, which the Connection: close
            ' header tells the client.
            While lector.ReadLine() <> ""
            End While
            Dim cuerpo() As Byte = Contenido(New Uri(New Uri("http://localhost/"), pedido(1)))
            Dim cabecera As String = If(cuerpo Is Nothing, "HTTP/1.1 404 Not Found", "HTTP/1.1 200 OK") & vbCrLf &
                "Content-Length: " & If(cuerpo Is Nothing, 0, cuerpo.Length) & vbCrLf & "Connection: close" & vbCrLf & vbCrLf
            red.Write(Encoding.ASCII.GetBytes(cabecera), 0, cabecera.Length)
            If cuerpo IsNot Nothing AndAlso pedido(0) <> "HEAD" Then red.Write(cuerpo, 0, cuerpo.Length)
        End Using
    End Sub

    Private Function Contenido(ByVal url As Uri) As Byte()
        Dim partes() As String = url.AbsolutePath.Trim("/"c).Split("/"c)
        If partes(0) <> "update" Then Return Nothing
        If partes.Length = 2 AndAlso partes(1).ToLower = "empresas.aspx" Then Return New Byte() {}
        If partes.Length <> 3 OrElse Not Directory.Exists(Path.Combine(datos, partes(1))) Then Return Nothing
        Dim carpeta As String = Path.Combine(datos, partes(1))
        If partes(2).ToLower = "files.aspx" Then
            Dim lineas As New List(Of String)
            For Each archivo As String In Directory.GetFiles(carpeta).OrderBy(Function(a) Path.GetFileName(a) <> "empresas.xml")
                Dim bytes() As Byte = File.ReadAllBytes(archivo)
                Dim md5 As String = BitConverter.ToString(Security.Cryptography.MD5.Create().ComputeHash(bytes)).Replace("-", "")
                lineas.Add(Path.GetFileName(archivo) & "," & bytes.Length & "," & md5)
            Next
            Return Encoding.ASCII.GetBytes(String.Join(Chr(13), lineas))
        End If
        Dim ruta As String = Path.Combine(carpeta, partes(2))
        Return If(File.Exists(ruta), File.ReadAllBytes(ruta), Nothing)
    End Function
End Class
