' Uploads the local file ARQDAT to the FTP path XFTPROOT plus ARQFTP on a background worker
' started when the form loads.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime

Imports System
Imports System.IO
Imports System.Net

Public Class FormFTPINS

    Private Sub FormFTPINS_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load


        BackgroundWorker.RunWorkerAsync()


        ' Exit is requested right after the worker starts, without waiting for the upload to
        ' finish.
        System.Windows.Forms.Application.Exit()

    End Sub


    Private Sub BackgroundWorkerDoWork(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs) Handles BackgroundWorker.DoWork

        Try
            Dim request As FtpWebRequest = CType(WebRequest.Create(XFTPROOT & ARQFTP), FtpWebRequest) '..<- nome do arquivo no servidor
            request.Credentials = New NetworkCredential(XftpUser, XftpPassword)
            request.Method = WebRequestMethods.Ftp.UploadFile
            Dim fileBytes() As Byte

            ' The whole file is read into memory and written to the request stream in one call;
            ' any failure is reported in a message box naming the remote file.
            fileBytes = File.ReadAllBytes(ARQDAT)

            Using WriteRequestStream As IO.Stream = request.GetRequestStream()
                WriteRequestStream.Write(fileBytes, 0, fileBytes.Length)
            End Using

        Catch ex As Exception
            MessageBox.Show(ARQFTP & vbCrLf & vbCrLf & "NÃO FOI ENVIADO" & vbCrLf & vbCrLf & ex.Message)
        End Try
    End Sub

End Class
