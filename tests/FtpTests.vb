Imports System.IO
Imports System.Text.RegularExpressions

''' <summary>The FTP jobs, against stubs/ftpd.py serving a folder of this run's own.</summary>
Public Class FtpTests
    ''' <summary>
    ''' Folder that ftpd.py serves, so each upload can be checked as a local file.
    ''' </summary>
    Private ReadOnly Served As String = Path.Combine(Harness.Temp, "ftp")
    Private Server As Process
    Private ServerRoot, XFTP As String

    <OneTimeSetUp>
    Public Sub StartServer()
        ' The remote folders the jobs write to and list must exist before the server starts
        ' serving.
        For Each folder As String In {"DADOSINS", "DADOSINS000", "DADOSINSVIR", "DADOSTXT"}
            Directory.CreateDirectory(Path.Combine(Served, folder))
        Next
        Dim port As String = Nothing
        ' The folder path is quoted so that a temp path with spaces reaches the script as one
        ' argument.
        Server = Harness.Serve("/usr/bin/python3", "ftpd.py", """" & Served & """", port)
        ServerRoot = "ftp://127.0.0.1:" & port & "/"
        XFTP = Harness.Setting("XFTP", ServerRoot)
    End Sub

    <OneTimeTearDown>
    Public Sub StopServer()
        Server.Kill()
        Harness.Setting("XFTP", XFTP)
    End Sub

    ''' <summary>Waits for the upload of the local file to stand on the server under name.</summary>
    Private Sub AssertUploaded(local As String, name As String)
        ' Uploads can still be running when Run returns, so this polls every 100 ms for up to 10 s
        ' until the remote file exists with the local content; FileAssert then reports a mismatch
        ' or a missing file.
        Dim remote As String = Path.Combine(Served, name)
        Dim until As Date = Now.AddSeconds(10)
        While Not (File.Exists(remote) AndAlso File.ReadAllText(remote) = File.ReadAllText(local)) AndAlso Now < until
            Threading.Thread.Sleep(100)
        End While
        FileAssert.AreEqual(local, remote)
    End Sub

    ''' <summary>Runs line with the FTP root on a port where no server listens.</summary>
    Private Sub RunWithoutServer(line As String)
        ' Port 1 has no listener, so each FTP call of the job fails; Finally restores the server's
        ' root for later tests.
        Harness.Setting("XFTP", "ftp://127.0.0.1:1/")
        Try
            Harness.Run(line)
        Finally
            Harness.Setting("XFTP", ServerRoot)
        End Try
    End Sub

    <Test>
    Public Sub PELROTORINS_UploadsTheIpgToTheFolderOfTheKey()
        ' TEMP is set to Harness.Temp, so the job reads its $$$V5.IPG from here.
        Dim ipg As String = Path.Combine(Harness.Temp, "$$$V5.IPG")
        File.WriteAllText(ipg, "ipg 1")
        Assert.AreEqual("""OKX""", Harness.Run("(PELROTORINS ""V5"" ""V5A000123"")"))
        ' The remote name is the key, the computer name and the upper-cased user name:
        ' V5A000123_PC01_ANA.TXT; this key goes to DADOSINS000, while V5A100123 below goes to
        ' DADOSINS.
        AssertUploaded(ipg, "DADOSINS000/V5A000123_PC01_ANA.TXT")
        File.WriteAllText(ipg, "ipg 2")
        Harness.Run("(PELROTORINS ""V5"" ""V5A100123"")")
        AssertUploaded(ipg, "DADOSINS/V5A100123_PC01_ANA.TXT")
        ' No $$$V7.IPG was written; shown:=1 makes Run wait for the one box, which may come after
        ' Run returns.
        Harness.Run("(PELROTORINS ""V7"" ""V7A100123"")", shown:=1)
        StringAssert.Contains("NÃO FOI ENVIADO", Harness.Boxes.Single())
    End Sub

    <Test>
    Public Sub PELROTORINSVIR_UploadsTheVir()
        Dim vir As String = Path.Combine(Harness.Temp, "$$$V5.VIR")
        File.WriteAllText(vir, "vir")
        Assert.AreEqual("""OKX""", Harness.Run("(PELROTORINSVIR ""V5"" ""V5A100123"")"))
        AssertUploaded(vir, "DADOSINSVIR/V5A100123_PC01_ANA.TXT")
        Harness.Run("(PELROTORINSVIR ""V7"" ""V7A100123"")", shown:=1)
        StringAssert.Contains("NÃO FOI ENVIADO", Harness.Boxes.Single())
    End Sub

    <Test>
    Public Sub PELROTORTXT_StartsTheLogThenAppendsAndUploadsIt()
        Dim log As String = Path.Combine(Harness.Temp, "$$$V6.LOG")
        Assert.AreEqual("""OKX""", Harness.Run("(PELROTORTXT ""V6"" ""primeiro"" ""Q1"")"))
        ' The first call writes only a timestamp line ending in "<<<", without the message
        ' "primeiro".
        StringAssert.IsMatch("^\d\d-\d\d-\d\d \d\d:\d\d:\d\d <<<$", File.ReadAllLines(log).Single())
        AssertUploaded(log, "DADOSTXT/V6_Q1_PC01_ANA.TXT")
        Harness.Run("(PELROTORTXT ""V6"" ""segundo"" ""Q1"")")
        ' Later calls append a timestamped "* message <<<" line, and the whole log is uploaded
        ' again under the same name.
        StringAssert.IsMatch("^\d\d-\d\d-\d\d \d\d:\d\d:\d\d \* segundo <<<$", File.ReadAllLines(log)(1))
        AssertUploaded(log, "DADOSTXT/V6_Q1_PC01_ANA.TXT")
    End Sub

    <Test>
    Public Sub PELROTORLISTAINS_WritesTheKeysInstallationsOrNothing()
        ' The third name belongs to another key, so the listing must leave it out.
        For Each name As String In {"V5A200123_PC01_ANA.TXT", "V5A200123_PC02_BIA.TXT", "V5A999999_PC03_CAI.TXT"}
            File.WriteAllText(Path.Combine(Served, "DADOSINS", name), "")
        Next
        ' This job answers "OK", not "OKX" as the upload jobs do.
        Assert.AreEqual("""OK""", Harness.Run("(PELROTORLISTAINS ""V5A200123"")"))
        Dim list As String = Path.Combine(Harness.Temp, "$$$V5A200123")
        CollectionAssert.AreEqual({"V5A200123_PC01_ANA.TXT", "V5A200123_PC02_BIA.TXT"}, File.ReadAllLines(list))
        RunWithoutServer("(PELROTORLISTAINS ""V5A200123"")")
        ' With no server the listing fails, and the list file is still rewritten, now empty.
        Assert.IsEmpty(File.ReadAllText(list))
    End Sub

    <Test>
    Public Sub PELROTORGERINS_ListsTheKeysInstallationsAndRemovesAnotherOnYes()
        ' The third name does not follow key_PC_USER and is absent from what the form lists.
        For Each name As String In {"V5A300123_PC01_ANA.TXT", "V5A300123_PC02_BIA.TXT", "V5A300123_XXX_PC04.TXT"}
            File.WriteAllText(Path.Combine(Served, "DADOSINS", name), "")
        Next
        Dim other As String = Path.Combine(Served, "DADOSINS", "V5A300123_PC02_BIA.TXT")
        Dim listed, afterNo, afterYes As String(), ownEnabled, otherEnabled, keptOnNo As Boolean
        ' Boxes are answered in order: No to the first removal, OK to the kept notice, Yes to the
        ' second removal, then OK to the success notice.
        Harness.Run("(PELROTORGERINS ""V5A300123"")", {DialogResult.No, DialogResult.OK, DialogResult.Yes},
            Sub(form)
                Dim list As ListBox = CType(form.Controls("LSTLISTAINS"), ListBox)
                Dim remove As Button = CType(form.Controls("BTREMOVE"), Button)
                listed = list.Items.Cast(Of String).ToArray()
                ' PC01 > ANA is this machine and user, so selecting it disables the remove button.
                list.SelectedItem = "V5A300123 > PC01 > ANA"
                ownEnabled = remove.Enabled
                list.SelectedItem = "V5A300123 > PC02 > BIA"
                otherEnabled = remove.Enabled
                remove.PerformClick()
                afterNo = list.Items.Cast(Of String).ToArray()
                ' The first click was answered No, so the other installation must still be on the
                ' server.
                keptOnNo = File.Exists(other)
                remove.PerformClick()
                afterYes = list.Items.Cast(Of String).ToArray()
                form.Close()
            End Sub)
        CollectionAssert.AreEqual({"V5A300123 > PC01 > ANA", "V5A300123 > PC02 > BIA"}, listed)
        Assert.IsFalse(ownEnabled)
        Assert.IsTrue(otherEnabled)
        Assert.AreEqual(listed, afterNo)
        Assert.IsTrue(keptOnNo)
        CollectionAssert.AreEqual({"V5A300123 > PC01 > ANA"}, afterYes)
        Assert.IsFalse(File.Exists(other))
        ' Boxes(1) is the notice after the No; Boxes(3) is the one after the Yes.
        StringAssert.Contains("FOI MANTIDO", Harness.Boxes(1))
        StringAssert.Contains("EXCLUIDO COM SUCESSO", Harness.Boxes(3))
        ' With no server the form cannot list, which gives a single NÃO FOI LISTADO box.
        RunWithoutServer("(PELROTORGERINS ""V5A300123"")")
        StringAssert.Contains("NÃO FOI LISTADO", Harness.Boxes.Single())
    End Sub
End Class
