Imports System.IO
Imports System.Net

''' <summary>
''' Writes the names of the key's installations on the FTP server, one a line, to ARQXXX. A failed
''' listing leaves the file empty.
''' </summary>
Public Class FormFTPLISTAINS

    Private Sub FormFTPLISTAINS_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load

        Dim LISTA As New StreamWriter(ARQXXX)

        Try
            Dim ftpClient As FtpWebRequest = DirectCast(WebRequest.Create(XFTPROOT & "DADOSINS/" & XNSERIE & "*.*"), FtpWebRequest)
            ftpClient.Credentials = New NetworkCredential(XftpUser, XftpPassword)
            ftpClient.Method = WebRequestMethods.Ftp.ListDirectory
            Dim ftpStream As New StreamReader(ftpClient.GetResponse().GetResponseStream())
            Dim NOMES As String = ftpStream.ReadToEnd()
            ftpStream.Close()
            For Each line As String In NOMES.Split({vbCr, vbLf}, StringSplitOptions.RemoveEmptyEntries)
                LISTA.WriteLine(line)
            Next
        Catch
        End Try

        LISTA.Close()

    End Sub

End Class
