''' <summary>
''' State that PELROTOR and its forms share, and the settings read from HKCU\Software\VALNERO.
''' </summary>
Public Module MODGLOBAL
    Public ARQDAT, ARQTXT, ARQFTP, ARQLOG, ARQXXX, XNSERIE, DDNT As String

    Public XftpUser As String = "FTP_USER_PLACEHOLDER"
    Public XftpPassword As String = "FTP_PASSWORD_PLACEHOLDER"

    ''' <summary>The FTP root that the upload, list and remove paths are under (value XFTP).</summary>
    Public ReadOnly Property XFTPROOT As String
        Get
            Return Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\VALNERO").GetValue("XFTP", "ftp://ftp.cadserver.example/cadserver.example/")
        End Get
    End Property

    ''' <summary>The elevation service's address (value XALT).</summary>
    Public ReadOnly Property XALTURL As String
        Get
            Return Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\VALNERO").GetValue("XALT", "https://maps.googleapis.com/maps/api/elevation/xml")
        End Get
    End Property
End Module
