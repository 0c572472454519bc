' Manages the server-side records of installations for the current serial: it lists files under
' DADOSINS whose names start with that serial and lets the user delete one. File names use
' underscores between serial, computer and user, shown in the list with " > " instead, and removal
' reverses that mapping to rebuild the file name. The entry for this machine and user is kept in
' ITEMOWN, and the remove button stays disabled while that entry or nothing is selected.
Imports System.IO
Imports System.Net

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime

Public Class FormFTPGERINS
    ''' <summary>
    ''' Display text of the selected list entry; empty until the user picks one.
    ''' </summary>
    Private ITEMSEL As String = ""
    Private ITEMOWN As String

    Private Sub FormFTPGERINS_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

        Dim ftpPath As String = XFTPROOT & "DADOSINS/" & XNSERIE & "*.*"

        Dim ftpClient As FtpWebRequest = Nothing
        Dim ftpClientResponse As FtpWebResponse = Nothing
        Dim ftpStream As StreamReader = Nothing

        Dim line As String = ""

        Dim COMPUTER_NAME As String = System.Environment.GetEnvironmentVariable("COMPUTERNAME").ToUpper
        Dim USER_NAME As String = System.Environment.GetEnvironmentVariable("USERNAME").ToUpper

        ' Same format as a list entry, so it can be compared directly with the selection to
        ' protect this machine's own record.
        ITEMOWN = XNSERIE & " > " & COMPUTER_NAME & " > " & USER_NAME

        LBLNSE.Text = ITEMOWN

        If ITEMSEL = "" Then
            BTREMOVE.Enabled = False
        Else
            BTREMOVE.Enabled = True
        End If

        Try

            ' OBTEM O CONTEUDO DO DIRETORIO

            ftpClient = DirectCast(WebRequest.Create(ftpPath), FtpWebRequest)
            ftpClient.Credentials = New NetworkCredential(XftpUser, XftpPassword)
            ftpClient.Method = WebRequestMethods.Ftp.ListDirectory
            ftpClientResponse = DirectCast(ftpClient.GetResponse(), FtpWebResponse)
            ftpStream = New StreamReader(ftpClientResponse.GetResponseStream())

            If ftpStream IsNot Nothing Then
                line = ftpStream.ReadLine()
            End If

            ' ListDirectory returns one name per line; entries containing _XXX are skipped, and
            ' S1_PC_USER.TXT is shown as S1 > PC > USER.
            While line IsNot Nothing

                If Not line.Contains("_XXX") Then

                    Dim xNAME As String = line.Replace(".TXT", "")

                    Dim xITEM As String = xNAME.Replace("_", " > ")


                    LSTLISTAINS.Items.Add(xITEM)

                End If

                line = ftpStream.ReadLine()
            End While

        Catch ex As Exception
            MessageBox.Show(XNSERIE & vbCrLf & vbCrLf & "NÃO FOI LISTADO" & vbCrLf & vbCrLf & ex.Message)
        End Try

    End Sub

    Private Sub BTREMOVE_Click(sender As System.Object, e As System.EventArgs) Handles BTREMOVE.Click

        ' Rebuilds the server file name from the display text, e.g. S1 > PC > USER back to
        ' S1_PC_USER.TXT.
        Dim xNSERIEARQ As String = ITEMSEL.Replace(" > ", "_") & ".TXT"
        Dim xFSERV As String = XFTPROOT & "DADOSINS/" & xNSERIEARQ

        Dim RESULT As DialogResult = MessageBox.Show("CONFIRMA A EXCLUSÃO DE: " & vbCrLf & vbCrLf & ITEMSEL, ITEMSEL, MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        If (RESULT = DialogResult.Yes) Then
            Try
                Dim request As FtpWebRequest = DirectCast(WebRequest.Create(xFSERV), FtpWebRequest)
                request.Credentials = New NetworkCredential(XftpUser, XftpPassword)
                request.Method = WebRequestMethods.Ftp.DeleteFile

                Dim ftpResponse As FtpWebResponse = DirectCast(request.GetResponse(), FtpWebResponse)
                ' The list entry is removed only after the delete request returns without
                ' throwing.
                LSTLISTAINS.Items.Remove(ITEMSEL)

                MessageBox.Show(ITEMSEL & vbCrLf & vbCrLf & "EXCLUIDO COM SUCESSO")
            Catch

                MessageBox.Show(ITEMSEL & vbCrLf & vbCrLf & "NÃO FOI EXCLUIDO")

            End Try
        Else

            MessageBox.Show(ITEMSEL & vbCrLf & vbCrLf & "FOI MANTIDO")

        End If

    End Sub

    Private Sub LSTLISTAINS_SelectedIndexChanged(sender As System.Object, e As System.EventArgs) Handles LSTLISTAINS.SelectedIndexChanged
        ' The empty Catch absorbs the exception raised when no item is selected, such as after the
        ' selected entry was removed.
        Try
            ITEMSEL = LSTLISTAINS.SelectedItem.ToString
            If ITEMSEL = ITEMOWN Then
                BTREMOVE.Enabled = False
            Else
                BTREMOVE.Enabled = True
            End If
        Catch
        End Try

    End Sub

    Private Sub BTSAIR_Click(sender As System.Object, e As System.EventArgs) Handles BTSAIR.Click
        Me.Close()
    End Sub

End Class
