Imports System.IO
Imports System.Xml.Serialization
Imports System.Reflection
Imports System.Text
Imports System.Security.Cryptography
Imports System.Data.SqlClient

''' <summary>
''' Holds the program's shared session state and helpers, reached through module-level members.
''' dbRemote is the cgSesion that abreConexion closes and reopens, and conxSQLserver records whether
''' that reopen succeeded; cgSesion.onStateChange clears the flag when the connection leaves Open.
''' NewConnection decrypts connection-string credentials with Decrypt, whose DES key GetKey derives
''' from a variador value. It also fills getFechaActual, sqlGetSvrTime and nomEmpresa for later
''' query text. Errors are reported through MessageBox wrappers that return the DialogResult as an
''' Integer, and cgLog keeps an in-memory table of timed SQL entries.
''' </summary>
Module General
    ''' <summary>
    ''' Must hold a session before abreConexion or reconectar runs; when it is Nothing, the Close
    ''' call in abreConexion throws, and abreConexion catches that and reports it.
    ''' </summary>
    Public dbRemote As cgSesion
    Public nomEmpresa As String = ""
    ''' <summary>
    ''' NewConnection looks rows up with Rows.Find, so this table needs a primary key on the
    ''' configuration id, and its rows need conString, sw1, sw2, sw3, TipoConexion and nomEmpresa
    ''' columns.
    ''' </summary>
    Public dtEmpresa As DataTable
    Public conxSQLserver As Boolean = False

    ''' <summary>
    ''' NewConnection fills this and sqlGetSvrTime with SQL Server expressions for the server's
    ''' current time.
    ''' </summary>
    Public getFechaActual As String = ""
    Public sqlGetSvrTime As String = ""
    ''' <summary>
    ''' LIKE wildcards for exactly one character and for any run of characters.
    ''' </summary>
    Public sqlLikeCaracter As String = "_"
    Public sqlLikeMultiple As String = "%"

    ''' <summary>
    ''' ShowExMessage splits stack traces on this carriage return.
    ''' </summary>
    Public ch13 As Char = ControlChars.Cr
    Public cgCrLf As String = System.Environment.NewLine

    ''' <summary>
    ''' Base64-decodes tb and decrypts it with DES, using the key GetKey derives from variador and
    ''' the fixed IV. The caller must pass the same variador that was used to encrypt; NewConnection
    ''' uses 1, 2 and 3 for the three credential fields.
    ''' </summary>
    Friend Function Decrypt(ByVal tb As String, ByVal variador As Integer) As String
        Dim ki() As Byte = GetKey(variador)
        Dim des As New DESCryptoServiceProvider
        Dim inputByteArray() As Byte
        ' This runs outside the Try, so malformed Base64 throws FormatException to the caller
        ' instead of showing the message.
        inputByteArray = Convert.FromBase64String(tb)
        Dim ms As New IO.MemoryStream(inputByteArray)

        des.Key = ki
        des.IV = GetIV()
        Dim cs As New CryptoStream(ms, des.CreateDecryptor, CryptoStreamMode.Read)
        Dim sr As New StreamReader(cs)
        Dim x As String = ""
        Try
            ' Only the first line of the plaintext is returned. A wrong key or corrupt data makes
            ' the read throw, so the message is shown and the empty string is returned.
            x = sr.ReadLine
            sr.Close()
            cs.Close()
            ms.Close()
        Catch
            ShowMsg("Error en datos encriptados en Base de Datos")
        End Try
        Return x
    End Function
    ''' <summary>
    ''' Each byte depends on variador, except key(5). Results must stay within 0..255, or the
    ''' conversion to Byte throws OverflowException; for example, key(4) goes negative once variador
    ''' exceeds 39.
    ''' </summary>
    Private Function GetKey(ByVal variador As Integer) As Byte()
        Dim key(7) As Byte
        key(0) = 195 - (2 * variador)
        key(1) = 201 - variador
        ' Here and in key(6), "/" yields a Double, and storing it in a Byte rounds to the nearest
        ' integer, with ties going to the even value.
        key(2) = 141 + (variador / 2)
        key(3) = 238 - (5 * variador)
        key(4) = 118 - (3 * variador)
        key(5) = 179
        key(6) = 108 + (variador / 3)
        key(7) = 7 + (4 * variador)

        Return key
    End Function
    ''' <summary>
    ''' Returns the same bytes on every call, so only variador changes the key from one field to the
    ''' next.
    ''' </summary>
    Private Function GetIV() As Byte()
        Dim iv(7) As Byte
        iv(0) = 30
        iv(1) = 185
        iv(2) = 3
        iv(3) = 73
        iv(4) = 26
        iv(5) = 247
        iv(6) = 159
        iv(7) = 124

        Return iv
    End Function
    ''' <summary>
    ''' Sets a public property by name through reflection. It returns False when f is Nothing or has
    ''' no property of that name, and True after the value is set.
    ''' </summary>
    Public Function SetPropiedad(ByVal f As Object, ByVal propiedad As String, ByVal valor As Object) As Boolean
        Dim pInfo As PropertyInfo
        If f IsNot Nothing Then
            pInfo = f.GetType.GetProperty(propiedad)
            If pInfo IsNot Nothing Then
                ' Convert.ChangeType throws when the value cannot become the property's type, such
                ' as a non-numeric string for an Integer property; that exception reaches the
                ' caller.
                valor = Convert.ChangeType(valor, pInfo.PropertyType)
                pInfo.SetValue(f, valor, Nothing)
                Return True
            End If
        End If
        Return False
    End Function
    <System.Diagnostics.DebuggerNonUserCode()> _
  Public Function TryNull(Of T)(ByVal obj As Object, ByVal DefaultValue As T) As T

        If obj Is DBNull.Value OrElse obj Is Nothing Then
            Return DefaultValue
        End If

        Try
            Return CType(obj, T)
        Catch ex As Exception
            Return DefaultValue
        End Try

    End Function
    ''' <summary>
    ''' Builds an error text from the exception and shows it through ShowErrorMessage.
    ''' </summary>
    Function ShowExMessage(ByVal ex As Exception, Optional ByVal texto As String = "") As Integer
        Dim msg As String = ex.Message
        ' The inner exception's message replaces the outer one, rather than being added to it.
        If ex.InnerException IsNot Nothing Then
            msg = ex.InnerException.Message
        End If
        Dim lineas() As String = ex.StackTrace.Split(New Char() {ch13})
        Dim i As Int32
        ' Only the first stack-trace line containing "fenvaNex" is appended, after two carriage
        ' returns.
        For i = 0 To lineas.Length - 1
            If lineas(i).Contains("fenvaNex") Then
                msg &= ch13 & ch13 & lineas(i)
                Exit For
            End If
        Next
        ' The caller's text goes above the exception text, on its own line.
        If texto <> "" Then
            msg = texto & cgCrLf & msg
        End If
        Return ShowErrorMessage(msg)
    End Function
    ''' <summary>
    ''' botones and icono take Integer values of the MessageBoxButtons and MessageBoxIcon enums,
    ''' cast back before display.
    ''' </summary>
    Function ShowErrorMessage(ByVal texto As String, Optional ByVal titulo As String = "Error", Optional ByVal botones As Integer = MessageBoxButtons.OK, Optional ByVal icono As Integer = MessageBoxIcon.Error) As Integer
        Dim r As DialogResult = MessageBox.Show(texto, titulo, CType(botones, MessageBoxButtons), CType(icono, MessageBoxIcon))
        Return r
    End Function
    ''' <summary>
    ''' frm becomes the owner window of the dialog; when it is left as Nothing, the box has no
    ''' owner.
    ''' </summary>
    Function ShowMsg(ByVal text As String, Optional ByRef frm As Form = Nothing) As Integer

        Dim r As DialogResult = MessageBox.Show(frm, text, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Return r
    End Function
    Function ShowMsg(ByVal texto As String, ByVal titulo As String, ByVal botones As Integer) As Integer
        Dim r As DialogResult = MessageBox.Show(texto, titulo, CType(botones, MessageBoxButtons))
        Return r
    End Function
    Function ShowMsg(ByVal texto As String, ByVal titulo As String, ByVal botones As Integer, ByVal icono As Integer) As Integer
        Dim r As DialogResult = MessageBox.Show(texto, titulo, CType(botones, MessageBoxButtons), CType(icono, MessageBoxIcon))
        Return r
    End Function
    ''' <summary>
    ''' Returns the deserialized object, or Nothing when the file is missing or any exception is
    ''' caught.
    ''' </summary>
    Function desSerializarXml(ByVal ruta As String, ByVal tipo As System.Type) As Object
        Dim r As Object = Nothing
        If File.Exists(ruta) Then
            Dim x As New XmlSerializer(tipo)
            Try
                Using archivo As New FileStream(ruta, FileMode.Open, FileAccess.Read)
                    r = x.Deserialize(archivo)
                End Using
            Catch ex As System.Xml.XmlException
                ShowMsg("Error en el Archivo XML" & System.Environment.NewLine & ex.ToString)
                ' Deleting the file means the next call finds no file and returns Nothing.
                File.Delete(ruta)
            Catch ex As System.IO.FileLoadException
                ShowMsg("Error al cargar el archivo")
            Catch ex As System.Runtime.Serialization.SerializationException
                ShowMsg("Objeto en formato erróneo" & System.Environment.NewLine & ex.ToString)
            Catch ex As Exception
                ShowMsg("Error" & System.Environment.NewLine & ex.ToString)
            End Try
        End If

        Return r
    End Function
    ''' <summary>
    ''' Returns True and sets conxSQLserver only when the reopen succeeds; any failure clears the
    ''' flag and shows the full exception text.
    ''' </summary>
    Function abreConexion() As Boolean
        Try
            ' Closing first lets Open run from any state; cgSesion.Close skips the call when the
            ' connection is already closed.
            dbRemote.Close()
            dbRemote.Open()
            conxSQLserver = True
            Return True
        Catch ex As Exception
            conxSQLserver = False
            ShowMsg("Error: " & ex.ToString)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Reads the whole file into memory and returns its MD5 as uppercase hex. The 16 hash bytes
    ''' become 32 characters, e.g. a byte of 10 gives "0A".
    ''' </summary>
    Public Function MD5Hash(ByVal nomFile As String) As String
        Dim inputBytes() As Byte = IO.File.ReadAllBytes(nomFile)

        Dim md5Prov As MD5 = MD5.Create()
        Dim hash() As Byte = md5Prov.ComputeHash(inputBytes)

        Dim sb As New StringBuilder()
        For i As Integer = 0 To hash.Length - 1
            sb.Append(hash(i).ToString("X2"))
        Next

        Return sb.ToString()
    End Function

End Module


''' <summary>
''' Wraps one DbConnection built from a dtEmpresa row. It creates commands and adapters bound to it,
''' tracks the single current transaction, and forwards the connection's StateChange events.
''' </summary>
Public Class cgSesion
    Public ReadOnly Property tipoDB As Type
        Get
            Return conexion.GetType()
        End Get
    End Property
    ''' <summary>
    ''' WithEvents lets onStateChange handle this connection's StateChange event; the handler moves
    ''' with each new assignment.
    ''' </summary>
    Private WithEvents conexion As System.Data.Common.DbConnection
    Dim _pkl As String
    Dim ku As String = "cdFA"
    Public idUsuario As Integer
    Private _esLoginConected As Boolean = False
    ''' <summary>
    ''' Only one transaction is tracked at a time. Calling BeginTransaction again replaces the
    ''' reference without ending the earlier one.
    ''' </summary>
    Private _objTransac As System.Data.Common.DbTransaction = Nothing
    Private _isTransacComplete As Boolean = False

    '
    '****************************************************************************************
    'Implementa un objeto Transaccion que permite abrir una transaccion desde una instancia
    'Peremite hacer COMMIT o ROLLBACK desde cualquier parte de la aplicacion.
    'Guarda en una propiedad el estado de la transaccion en curso (Terminada o Abierta)
    '
    Public Function NewDataAdapter(ByVal selectCommand As String) As System.Data.Common.DbDataAdapter
        ' Nothing is returned when the session has no connection or the connection is not a
        ' SqlConnection.
        If conexion Is Nothing Then
            Return Nothing
        End If

        ' Select Case compares Type objects, so only the exact SqlConnection type matches, not a
        ' derived type.
        Select Case conexion.GetType
            Case GetType(SqlClient.SqlConnection)
                Return New SqlClient.SqlDataAdapter(selectCommand, CType(conexion, SqlClient.SqlConnection))
        End Select

        Return Nothing
    End Function
    Public Function NewCommand(ByVal texto As String, Optional ByVal transaccion As System.Data.Common.DbTransaction = Nothing) As System.Data.Common.DbCommand
        If conexion Is Nothing Then _
        Return Nothing

        Select Case conexion.GetType
            Case GetType(SqlClient.SqlConnection)
                ' A Nothing transaction casts to Nothing, giving a command with no transaction.
                Return New SqlClient.SqlCommand(texto, CType(conexion, SqlClient.SqlConnection), CType(transaccion, SqlClient.SqlTransaction))
            Case Else
                ' Any other provider gets a command from its own CreateCommand, which keeps the
                ' command on that connection.
                Dim comnd As System.Data.Common.DbCommand = conexion.CreateCommand
                comnd.CommandText = texto
                comnd.Transaction = transaccion
                Return comnd
        End Select
    End Function
    ''' <summary>
    ''' ADO.NET requires the connection to be open before a transaction can begin.
    ''' </summary>
    Public Function BeginTransaction() As System.Data.Common.DbTransaction
        _objTransac = conexion.BeginTransaction()
        _isTransacComplete = False
        Return _objTransac
    End Function
    Public Sub Commit()
        ' Requires an earlier BeginTransaction; after the commit, the stored transaction is
        ' disposed and cleared.
        _objTransac.Commit()
        _isTransacComplete = True
        _objTransac.Dispose()
        _objTransac = Nothing
    End Sub
    Public Sub Rollback()
        If Not _objTransac Is Nothing Then
            ' A transaction whose Connection is Nothing has already been committed or rolled back,
            ' so Rollback is only called while it is still live.
            If Not _objTransac.Connection Is Nothing Then
                _objTransac.Rollback()
            End If
            _objTransac.Dispose()
            _objTransac = Nothing
        End If
        ' The transaction is marked complete even when none was open.
        _isTransacComplete = True
    End Sub
    Public Function dbTransaction() As System.Data.Common.DbTransaction
        Return _objTransac
    End Function
    Public Function isTransacComplete() As Boolean
        Return _isTransacComplete
    End Function
    Public Sub SetConnection(ByVal cmdSQL As System.Data.Common.DbCommand)
        ' Reattaches a command built elsewhere to this session's connection.
        If cmdSQL.Connection IsNot conexion Then
            cmdSQL.Connection = conexion
        End If
    End Sub
    '
    '****************************************************************************************
    Public ReadOnly Property esLoginConected() As Boolean
        Get
            Return _esLoginConected
        End Get
    End Property
    Public Sub Close()
        If conexion.State <> ConnectionState.Closed Then
            conexion.Close()
        End If
    End Sub
    Public Sub Open()
        conexion.Open()
    End Sub
    ''' <summary>
    ''' Shared, so the count covers reconnections from every cgSesion instance.
    ''' </summary>
    Private Shared _reconecciones As Integer = 0
    ''' <summary>
    ''' Acts on General.dbRemote rather than on this instance. It throws when the user cancels, when
    ''' there is no login, or when the reopen fails.
    ''' </summary>
    Public Sub reconectar()
        ' Keeps asking with Retry and Cancel until the network is available; Cancel turns into an
        ' exception.
        While Not My.Computer.Network.IsAvailable
            If MessageBox.Show("No hay conexion de Red", "Sin Conexión", MessageBoxButtons.RetryCancel, MessageBoxIcon.Error) = Windows.Forms.DialogResult.Cancel Then
                Throw New Exception("No hay conexion de Red")
            End If
        End While

        If esLoginConected Then
            _reconecciones += 1
            Try
                If Not General.abreConexion() Then Throw New Exception("No hay conexión con el Servidor")
                ' Assigning nomUser to itself reruns its setter, which stamps the user name onto
                ' the reopened connection.
                General.dbRemote.nomUser = General.dbRemote.nomUser
            Catch ex As Exception
                Dim msg As String = "ERROR al reconectar:" & ex.Message
                Throw New Exception(msg)
            End Try
        Else
            Throw New Exception("No se puede reconectar sin Login")
        End If
    End Sub

    ''' <summary>
    ''' Builds the connection for configuration id from dtEmpresa. It also sets getFechaActual,
    ''' sqlGetSvrTime and nomEmpresa as side effects.
    ''' </summary>
    Private Function NewConnection(ByVal id As Integer) As System.Data.Common.DbConnection
        Dim cnx As System.Data.Common.DbConnection
        Dim f As DataRow = General.dtEmpresa.Rows.Find(id)
        If f Is Nothing Then
            General.ShowMsg("Registro de configuración " & id & " no encontrado.")
            End
        End If
        Dim connectionString As String = f("conString").ToString
        Dim tipoConecc As Int32
        ' An empty conString yields no connection, but nomEmpresa is still set below.
        If connectionString <> "" Then
            If f("sw1").ToString <> "" Then
                ' The placeholders [@usr], [@psw] and [@ds1] are replaced with sw1, sw2 and sw3,
                ' each decrypted with its own variador of 1, 2 or 3; an empty field leaves its
                ' placeholder untouched.
                connectionString = connectionString.Replace("[@usr]", General.Decrypt(f("sw1").ToString, 1))
            End If
            If f("sw2").ToString <> "" Then
                connectionString = connectionString.Replace("[@psw]", General.Decrypt(f("sw2").ToString, 2))
            End If
            If f("sw3").ToString <> "" Then
                connectionString = connectionString.Replace("[@ds1]", General.Decrypt(f("sw3").ToString, 3))
            End If

            tipoConecc = TryNull(Of Int32)(f("TipoConexion"), -1)
            ' Every TipoConexion value, including the -1 default, falls to Case Else and gets a
            ' SqlConnection.
            Select Case tipoConecc
                Case Else
                    General.getFechaActual = "GetDate()"
                    General.sqlGetSvrTime = "SELECT GetDate()"
                    cnx = New SqlConnection(connectionString)
            End Select
        Else
            cnx = Nothing
        End If
        General.nomEmpresa = f("nomEmpresa").ToString
        Return cnx
    End Function

    ''' <summary>
    ''' The setter prefixes the name with "#" when the login is connected and with "?" otherwise.
    ''' When the connection is Nothing or has no public User property, SetPropiedad returns False
    ''' and the setter ignores it.
    ''' </summary>
    Public Property nomUser() As String
        Get
            Return _nomUser
        End Get
        Set(ByVal value As String)
            _nomUser = value
            If _esLoginConected Then
                SetPropiedad(conexion, "User", "#" & _nomUser)
            Else
                SetPropiedad(conexion, "User", "?" & _nomUser)
            End If
        End Set
    End Property
    Public ReadOnly Property State() As ConnectionState
        Get
            Return conexion.State
        End Get
    End Property
    Public Function esOpen() As Boolean
        Return conexion.State = ConnectionState.Open
    End Function
    Private _nomUser As String
    Public Event StateChange(ByVal sender As Object, ByVal e As System.Data.StateChangeEventArgs)
    ''' <summary>
    ''' Clears General.conxSQLserver whenever the connection enters any state other than Open, then
    ''' re-raises the event with this session as sender.
    ''' </summary>
    Public Sub onStateChange(ByVal senderC As Object, ByVal e As System.Data.StateChangeEventArgs) Handles conexion.StateChange

        If e.CurrentState <> ConnectionState.Open AndAlso General.conxSQLserver Then
            General.conxSQLserver = False
        End If

        RaiseEvent StateChange(Me, e)
    End Sub

    Public Sub New(ByVal idCnx As Integer)
        ' conexion is Nothing when the configuration row has an empty conString; in that case
        ' tipoDB, State, Open and Close throw.
        conexion = NewConnection(idCnx)

    End Sub
