Imports System.IO

''' <summary>
''' The drive-key jobs, on the kernel32 stand-in: "/" (the one drive Mono lists here) and E:\ as a
''' folder named by DRIVE_E, each with its .volume file.
''' </summary>
Public Class DriveKeyTests
    Private ReadOnly DriveE As String = Path.Combine(Harness.Temp, "E")
    ''' <summary>
    ''' Value of the XIVE setting before the test, put back by the teardown; if it was absent,
    ''' Setting(Nothing) deletes it again.
    ''' </summary>
    Private XIVE As String

    <SetUp>
    Public Sub MakeVolumes()
        Directory.CreateDirectory(DriveE)
        ' First line is the serial, second the label: the label test later expects "89ABCDEF" kept
        ' and "OLD" replaced, and this serial is answered as 89AB-CDEF.
        File.WriteAllText(Path.Combine(DriveE, ".volume"), "89ABCDEF" & vbLf & "OLD" & vbLf)
        ' "/" gets a serial and no label line; 0ABC1234 is expected back as 0ABC-1234.
        File.WriteAllText("/.volume", "0ABC1234" & vbLf)
        Environment.SetEnvironmentVariable("DRIVE_E", DriveE)
        ' Tests assume series V5 unless they change it; the old value is kept for the teardown.
        XIVE = Harness.Setting("XIVE", "V5")
    End Sub

    <TearDown>
    Public Sub RemoveVolumes()
        ' Deletes every .exe at the root, which covers the installers the tests write there, plus
        ' the volume file of "/".
        For Each installer As String In Directory.GetFiles("/", "*.exe").Concat({"/.volume"})
            File.Delete(installer)
        Next
        Harness.Setting("XIVE", XIVE)
    End Sub

    ''' <summary>Runs a command line and returns what it wrote on the command line too.</summary>
    Private Shared Function Echoed(line As String) As String
        Dim out As TextWriter = Console.Out
        Dim written As New StringWriter
        Console.SetOut(written)
        Try
            Harness.Run(line)
        Finally
            Console.SetOut(out)
        End Try
        Return written.ToString()
    End Function

    <Test>
    Public Sub VALNEROCHAVEX_ShowsAndEchoesTheCodeOfTheDriveWithTheInstaller()
        ' An installer at the root marks "/" as the drive whose code is shown.
        File.WriteAllText("/MEMORIALCADV5setup.exe", "")
        StringAssert.Contains("Código = 0ABC-1234", Echoed("VALNEROCHAVEX"))
        Assert.AreEqual(1, Harness.Boxes.Count)
        StringAssert.Contains("Código = 0ABC-1234", Harness.Boxes(0))
    End Sub

    <Test>
    Public Sub VALNEROCHAVEX_PicksTheInstallerNameBySeries()
        ' Under series V5 the expected installer is MEMORIALCADV5, so this TOPOCAD2000V5 file is
        ' not found; under V7 the name turns into TOPOCAD2000V7.
        File.WriteAllText("/TOPOCAD2000V5setup.exe", "")
        Harness.Run("VALNEROCHAVEX")
        CollectionAssert.AreEqual({"Instalador MEMORIALCADV5.EXE não econtrado."}, Harness.Boxes)
        Harness.Setting("XIVE", "V7")
        Harness.Run("VALNEROCHAVEX")
        CollectionAssert.AreEqual({"Instalador TOPOCAD2000V7.EXE não econtrado."}, Harness.Boxes)
        File.WriteAllText("/TOPOCAD2000V7setup.exe", "")
        Harness.Run("VALNEROCHAVEX")
        StringAssert.Contains("Código = 0ABC-1234", Harness.Boxes.Single())
    End Sub

    <Test>
    Public Sub VALNEROCHAVEX_ShowsAnErrorWhenTheDriveCannotBeRead()
        File.WriteAllText("/MEMORIALCADV5setup.exe", "")
        ' Without its .volume file the drive cannot be read, which gives the error box in place of
        ' the code.
        File.Delete("/.volume")
        Harness.Run("VALNEROCHAVEX")
        CollectionAssert.AreEqual({"Erro, não foi possivel conseguir dados para a chave."}, Harness.Boxes)
    End Sub

    <Test>
    Public Sub VALNEROINFONCHAVEX_AnswersTheSerialOfTheDriveWithTheInstaller()
        ' Answers the empty string until an installer exists, and again for a series whose
        ' installer is not at the root.
        Assert.AreEqual("""""", Harness.Run("(VALNEROINFONCHAVEX ""V5"")"))
        File.WriteAllText("/MEMORIALCADV5setup.exe", "")
        Assert.AreEqual("""0ABC-1234""", Harness.Run("(VALNEROINFONCHAVEX ""V5"")"))
        Assert.AreEqual("""""", Harness.Run("(VALNEROINFONCHAVEX ""V8"")"))
    End Sub

    <Test>
    Public Sub VALNEROINFOCHAVEX_AnswersTheSerialOfTheLetter()
        Assert.AreEqual("""89AB-CDEF""", Harness.Run("(VALNEROINFOCHAVEX ""E"")"))
        ' A new serial in the file changes the next answer, so the serial is read afresh on each
        ' call.
        File.WriteAllText(Path.Combine(DriveE, ".volume"), "0ABC1234" & vbLf)
        Assert.AreEqual("""0ABC-1234""", Harness.Run("(VALNEROINFOCHAVEX ""E"")"))
        Assert.IsEmpty(Harness.Boxes)
    End Sub

    <Test>
    Public Sub VALNEROINFOCHAVEX_ShowsAnErrorAndAnswers00ForAnUnreadableLetter()
        ' No DRIVE_Q is set, so Q cannot be read: one error box, and "00-" as the answer.
        Assert.AreEqual("""00-""", Harness.Run("(VALNEROINFOCHAVEX ""Q"")"))
        CollectionAssert.AreEqual({"Erro, não foi possivel conseguir dados para a chave."}, Harness.Boxes)
    End Sub

    <Test>
    Public Sub VALNERO_LABEL_PENDRIVE_SetsTheLabelAndKeepsTheSerial()
        ' The doubled backslash is unescaped by the host, so the function gets E:\ and "NOVO".
        Assert.AreEqual("""OKX""", Harness.Run("(VALNERO_LABEL_PENDRIVE ""E:\\"" ""NOVO"")"))
        Assert.AreEqual({"89ABCDEF", "NOVO"}, File.ReadAllLines(Path.Combine(DriveE, ".volume")))
    End Sub

End Class
