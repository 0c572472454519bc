' Finds each ready fixed or removable drive other than C:\ whose root holds the expected installer
' executable, and reports a code built from that drive's volume serial number. Settings come from
' a per-user registry key: a message, a version tag, a product name and a CAD version. The version
' tag both picks the installer name prefix and is appended to it in the file search. Results go to
' a message box and to the active AutoCAD document's command line, and the form closes itself once
' the scan ends.
Imports System
Imports System.Windows.Forms
Imports System.IO
Imports System.Runtime.InteropServices ' For DLLImport("kernel32") 

Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Runtime


Public Class FormCHAVEX


    ''' <summary>
    ''' ANSI entry point, so the caller must pass preallocated string buffers for the label and file
    ''' system name; only the serial number output is used below.
    ''' </summary>
    Private Declare Function GetVolumeInformation Lib "kernel32" _
     Alias "GetVolumeInformationA" (ByVal lpRootPathName As String, _
     ByVal lpVolumeNameBuffer As String, ByVal nVolumeNameSize As Integer, _
     ByRef lpVolumeSerialNumber As Integer, _
     ByRef lpMaximumComponentLength As Integer, _
     ByRef lpFileSystemFlags As Integer, _
     ByVal lpFileSystemNameBuffer As String, ByVal nFileSystemNameSize As Integer) As Integer

    Private Sub FormCHAVEX_Load(sender As System.Object, e As System.EventArgs) Handles MyBase.Load
        Dim Doc As Autodesk.AutoCAD.ApplicationServices.Document = Autodesk.AutoCAD.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Dim ed As Editor = Doc.Editor

        Dim drive, v_vol, v_sn, volhex, fsys, g_product, g_console, MSG_INS, XCON1, XIVE, XCADV, Y_DESTINO As String
        Dim c_vol As Integer
        Dim rc As Integer
        Dim C_LONGMAX, C_FLAGS As Integer

        MSG_INS = ""

        Dim APPKey As Microsoft.Win32.RegistryKey
        ' CreateSubKey opens the key or creates it empty, so every GetValue below falls back to an
        ' empty string on a first run.
        APPKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\VALNERO")


        XCON1 = APPKey.GetValue("XMSG", "")
        XIVE = APPKey.GetValue("XIVE", "")
        g_product = APPKey.GetValue("PROD", "")   ' "TOPOCAD"
        XCADV = APPKey.GetValue("CADV", "")       ' "2011/2012/2013" /2014/2015

        Y_DESTINO = "TOPOCAD2000"

        ' Version tags V5 and V6 switch to the other installer prefix; any other value, including
        ' empty, keeps the default.
        If XIVE = "V5" Then
            Y_DESTINO = "MEMORIALCAD"
        End If

        If XIVE = "V6" Then
            Y_DESTINO = "MEMORIALCAD"
        End If


        For Each drv As System.IO.DriveInfo In My.Computer.FileSystem.Drives
            If drv.IsReady And (drv.DriveType = DriveType.Removable Or drv.DriveType = DriveType.Fixed) _
            And drv.Name <> "C:\" Then

                drive = drv.Name  ' get drive name
                fsys = Space(1024)

                v_vol = Space(1024)  ' get volume label
                rc = GetVolumeInformation(drive, v_vol, Len(v_vol), c_vol, _
                                          C_LONGMAX, C_FLAGS, _
                                          fsys, Len(fsys))
                If rc = 0 Then
                    MessageBox.Show("Erro, não foi possivel conseguir dados para a chave.", "Erro ao conseguir dados para a chave.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Exit Sub
                End If

                v_sn = c_vol.ToString

                ' Hex parses the decimal string back to a number; a serial of 305419896 becomes
                ' 12345678, shown as 1234-5678 below.
                volhex = Hex(c_vol.ToString)                ' Convert to hex (all digits/letters in Upper Case)
                If Len(volhex) < 8 Then volhex = "0" & volhex   ' Pad with leading '0', if necessary
                g_console = Mid(volhex, 1, 4) & "-" & Mid(volhex, 5, 4)

                ' Searches only the drive root, matching prefix plus version tag plus any suffix
                ' with the exe extension.
                Dim fileEntries() As String = Directory.GetFiles(drive, Y_DESTINO & XIVE & "*.exe")

                If fileEntries.Length > 0 Then
                    MSG_INS = "Código = " & g_console
                    MsgBox(g_product & " - " & XCADV & vbCrLf & vbCrLf & _
                            fileEntries(0) & vbCrLf & vbCrLf & _
                            MSG_INS & vbCrLf & _
                            vbCrLf & XCON1, , "PENDRIVELOCK")

                    ed.WriteMessage(g_product & " - " & XCADV & " * " & fileEntries(0) & " * " & MSG_INS)

                End If

            End If
        Next

        ' MSG_INS is set only when some drive matched, so an empty value means no installer was
        ' found on any drive.
        If MSG_INS = "" Then

            MsgBox("Instalador " & Y_DESTINO & XIVE & ".EXE não econtrado.", vbExclamation)

        End If

        Me.Close()

    End Sub
End Class