End Class
''' <summary>
''' Keeps an in-memory log of SQL statements. The row that add returns is later passed to registro
''' to fill in its duration and row count.
''' </summary>
Public Class cgLog
    Dim dt As New DataTable
    Public Function add(ByVal origen As String, ByVal tipo As String, ByVal sql As String) As DataRow
        ' The values follow the column order set in New; -1 marks duracion and registros until
        ' registro fills them.
        Dim dr As DataRow = dt.Rows.Add(origen, tipo, -1, -1, sql, Date.Now)
        Return dr
    End Function
    Public Function ver() As DataTable
        Return dt
    End Function
    ''' <summary>
    ''' Always returns True. The Double arguments are converted to the Int32 columns when stored.
    ''' </summary>
    Public Function registro(ByVal drLog As DataRow, ByVal duracion As Double, ByVal registros As Double) As Boolean
        drLog("duracion") = duracion
        drLog("registros") = registros
        Return True
    End Function

    Public Sub New()
        With dt
            .Columns.Add("origen", GetType(String))
            .Columns.Add("tipo", GetType(String))
            .Columns.Add("duracion", GetType(Int32))
            .Columns.Add("registros", GetType(Int32))
            .Columns.Add("sql", GetType(String))
            .Columns.Add("creado", GetType(Date))
        End With
    End Sub
End Class
