Option Strict On
Imports System.IO
Imports System.Net.WebRequest
Imports System.Net
Imports System.Threading
Imports System.ComponentModel

Public Class frmUpdate
    ''' <summary>
    ''' Fallback base address for the update server. chkEmpresa switches urlUpdate to this value
    ''' after its first failure. Once the two are equal, a further failure stops the retries.
    ''' </summary>
    Public Shared urlUpdate2 As String = "http://www.vendor.example/update/"
    ''' <summary>
    ''' Primary base address. The value of empresa and a file name are appended to it to build the
    ''' manifest and download URLs.
    ''' </summary>
    Public Shared urlUpdate As String = "http://updates.vendor.example/update/"
    ''' <summary>
    ''' Holds the first line of licencia.txt. chkEmpresa uses it as a path segment in every server
    ''' URL, so it must be set by frmUpdate_Load before Carga runs.
    ''' </summary>
    Dim empresa As String

    ''' <summary>
    ''' llenarTabla raises this counter while a fill is in progress and lowers it afterwards, so it
    ''' returns to its previous value whether the fill succeeds directly or through a retry.
    ''' </summary>
    Public esDataAdapterFilling As Integer 'Indica un proceso de carga en el data-adapter
    Public WithEvents daRemote As Common.DbDataAdapter
    Public WithEvents cmdSQL As Common.DbCommand

    Public miLog As cgLog = New cgLog
    Public dirPath As String = ""

    ''' <summary>
    ''' Set by the completion handler and by OnClosing. The wait loop in down polls it, so it is the
    ''' only signal that ends that loop.
    ''' </summary>
    Private downloadEnded As Boolean
    ''' <summary>
    ''' Declared WithEvents so that the completion and progress handlers below are wired to the
    ''' asynchronous download started in down.
    ''' </summary>
    Private WithEvents myWebClient As WebClient = New WebClient

    '-----------------------

    Private Sub frmUpdate_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' The licence file is looked up in the current working directory, not in the executable's
        ' folder, so the result depends on how the process was started.
        Dim empresaFile As String = Directory.GetCurrentDirectory & "\licencia.txt"

        If Not File.Exists(empresaFile) Then
            Licencia.ShowDialog()
            ' If the licence dialog does not report success, End stops the whole process at once,
            ' before the form is shown.
            If Not Licencia.succeed Then End
        End If

        empresa = System.IO.File.ReadAllLines(empresaFile)(0)
        Me.Text = "Actualizar " & empresa
    End Sub

    ''' <summary>
    ''' Runs on Shown rather than Load, so the form is already visible and each label refresh shows
    ''' the progress while this long synchronous routine works.
    ''' </summary>
    Private Sub Carga(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Shown
        ' The version label adds the executable's last write time as day.month.year:hour, for
        ' example 05.03.24:14.
        lblVersion.Text = "Versión " & My.Application.Info.Version.ToString & " - " & (New FileInfo(Application.ExecutablePath)).LastWriteTime.ToString("dd.MM.yy:HH")
        Me.Refresh()

        ' Copia los archivos de actualizacion fenvaNexERP.exe.dtf 

        lblInfo.Text = "Copiando fenvaNexERP.exe ..."
        lblInfo.Refresh()

        Try

            dirPath = My.Application.Info.DirectoryPath

            'Proceso llamador : run.exe + " /r " + nomApp ';
            Dim args() As String = System.Environment.GetCommandLineArgs
            ' The first argument packs a two-character option with a name, for example "u:app.exe"
            ' gives option "u:" and nomApp "app.exe". For "/r", "/a" and "/c" the option is the
            ' whole argument, so the remaining values come from args(2) and args(3).
            If args.Length > 1 Then
                Dim arg As String = args(1)
                Dim opcion As String = arg.Substring(0, 2).ToLower
                Dim nomApp As String = arg.Substring(2)

                Select Case opcion
                    Case "u:"
                        Dim ret As Integer = 0
                        ' Each failed attempt waits 200 ms while pumping messages. When ret passes
                        ' 10 (the 11th failure) the counter resets and the user is asked whether
                        ' to keep trying. Answering No leaves the loop, and the application is
                        ' still started.
                        While Not aplicarDtf(nomApp & ".dtf")
                            My.Application.DoEvents()
                            Thread.Sleep(200)
                            ret = ret + 1
                            If ret > 10 Then
                                ret = 0
                                If ShowMsg("Reintentar ?", "", MsgBoxStyle.YesNo) = MsgBoxResult.No Then Exit While
                            End If
                        End While

                        Process.Start(dirPath & "\" & nomApp)
                        AppExit()
                    ' Same retry loop as "u:", but the executable name is taken from args(2) and
                    ' the user is asked after every 4th failure (ret > 3).
                    Case "/r"
                        Dim ret As Integer = 0
                        Dim nomEje As String = args(2)
                        While Not aplicarDtf(nomEje & ".dtf")
                            My.Application.DoEvents()
                            Thread.Sleep(200)
                            ret = ret + 1

                            If ret > 3 Then
                                ret = 0
                                If ShowMsg("Reintentar ?", "", MsgBoxStyle.YesNo) = MsgBoxResult.No Then Exit While
                            End If

                        End While

                        Dim AppArgs As String = ""
                        ' Only args(3) is forwarded to the relaunched program, so any later
                        ' arguments are dropped.
                        If args.Length > 3 Then AppArgs = args(3)
                        Process.Start(dirPath & "\" & nomEje, AppArgs)
                        AppExit()

                        '--------------------------------------------

                    Case "/a" ' Ejecuta la ruta de arg con la opcion RunAs | asi: /a c:\temp\run.exe [args]
                        ' With shell execute and the "runas" verb, Windows starts the target
                        ' elevated and shows its consent prompt.
                        Dim rutaEje As String = args(2)
                        Dim AppArgs As String = ""
                        If args.Length > 3 Then AppArgs = args(3)

                        Dim info As New ProcessStartInfo
                        info.UseShellExecute = True
                        info.FileName = rutaEje
                        info.Arguments = AppArgs
                        info.Verb = "runas"
                        Process.Start(info)
                        AppExit()
                        '--------------------------------------------

                    Case "/c" ' Copia de una ruta hacia otra  si: /c c:\temp\run.exe d:\temp\
                        ' Example: "/c c:\temp\run.exe d:\temp\" appends the source file name to
                        ' the trailing-backslash destination, giving d:\temp\run.exe.
                        ' crearDirectorio then builds the missing folders before the copy
                        ' overwrites any existing file.
                        Dim dirOrig As String = args(2)
                        Dim dirDest As String = args(3)
                        If dirDest.EndsWith("\") Then dirDest &= dirOrig.Substring(dirOrig.LastIndexOfAny("\/".ToCharArray) + 1)

                        crearDirectorio(dirDest)

                        File.Copy(dirOrig, dirDest, True)

                        AppExit()
                End Select
            End If


            '-------------------------------------------

            chkEmpresa()

            ' GetFiles returns full paths, so aplicarDtf receives absolute names here, unlike the
            ' relative names built in the command-line modes.
            For Each archivoDtf As String In Directory.GetFiles(dirPath, "*.dtf")
                aplicarDtf(archivoDtf)
            Next


            ' empresas.xml is resolved against the current directory. chkEmpresa must have
            ' downloaded or verified it first, and its first row supplies idEmpresa for the
            ' database session.
            Dim NomFile As String = "empresas.xml"
            If Not File.Exists(NomFile) Then Throw New Exception("No fue posible descargar el archivo " & NomFile)
            dtEmpresa = CType(desSerializarXml(NomFile, GetType(DataTable)), DataTable)
            dbRemote = New cgSesion(CInt(dtEmpresa.Rows(0).Item("idEmpresa")))
            dbRemote.Open()

            ' Must be True before llenarTabla runs below, or that call would take its reconnect
            ' branch.
            conxSQLserver = True

            CreateShortCut(dirPath, Application.ExecutablePath, "fenvaNex " & General.nomEmpresa)

            Dim dtUpdate As DataTable = New DataTable
            ' Each Version row gives a file name (nomArchivo), the server timestamp (fecha) and a
            ' download address (source).
            llenarTabla("SELECT * FROM Version;", dtUpdate, True)

            For Each row As DataRow In dtUpdate.Rows
                Dim LocalFile As String = dirPath & "\" & row.Item("nomArchivo").ToString

                ' Zero-length local files are deleted so that they count as missing. For a missing
                ' file, GetLastWriteTimeUtc returns the year 1601, so the difference below is
                ' negative and the file is downloaded.
                If Not File.Exists(LocalFile) Then
                ElseIf My.Computer.FileSystem.GetFileInfo(LocalFile).Length = 0 Then
                    File.Delete(LocalFile)
                End If

                Dim utc As Date = File.GetLastWriteTimeUtc(LocalFile)
                ' Example: local write time 10:00 and fecha 10:05 give utcDif -300, so the file is
                ' downloaded. down stamps the file with fecha, so on the next run the difference
                ' is 0 and the file is skipped.
                Dim utcDif As Long = CLng(utc.Subtract(CDate(row.Item("fecha"))).TotalSeconds)
                If utcDif < 0 Then down(row.Item("source").ToString, LocalFile, CDate(row.Item("fecha")))
            Next

            lblWait.Text = "Actualizacion Finalizada !"
            lblInfo.Visible = False

            ' "/NoVerb" anywhere on the command line ends the process after updating without
            ' starting the main executable.
            If Array.IndexOf(System.Environment.GetCommandLineArgs, "/NoVerb") <> -1 Then AppExit()

            If File.Exists(dirPath & "\fenvaNexERP.exe") Then
                Process.Start(dirPath & "\fenvaNexERP.exe")
                AppExit()
            Else
                lblWait.Text = "Error"
                lblInfo.Text = "Archivo no encontrado: " & dirPath & "\fenvaNexERP.exe"
                lblInfo.Visible = True
            End If

        Catch ex As Exception
            lblWait.Text = "Error "
            lblInfo.Text = ex.Message
            ShowExMessage(ex, "")
        End Try
    End Sub


    Function aplicarDtf(ByVal archivoDtf As String) As Boolean
        If File.Exists(archivoDtf) Then
            ' Removes the four-character ".dtf" suffix to get the target file that the pending
            ' copy replaces.
            Dim nomFile As String = archivoDtf.Substring(0, archivoDtf.Length - 4)

            ' A pending copy of this updater's own executable is never applied here. The method
            ' returns True and leaves the .dtf file in place.
            If nomFile <> Application.ExecutablePath Then

                ' The manifest arrays must be loaded before the lookup. If chkEmpresa fails, they
                ' may still be unset.
                If Not empresaChecked Then chkEmpresa()
                Dim archivo As String = nomFile.Substring(nomFile.LastIndexOfAny("\/".ToCharArray) + 1).ToLower
                Dim nf As Integer = Array.IndexOf(vArchivo_nom, archivo)

                ' Files not listed in the manifest are left alone, yet the method still returns
                ' True.
                If nf >= 0 Then
                    Dim fileSize As Long = My.Computer.FileSystem.GetFileInfo(archivoDtf).Length
                    ' Sizes are compared as strings against the manifest text, for example "2048"
                    ' against 2048.ToString. A mismatch means an incomplete file, so it is deleted
                    ' and False lets the caller's loop retry.
                    If vArchivo_len(nf) <> fileSize.ToString Then

                        File.Delete(archivoDtf)
                        Return False
                    End If

                    ' The old file is kept as .bak before it is overwritten. Any copy or delete
                    ' failure returns False, so the retry loops in Carga try again later.
                    Try
                        If File.Exists(nomFile) Then File.Copy(nomFile, nomFile & ".bak", True)
                        File.Copy(archivoDtf, nomFile, True)
                        File.Delete(archivoDtf)
                    Catch ex As Exception
                        Return False
                    End Try
                End If

            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Parallel arrays indexed by manifest line: lowercased name, size text and MD5 text. Lines
    ''' with an empty name leave Nothing at their index.
    ''' </summary>
    Dim vArchivo_nom() As String
    Dim vArchivo_len() As String
    Dim vArchivo_md5() As String
    ''' <summary>
    ''' Set only after empresas.xml is confirmed present. aplicarDtf calls chkEmpresa again while
    ''' this is False.
    ''' </summary>
    Dim empresaChecked As Boolean = False

    Sub chkEmpresa()

        lblInfo.Text = "Conectando al servidor de actualización ..."
        lblInfo.Refresh()

        Try
            ' The manifest is split on ch13 into lines of the form "name,size,md5". Missing fields
            ' stay Nothing.
            Dim vDatos() As String = myWebClient.DownloadString(New Uri(urlUpdate & empresa & "/files.aspx")).Split(ch13)

            ReDim vArchivo_nom(vDatos.Length - 1)
            ReDim vArchivo_len(vDatos.Length - 1)
            ReDim vArchivo_md5(vDatos.Length - 1)

            Dim arch As String() = Nothing
            For i = 0 To vDatos.Length - 1
                arch = vDatos(i).Split(","c)
                If arch(0) <> "" Then
                    vArchivo_nom(i) = arch(0).ToLower
                    If arch.Length > 1 Then vArchivo_len(i) = arch(1)
                    If arch.Length > 2 Then vArchivo_md5(i) = arch(2)
                End If
            Next

            Dim NomFile As String = "empresas.xml"
            ' The manifest's first entry must be empresas.xml, otherwise the check fails. The file
            ' is downloaded again when it is missing, its size differs, or its hash differs. Only
            ' a matching size and hash skip the download.
            Select Case vArchivo_nom(0)
                Case NomFile
                    If File.Exists(vArchivo_nom(0)) Then
                        If My.Computer.FileSystem.GetFileInfo(vArchivo_nom(0)).Length.ToString <> vArchivo_len(0) Then
                            ' tamaño distinto: se descarga de nuevo
                        ElseIf MD5Hash(vArchivo_nom(0)).ToLower = vArchivo_md5(0).ToLower Then
                            Exit Select
                        End If
                    End If
                    down(urlUpdate & empresa & "/" & NomFile, NomFile, Date.Now)

                Case Else
                    Throw New Exception("No fue posible descargar el archivo " & NomFile)
            End Select

            If Not File.Exists(NomFile) Then Throw New Exception("No fue posible descargar el archivo " & NomFile)

            empresaChecked = True
        Catch ex As Exception
            ' Any failure switches to the fallback server once and retries recursively. A second
            ' failure only writes the message, and empresaChecked stays False.
            If urlUpdate <> urlUpdate2 Then
                urlUpdate = urlUpdate2
                chkEmpresa()
            Else
                lblInfo.Text = "Error descargando configuración ..." & ch13 & ex.Message
            End If

        End Try

    End Sub

    ''' <summary>
    ''' Downloads source into nomFile synchronously from the caller's view: it starts an async
    ''' transfer, pumps messages until the completion handler fires, then writes the bytes and
    ''' stamps the file's UTC write time.
    ''' </summary>
    Public Sub down(ByVal source As String, ByVal nomFile As String, ByVal utc As Date)
        lblInfo.Text = "Descargando " & nomFile & " ..."
        lblInfo.Refresh()

        ' Removes leftover .utf and .utt files for this target before the new transfer starts.
        If File.Exists(nomFile & ".utf") Then File.Delete(nomFile & ".utf")
        If File.Exists(nomFile & ".utt") Then File.Delete(nomFile & ".utt")

        ' Shared state read by the handlers is reset before the transfer starts.
        downloadEnded = False
        lblPorcentaje.Visible = True
        sizeWebFile = 0
        exErr = Nothing

        myWebClient.DownloadDataAsync(New Uri(source))

        ' Busy-waits while letting the form process events, so the progress handler can update the
        ' bar and OnClosing can end the wait.
        While Not downloadEnded
            Application.DoEvents()
        End While

        If exErr IsNot Nothing OrElse bytesDownLoaded.Length = 0 Then
            myWebClient.CancelAsync()
            downloadEnded = True
            Dim sErr As String = ""
            If exErr IsNot Nothing Then sErr = exErr.Message
            ' For a 404 error, the message also shows the source address so the missing server
            ' file can be identified.
            If sErr.Contains("(404)") Then sErr = "origen:" & cgCrLf & source & cgCrLf & cgCrLf & cgCrLf & sErr
            ShowMsg("No fue posible descargar el archivo " & nomFile & "." & cgCrLf & cgCrLf & cgCrLf & sErr)
        Else

            ' A download of this running executable is written as .dtf instead, leaving the file
            ' in use untouched.
            If nomFile.Replace("\"c, "/"c) = Application.ExecutablePath.Replace("\"c, "/"c) Then nomFile &= ".dtf"

            If File.Exists(nomFile) Then File.Copy(nomFile, nomFile & ".bak", True)

            Dim myWriter As New BinaryWriter(New FileStream(nomFile, FileMode.Create))
            myWriter.Write(bytesDownLoaded)
            myWriter.Close()

            ' Stamping the file with the server timestamp is what makes Carga's comparison skip it
            ' next time.
            File.SetLastWriteTimeUtc(nomFile, utc)
        End If

    End Sub

    Private bytesDownLoaded As Byte()
    Private exErr As Exception

    ''' <summary>
    ''' Stores either the result or the error for down to inspect, then releases its wait loop.
    ''' </summary>
    Private Sub myWebClient_DownloadDataCompleted(ByVal sender As Object, ByVal e As System.Net.DownloadDataCompletedEventArgs) Handles myWebClient.DownloadDataCompleted
        If e.Error Is Nothing Then
            bytesDownLoaded = e.Result
        Else
            exErr = e.Error
        End If
        downloadEnded = True
    End Sub

    Dim sizeWebFile As Long = 0

    Private Sub myWebClient_DownloadProgressChanged(ByVal sender As Object, ByVal e As System.Net.DownloadProgressChangedEventArgs) Handles myWebClient.DownloadProgressChanged
        sizeWebFile = e.TotalBytesToReceive
        ProgressBar1.Value = e.ProgressPercentage
        ProgressBar1.Refresh()
        ' Example: 1,536,000 of 3,000,000 bytes shows "1.54MB/3.00MB   51%". N2S uses the
        ' culture's number format.
        lblPorcentaje.Text = N2S(e.BytesReceived) & "/" & N2S(e.TotalBytesToReceive) & "   " & e.ProgressPercentage & "%"
        lblPorcentaje.Refresh()
    End Sub

    Sub crearDirectorio(ByVal ruta As String)

        ' Treats the last segment as a file name and creates each missing parent folder from the
        ' left, skipping empty segments and drive parts ending in ":". Example: d:\a\b\f.exe
        ' creates d:\a\ and then d:\a\b\.
        If ruta.Contains("\") AndAlso Not Directory.Exists(ruta.Substring(0, ruta.LastIndexOf("\"))) Then
            If ruta.Contains("\") Then
                Dim dir() As String = ruta.Split("\"c)
                ruta = String.Empty
                For i As Integer = 0 To dir.Length - 2
                    Dim d As String = dir(i)
                    If d <> String.Empty Then
                        ruta &= d & "\"
                        If Not d.EndsWith(":") Then
                            If Not Directory.Exists(ruta) Then Directory.CreateDirectory(ruta.Replace("\"c, Path.DirectorySeparatorChar))
                        End If
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sends a HEAD request with a one-second timeout and returns the reported Content-Length. On a
    ''' web error it falls through to Return Nothing, which is 0 for a Long.
    ''' </summary>
    Function getWebLenght(ByVal webFile As String) As Long
        Dim request As WebRequest = Create(New Uri(webFile))
        request.Method = "HEAD"
        request.Timeout = 1000

        Try
            Dim response As WebResponse = request.GetResponse()
            Return response.ContentLength
        Catch ex As WebException
            Dim response As HttpWebResponse = CType(ex.Response, HttpWebResponse)
            If response IsNot Nothing AndAlso response.StatusCode = HttpStatusCode.NotFound Then
                Console.WriteLine("File does not exist")
            End If
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Uses decimal steps of 1000, not 1024. Example: 1536 gives 1.54KB and 999 gives 999B.
    ''' </summary>
    Function N2S(ByVal n As Long) As String
        If n < 1000 Then Return n.ToString & "B"
        If n < 1000000 Then Return (n / 1000).ToString("N2") & "KB"
        If n < 1000000000 Then Return (n / 1000000).ToString("N2") & "MB"
        Return (n / 1000000000).ToString("N2") & "GB"
    End Function

    ''' <summary>
    ''' Cancels any transfer in flight and sets the flag so the wait loop in down can end while the
    ''' form closes.
    ''' </summary>
    Protected Overrides Sub OnClosing(ByVal e As CancelEventArgs)
        If Not downloadEnded Then
            myWebClient.CancelAsync()
        End If
        downloadEnded = True

        MyBase.OnClosing(e)
    End Sub

    Function llenarTabla(ByVal sSQL As String, ByRef dt As DataTable, _
                         Optional ByVal clearTable As Boolean = True, _
                         Optional ByVal AcceptChanges As Boolean = False _
                         ) As Integer
        ' With no connection, a reconnect is offered only outside a transaction. Otherwise the
        ' call fails with the SQL text in the message.
        If Not conxSQLserver Then
            If dbRemote.dbTransaction Is Nothing AndAlso ShowMsg("No hay conexión con el Servidor. Desea reconectar ?", _
                       "Sin conexión", MsgBoxStyle.YesNo) = MsgBoxResult.Yes Then
                dbRemote.reconectar()
            Else
                Throw New Exception("No hay conexión con el Servidor. No se puede ejecutar el comando llenarTabla : " & sSQL)
            End If
        End If

        Dim tt As Date = Date.Now
        Dim Cur As Cursor = Cursor.Current
        Cursor.Current = Cursors.WaitCursor
        ' miLog.add returns a log row that registro completes at the end with the elapsed
        ' milliseconds and the row count.
        Dim row As DataRow = miLog.add(Me.Name, "Fill " & dt.TableName, sSQL)

        Dim da As Common.DbDataAdapter = Nothing
        Dim ret As Integer
        esDataAdapterFilling += 1
        Try
            ' The table is cleared only when clearTable is set and it already holds rows.
            If clearTable AndAlso dt IsNot Nothing And dt.Rows.Count > 0 Then dt.Clear()
            da = dbRemote.NewDataAdapter(sSQL)
            ' The fill joins the session's current transaction, if any. The link is removed
            ' afterwards.
            da.SelectCommand.Transaction = dbRemote.dbTransaction

            ' With AcceptChanges False, filled rows keep the Added state.
            da.AcceptChangesDuringFill = AcceptChanges
            ret = da.Fill(dt)
        Catch ex As Exception
            ' Inside a transaction the error is rethrown. If connected, the user chooses between
            ' Retry and Cancel. If not connected, the session reconnects. The recursive retry
            ' returns the counter to its previous value, so the extra increment here balances the
            ' decrement below.
            esDataAdapterFilling -= 1
            If dbRemote.dbTransaction IsNot Nothing Then
                Throw New Exception("ERROR al llenar tabla durante transaccion:" & ex.Message)
            ElseIf conxSQLserver Then
                Dim msg As String = "ERROR al llenar tabla:" & ex.Message
                If ShowMsg(msg, "ERROR", MsgBoxStyle.RetryCancel, MsgBoxStyle.Critical) = MsgBoxResult.Cancel Then _
                    Throw New Exception(msg)

            Else
                dbRemote.reconectar()
            End If

            ret = llenarTabla(sSQL, dt, clearTable, AcceptChanges)
            esDataAdapterFilling += 1
        End Try
        esDataAdapterFilling -= 1

        If da IsNot Nothing Then da.SelectCommand.Transaction = Nothing
        miLog.registro(row, Date.Now.Subtract(tt).TotalMilliseconds, ret)
        Cursor.Current = Cur
        Return ret
    End Function


    ''' <summary>
    ''' Unlike llenarTabla, it fails at once when there is no connection. It reuses one lazily
    ''' created command, rebinding its connection each call, and retries through the same
    ''' Retry/Cancel or reconnect logic.
    ''' </summary>
    Function ExecuteScalar(ByVal sSQL As String) As Object
        If Not conxSQLserver Then
            Throw New Exception("No hay conexión con el Servidor. No se puede ejecutar el comando ExecuteScalar : " & sSQL)
        End If

        Dim tt As Date = Date.Now
        Dim row As DataRow = miLog.add(Me.Name, "ExecuteScalar", sSQL)

        Dim ret As Object
        Try
            If cmdSQL Is Nothing Then cmdSQL = dbRemote.NewCommand("", Nothing)
            dbRemote.SetConnection(cmdSQL)
            cmdSQL.CommandText = sSQL
            ret = (cmdSQL.ExecuteScalar)
        Catch ex As Exception
            If dbRemote.dbTransaction IsNot Nothing Then
                Throw New Exception("ERROR al llenar tabla durante transaccion:" & ex.Message)
            ElseIf conxSQLserver Then
                Dim msg As String = "ERROR al ExecuteScalar:" & ex.Message
                If ShowMsg(msg, "ERROR", MsgBoxStyle.RetryCancel, MsgBoxStyle.Critical) = MsgBoxResult.Cancel Then _
                    Throw New Exception(msg)

            Else
                dbRemote.reconectar()
            End If
            ret = ExecuteScalar(sSQL)
        End Try

        miLog.registro(row, Date.Now.Subtract(tt).TotalMilliseconds, 1)

        Return ret
    End Function

    ''' <summary>
    ''' Uses the same shared command and retry logic as ExecuteScalar. On success the ByRef sSQL is
    ''' set to "", which empties the caller's variable.
    ''' </summary>
    Function ExecuteNonQuery(ByRef sSQL As String) As Integer
        If Not conxSQLserver Then
            Throw New Exception("No hay conexión con el Servidor. No se puede ejecutar el comando ExecuteNonQuery : " & sSQL)
        End If

        Dim tt As Date = Date.Now
        Dim row As DataRow = miLog.add(Me.Name, "ExecuteNonQuery", sSQL)

        Dim ret As Integer

        Try
            If cmdSQL Is Nothing Then cmdSQL = dbRemote.NewCommand("", Nothing)
            dbRemote.SetConnection(cmdSQL)

            cmdSQL.CommandText = sSQL

            ret = cmdSQL.ExecuteNonQuery
        Catch ex As Exception
            If dbRemote.dbTransaction IsNot Nothing Then
                Throw New Exception("ERROR al llenar tabla durante transaccion:" & ex.Message)
            ElseIf conxSQLserver Then
                Dim msg As String = "ERROR al ExecuteNonQuery:" & ex.Message
                If ShowMsg(msg, "ERROR", MsgBoxStyle.RetryCancel, MsgBoxStyle.Critical) = MsgBoxResult.Cancel Then _
                    Throw New Exception(msg)
            Else
                dbRemote.reconectar()
            End If
            ret = ExecuteNonQuery(sSQL)
        End Try

        miLog.registro(row, Date.Now.Subtract(tt).TotalMilliseconds, ret)

        sSQL = ""
        Return ret
    End Function

    ''' <summary>
    ''' End terminates the process immediately without closing forms, and is called right after
    ''' starting another process.
    ''' </summary>
    Sub AppExit()
        End
    End Sub

End Class
