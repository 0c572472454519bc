Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime

Imports System
Imports System.IO
Imports System.Net

''' <summary>
''' Same upload as FormFTPINS. Only the window setup differs: this form is neither minimized nor
''' centered.
''' </summary>
Public Class FormFTPINSVIR

    Private Sub FormFTPINSVIR_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load


        BackgroundWorker.RunWorkerAsync()


        System.Windows.Forms.Application.Exit()

    End Sub

    Private Sub BackgroundWorkerDoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker.DoWork

        Try
            Dim WebRequest As FtpWebRequest = CType(WebRequest.Create(XFTPROOT & ARQFTP), FtpWebRequest) '..<- nome do arquivo no servidor
            WebRequest.Credentials = New NetworkCredential("FTP_USER_PLACEHOLDER", "FTP_PASSWORD_PLACEHOLDER") 'ftpLogin & ftpsenha
            WebRequest.Method = WebRequestMethods.Ftp.UploadFile
            Dim stream() As Byte

            ' ARQDAT is read whole into memory. ARQFTP names the target in the server root, so an
            ' existing file there is overwritten.
            stream = File.ReadAllBytes(ARQDAT)

            Using WriteRequestStream As IO.Stream = WebRequest.GetRequestStream()
                WriteRequestStream.Write(stream, 0, stream.Length)
            End Using

        Catch ex As Exception
            MessageBox.Show(ARQFTP & vbCrLf & vbCrLf & "NÃO FOI ENVIADO" & vbCrLf & vbCrLf & ex.Message)
        End Try
    End Sub

End Class
