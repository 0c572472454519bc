' Exposes AutoCAD command and LISP entry points that report drive volume serials, relabel a
' volume, open web links, query an elevation service and open several forms. Most LISP functions
' read their arguments by position from the incoming ResultBuffer and return strings tagged 5005,
' the AutoCAD LISP text type. Several functions store file names, paths or a series code in
' module-level variables such as ARQDAT, ARQTXT, ARQFTP, ARQXXX, XNSERIE and DDNT. Each of those
' assignments happens before the related form is created, so it must stay ahead of the form's
' construction and display.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime
Imports System.Runtime.InteropServices
Imports System.IO.Directory
Imports System.IO

Public Class PELROTOR
    Implements IExtensionApplication

    ''' <summary>
    ''' ANSI volume query. The label and file-system buffers must be preallocated strings, because
    ''' the call writes into them. The volume serial comes back through the ByRef Integer.
    ''' </summary>
    Private Declare Function GetVolumeInformation Lib "kernel32" Alias "GetVolumeInformationA" (ByVal lpRootPathName As String, ByVal lpVolumeNameBuffer As String, ByVal nVolumeNameSize As Integer, ByRef lpVolumeSerialNumber As Integer, ByRef lpMaximumComponentLength As Integer, ByRef lpFileSystemFlags As Integer, ByVal lpFileSystemNameBuffer As String, ByVal nFileSystemNameSize As Integer) As Integer
    Private Declare Function SetVolumeLabel Lib "kernel32" Alias "SetVolumeLabelA" (ByVal lpRootPathName As String, ByVal lpVolumeName As String) As Long

    ''' <summary>
    ''' Nothing runs when the extension loads or unloads, so each entry point below does its own
    ''' setup.
    ''' </summary>
    Private Sub IExtensionApplication_Initialize() Implements IExtensionApplication.Initialize

    End Sub

    Private Sub IExtensionApplication_Terminate() Implements IExtensionApplication.Terminate

    End Sub

    <CommandMethod("VALNEROCHAVEX")> _
    Public Sub NewCmdMCX()

        ' ShowModalDialog blocks until the user closes the form, so the Close call afterwards runs
        ' only once the dialog is finished.
        Dim form1 As FormCHAVEX = New FormCHAVEX
        Application.ShowModalDialog(form1)
        form1.Close()
        Return
    End Sub
    <LispFunction("VALNEROINFONCHAVEX")> _
    Public Function VALNEROINFONCHAVEX(ByVal rbfArgs As ResultBuffer) As ResultBuffer

        ' Expects one string argument, a series code. It selects the executable name pattern
        ' searched for on each drive.
        Dim args As Array = rbfArgs.AsArray()
        Dim tvRetCod As TypedValue = CType(args.GetValue(0), TypedValue)
        Dim XNSERIE As String = CType(tvRetCod.Value, String)
        Dim P1 As String
        Dim T0 As String
        Dim SER As String
        Dim LABL As Integer
        Dim FF As Integer
        Dim MAXX As Integer
        Dim DADOS1 As String
        Dim DADOSFTP As String
        Dim X As String
        Dim XFILE As String
        Dim RETCOD As String
        Dim RESBUF As ResultBuffer
        ' The series codes V5, V6 and V7 search for "MEMORIALCAD" + code + "*.exe", for example
        ' "MEMORIALCADV6*.exe". Any other code uses the TOPOCAD2000 prefix, as in
        ' "TOPOCAD2000V4*.exe".
        XFILE = "TOPOCAD2000"
        If XNSERIE = "V5" Then XFILE = "MEMORIALCAD"
        If XNSERIE = "V6" Then XFILE = "MEMORIALCAD"
        If XNSERIE = "V7" Then XFILE = "MEMORIALCAD"
        X = ""

        ' Examines every ready removable or fixed drive except C:\. A later matching drive
        ' overwrites X, so the last match wins. A later drive whose volume query fails resets X to
        ' "" even after an earlier match.
        For Each DriveSelected As IO.DriveInfo In My.Computer.FileSystem.Drives
            If DriveSelected.IsReady And (DriveSelected.DriveType = IO.DriveType.Removable Or DriveSelected.DriveType = IO.DriveType.Fixed) And Not DriveSelected.Name = "C:\" Then
                P1 = DriveSelected.Name
                T0 = Space(1024)
                SER = Space(1024)
                If GetVolumeInformation(P1, T0, Len(T0), LABL, MAXX, FF, SER, Len(SER)) = 0 Then
                    X = ""
                Else
                    DADOS1 = LABL.ToString
                    ' Formats the serial as two groups of four hex digits. For example, 305419896
                    ' gives "12345678" and then "1234-5678". The seven-digit value 180150001 gives
                    ' "ABCDEF1", which is padded to "0ABC-DEF1".
                    DADOSFTP = Hex(LABL.ToString)
                    If Len(DADOSFTP) < 8 Then DADOSFTP = "0" & DADOSFTP
                    RETCOD = Mid(DADOSFTP, 1, 4) & "-" & Mid(DADOSFTP, 5, 4)
                    ' GetFiles searches only the drive root, not subfolders. The serial counts
                    ' only when at least one matching executable is found there.
                    Dim diar1 As String() = Directory.GetFiles(P1, XFILE + XNSERIE + "*.exe")
                    If diar1.Length > 0 Then
                        X = RETCOD
                    End If
                End If
            End If
        Next

        ' Returns "" when no drive qualifies.
        RESBUF = New ResultBuffer(New TypedValue(CInt(CStr(5005)), X))
        VALNEROINFONCHAVEX = RESBUF

        Return VALNEROINFONCHAVEX

    End Function

    <LispFunction("VALNEROINFOCHAVEX")> _
    Public Function VALNEROINFOCHAVEX(ByVal rbfArgs As ResultBuffer) As ResultBuffer

        Dim args As Array = rbfArgs.AsArray()
        Dim tvRetCod As TypedValue = CType(args.GetValue(0), TypedValue)
        Dim P1 As String
        Dim P2 As String
        Dim T0 As String
        Dim SER As String
        Dim LABL As Integer
        Dim FF As Integer
        Dim MAXX As Integer
        Dim DADOS1 As String
        Dim DADOSFTP As String
        Dim RETCOD As String
        Dim RESBUF As ResultBuffer
        ' The argument is a bare drive letter such as "E", and ":\" is appended to form the root
        ' path.
        P1 = CType(tvRetCod.Value, String)
        RETCOD = ""

        P2 = P1 & ":\"
        T0 = Space(1024)
        SER = Space(1024)
        ' After the message the code continues anyway. LABL is then still 0, Hex gives "0",
        ' padding gives "00", and the returned text is "00-".
        If GetVolumeInformation(P2, T0, Len(T0), LABL, MAXX, FF, SER, Len(SER)) = 0 Then
            MessageBox.Show("Erro, não foi possivel conseguir dados para a chave.", "Erro ao conseguir dados para a chave.", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
        End If
        DADOS1 = LABL.ToString
        DADOSFTP = Hex(LABL.ToString)
        If Len(DADOSFTP) < 8 Then DADOSFTP = "0" & DADOSFTP
        RETCOD = Mid(DADOSFTP, 1, 4) & "-" & Mid(DADOSFTP, 5, 4)

        RESBUF = New ResultBuffer(New TypedValue(CInt(CStr(5005)), RETCOD))
        VALNEROINFOCHAVEX = RESBUF

        Return VALNEROINFOCHAVEX

    End Function


    <LispFunction("ABRE_URL")> _
    Public Function ABRE_URL(ByVal rbfArgs As ResultBuffer) As ResultBuffer

        Dim args As Array = rbfArgs.AsArray()
        Dim tvRetCod As TypedValue = CType(args.GetValue(0), TypedValue)
        Dim RETCOD As String
        Dim LINKURI As Uri = Nothing
        RETCOD = CType(tvRetCod.Value, String)

        ' Errors, including any from Process.Start, are swallowed. The caller gets the same string
        ' back whether or not a browser opened.
        On Error Resume Next
        ' Only absolute http or https addresses are launched. Anything else is ignored without
        ' notice.
        If Uri.TryCreate(RETCOD, UriKind.Absolute, LINKURI) AndAlso (LINKURI.Scheme = Uri.UriSchemeHttp OrElse LINKURI.Scheme = Uri.UriSchemeHttps) Then
            Process.Start(LINKURI.AbsoluteUri)
        End If

        Return New ResultBuffer(New TypedValue(5005, RETCOD))

    End Function
    <LispFunction("VALNERO_LABEL_PENDRIVE")> _
    Public Function VALNERO_LABEL_PENDRIVE(ByVal rbfArgs As ResultBuffer) As ResultBuffer

        Dim args As Array = rbfArgs.AsArray()
        Dim tvRetCod As TypedValue = CType(args.GetValue(0), TypedValue)
        Dim P1 As String
        Dim tvSER As TypedValue = CType(args.GetValue(1), TypedValue)
        Dim P2 As String
        Dim LABL As Long
        Dim RESBUF As ResultBuffer
        ' The first argument is the volume root path and the second is the new label.
        P1 = CType(tvRetCod.Value, String)
        P2 = CType(tvSER.Value, String)

        On Error Resume Next
        ' The API result is discarded, so "OKX" is returned whether or not the label changed.
        LABL = SetVolumeLabel(P1, P2)

        RESBUF = New ResultBuffer(New TypedValue(CInt(CStr(5005)), "OKX"))
        VALNERO_LABEL_PENDRIVE = RESBUF

        Return VALNERO_LABEL_PENDRIVE

    End Function
    <LispFunction("IMPALTGH")> _
    Public Function IMPALTGH(ByVal rbfArgs As ResultBuffer) As ResultBuffer

        Dim args As Array = rbfArgs.AsArray()
        Dim tvRetCod1 As TypedValue = CType(args.GetValue(0), TypedValue)
        Dim XLONG As String
        Dim tvRetCod2 As TypedValue = CType(args.GetValue(1), TypedValue)
        Dim XLAT As String
        Dim tvRetCod3 As TypedValue = CType(args.GetValue(2), TypedValue)
        Dim XKEY As String
        Dim URLXML As String
        Dim ALT As String
        Dim STATUS As String
        Dim XMLANALISE As MXMLParser
        ' Arguments arrive in order: first value, second value, key. They are joined into
        ' "locations=first,second", keeping that order in the query.
        XLONG = CType(tvRetCod1.Value, String)
        XLAT = CType(tvRetCod2.Value, String)
        XKEY = CType(tvRetCod3.Value, String)
        ' The defaults are "0" for elevation and "" for status. Because errors are swallowed, a
        ' failed request returns whatever was read before the failure, starting from these
        ' defaults.
        ALT = "0"
        STATUS = ""

        On Error Resume Next
        URLXML = XALTURL & "?locations=" & XLONG & "," & XLAT & "&key=" & XKEY
        XMLANALISE = New MXMLParser
        ' Scans the parsed nodes. If "status" or "elevation" appears more than once, the last
        ' occurrence wins.
        For Each le As MXMLParser.Xmlnode In XMLANALISE.Readhttps(URLXML)
            If le.GetName = "status" Then
                STATUS = le.GetText
            End If
            If le.GetName = "elevation" Then
                ALT = le.GetText
            End If
        Next


        ' Returns a two-item list: status first, then elevation, both as text.
        Return New ResultBuffer(New TypedValue() {New TypedValue(5005, STATUS), New TypedValue(5005, ALT)})

    End Function
    <LispFunction("PELROTORINS")> _
    Public Function PELROTORINS(ByVal rbfArgs As ResultBuffer) As ResultBuffer
        Dim args As Array = rbfArgs.AsArray()
        Dim tvRetCod As TypedValue = CType(args.GetValue(0), TypedValue)
        Dim ARQSEM As String = CType(tvRetCod.Value, String)
        Dim tvRetCodX As TypedValue = CType(args.GetValue(1), TypedValue)
        Dim ARQCHV As String = CType(tvRetCodX.Value, String)
        Dim COMPUTER_NAME As String
        Dim USER_NAME As String
        Dim TEMP_NAME As String

        Dim FTPGER As FormFTPINS

        ' ToUpper throws if COMPUTERNAME or USERNAME is unset, because GetEnvironmentVariable then
        ' returns Nothing.
        COMPUTER_NAME = System.Environment.GetEnvironmentVariable("COMPUTERNAME").ToUpper
        USER_NAME = System.Environment.GetEnvironmentVariable("USERNAME").ToUpper
        TEMP_NAME = System.Environment.GetEnvironmentVariable("TEMP")

        ' For example, ARQSEM "V6" gives "%TEMP%\$$$V6.IPG". The upload name joins the key,
        ' machine and user, as in "KEY_PC_USER.TXT".
        ARQDAT = TEMP_NAME & "\" & "$$$" & ARQSEM & ".IPG"
        ARQTXT = ARQCHV & "_" & COMPUTER_NAME & "_" & USER_NAME & ".TXT"

        ' Characters 4 to 6 of the key choose the remote folder. "AB1000X" has "000" there, so it
        ' goes under DADOSINS000, and other keys go under DADOSINS.
        If Mid(ARQCHV, 4, 3) = "000" Then
            ARQFTP = "DADOSINS000/" & ARQTXT
        Else
            ARQFTP = "DADOSINS/" & ARQTXT
        End If

        FTPGER = New FormFTPINS
        ' ShowModelessDialog returns without waiting, so Close runs right after the form is shown.
        Application.ShowModelessDialog(FTPGER)
        FTPGER.Close()

        Return New ResultBuffer(New TypedValue() {New TypedValue(5005, "OKX")})
    End Function
    <LispFunction("PELROTORINSVIR")> _
    Public Function PELROTORINSVIR(ByVal rbfArgs As ResultBuffer) As ResultBuffer

        Dim args As Array = rbfArgs.AsArray()
        Dim tvRetCod As TypedValue = CType(args.GetValue(0), TypedValue)
        Dim ARQSEM As String = CType(tvRetCod.Value, String)
        Dim tvRetCodX As TypedValue = CType(args.GetValue(1), TypedValue)
        Dim ARQCHV As String = CType(tvRetCodX.Value, String)
        Dim COMPUTER_NAME As String
        Dim USER_NAME As String
        Dim TEMP_NAME As String

        Dim FTPGER As FormFTPINSVIR

        COMPUTER_NAME = System.Environment.GetEnvironmentVariable("COMPUTERNAME").ToUpper
        USER_NAME = System.Environment.GetEnvironmentVariable("USERNAME").ToUpper
        TEMP_NAME = System.Environment.GetEnvironmentVariable("TEMP")

        ' Same flow as PELROTORINS, but with a .VIR local file and a single remote folder with no
        ' "000" branch.
        ARQDAT = TEMP_NAME & "\" & "$$$" & ARQSEM & ".VIR"
        ARQTXT = ARQCHV & "_" & COMPUTER_NAME & "_" & USER_NAME & ".TXT"
        ARQFTP = "DADOSINSVIR/" & ARQTXT

        FTPGER = New FormFTPINSVIR
        Application.ShowModelessDialog(FTPGER)
        FTPGER.Close()

        Return New ResultBuffer(New TypedValue() {New TypedValue(5005, "OKX")})
    End Function
    <LispFunction("PELROTORLISTAINS")> _
    Public Function PELROTORLISTAINS(ByVal rbfArgs As ResultBuffer) As ResultBuffer

        Dim args As Array = rbfArgs.AsArray()
        Dim tvRetCod As TypedValue = CType(args.GetValue(0), TypedValue)
        Dim ARQSEM As String = CType(tvRetCod.Value, String)
        Dim TEMP_NAME As String

        Dim FTPGER As FormFTPLISTAINS

        TEMP_NAME = System.Environment.GetEnvironmentVariable("TEMP")
        ' Unlike the other paths, this one has no extension appended. XNSERIE receives the same
        ' code as the path.
        ARQXXX = TEMP_NAME & "\" & "$$$" & ARQSEM
        XNSERIE = ARQSEM
        FTPGER = New FormFTPLISTAINS
        ' The form is shown modelessly and closed straight away, as in PELROTORINS.
        Application.ShowModelessDialog(FTPGER)
        FTPGER.Close()

        ' Returns "OK" rather than "OKX", so callers comparing results must expect the difference.
        Return New ResultBuffer(New TypedValue() {New TypedValue(5005, "OK")})
    End Function
    <LispFunction("PELROTORTXT")> _
    Public Function PELROTORTXT(ByVal rbfArgs As ResultBuffer) As ResultBuffer

        Dim args As Array = rbfArgs.AsArray()
        Dim tvRetCod As TypedValue = CType(args.GetValue(0), TypedValue)
        Dim ARQSEM As String = CType(tvRetCod.Value, String)
        Dim tvRetCodX As TypedValue = CType(args.GetValue(1), TypedValue)
        Dim TEXTOX As String = CType(tvRetCodX.Value, String)
        Dim tvRetCodQ As TypedValue = CType(args.GetValue(2), TypedValue)
        Dim ARQQST As String = CType(tvRetCodQ.Value, String)
        Dim DTHORAX As String
        Dim COMPUTER_NAME As String
        Dim USER_NAME As String
        Dim TEMP_NAME As String

        Dim FTPGER As FormFTPINS

        DTHORAX = DateTime.Now.ToString("yy-MM-dd HH:mm:ss")
        COMPUTER_NAME = System.Environment.GetEnvironmentVariable("COMPUTERNAME").ToUpper
        USER_NAME = System.Environment.GetEnvironmentVariable("USERNAME").ToUpper
        TEMP_NAME = System.Environment.GetEnvironmentVariable("TEMP")

        ' The log file doubles as ARQDAT, so the same file is named twice. The upload name puts
        ' the code and question first, as in "V6_Q1_PC_USER.TXT".
        ARQLOG = TEMP_NAME & "\" & "$$$" & ARQSEM & ".LOG"
        ARQDAT = ARQLOG
        ARQTXT = ARQSEM & "_" & ARQQST & "_" & COMPUTER_NAME & "_" & USER_NAME & ".TXT"
        ARQFTP = "DADOSTXT/" & ARQTXT

        ' An existing log gets a new line "yy-MM-dd HH:mm:ss * text <<<". A missing log is created
        ' with only the timestamp and "<<<", so the text of that first call is not recorded.
        If File.Exists(ARQLOG) Then
            Dim con As StreamWriter = New StreamWriter(ARQLOG, True)
            con.WriteLine(DTHORAX & " * " & TEXTOX & " <<<")
            con.Close()
        Else
            Dim con As StreamWriter = New StreamWriter(ARQLOG)
            con.WriteLine(DTHORAX & " <<<")
            con.Close()
        End If

        ' Reuses FormFTPINS, the same form type that PELROTORINS shows.
        FTPGER = New FormFTPINS
        Application.ShowModelessDialog(FTPGER)
        FTPGER.Close()

        Return New ResultBuffer(New TypedValue() {New TypedValue(5005, "OKX")})
    End Function
    <LispFunction("PELROTORGERINS")> _
    Public Function PELROTORGERINS(ByVal rbfArgs As ResultBuffer) As ResultBuffer

        Dim args As Array = rbfArgs.AsArray()
        Dim tvRetCod As TypedValue = CType(args.GetValue(0), TypedValue)

        Dim FTPGER As FormFTPGERINS

        ' The series code is stored in XNSERIE before the form is created.
        XNSERIE = CType(tvRetCod.Value, String)
        FTPGER = New FormFTPGERINS
        ' Modal, so Close runs only after the user dismisses the form.
        Application.ShowModalDialog(FTPGER)
        FTPGER.Close()

        Return New ResultBuffer(New TypedValue() {New TypedValue(5005, "OKX")})
    End Function
    <LispFunction("PELROTORDTH000")> _
    Public Function PELROTORDTH000(ByVal rbfArgs As ResultBuffer) As ResultBuffer

        Dim args As Array = rbfArgs.AsArray()
        Dim tvRetCod As TypedValue = CType(args.GetValue(0), TypedValue)

        Dim FORMDTH As FormDTH000
        Dim RESBUF As ResultBuffer

        ' DDNT is the day count that FormDTH000 shows one message for.
        DDNT = CType(tvRetCod.Value, String)
        FORMDTH = New FormDTH000
        ' Modal display, closed once the user dismisses it. The call always returns "OKX".
        Application.ShowModalDialog(FORMDTH)
        FORMDTH.Close()

        RESBUF = New ResultBuffer(New TypedValue() {New TypedValue(CInt(CStr(5005)), "OKX")})
        PELROTORDTH000 = RESBUF

        Return PELROTORDTH000
    End Function



End Class
