Imports System.IO
Imports System.Net

Public Class Licencia
    ''' <summary>
    ''' Reset to False on each OK click; this form sets it True after a non-empty download and the
    ''' licence write, so callers can read it once the form hides.
    ''' </summary>
    Public succeed As Boolean = False
    Private Sub Licencia_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.lblVersion.Text = "Versión " & My.Application.Info.Version.ToString & " - " & New FileInfo(Application.ExecutablePath).LastWriteTime.ToString("dd.MM.yy:HH")
    End Sub

    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim sFile As String = Directory.GetCurrentDirectory & "\empresas.xml"
        Dim oCli As WebClient
        succeed = False
        oCli = New WebClient()
        Try
            ' Downloads the response for the escaped NIT into empresas.xml, overwriting any
            ' earlier copy.
            oCli.DownloadFile(New Uri(frmUpdate.urlUpdate & "empresas.aspx?NIT=" & Uri.EscapeDataString(Me.txtNIT.Text)), sFile)
            Dim fil As New FileInfo(sFile)
            ' An empty response removes the file and leaves the form open with succeed still
            ' False.
            If fil.Length = 0 Then
                File.Delete(sFile)
                Exit Sub
            End If
            File.WriteAllText(Directory.GetCurrentDirectory & "\licencia.txt", Me.txtNIT.Text)
            succeed = True
            Me.Hide()
        Catch ex As System.Exception
            ' Download and write errors both end here, leaving succeed False.
            General.ShowExMessage(ex, "Empresa no registrada.")
        End Try
    End Sub

    ''' <summary>
    ''' End stops the whole application, not just this form.
    ''' </summary>
    Private Sub Cancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        End
    End Sub
End Class
