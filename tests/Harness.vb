Imports System.IO
Imports System.Reflection
Imports Autodesk.AutoCAD

''' <summary>
''' The AutoCAD stand-in with bin/PELROTOR.dll loaded, as the host loads it, in Windows' environment.
''' </summary>
<SetUpFixture>
Public Class Harness
    Public Shared Acad As Host
    Public Shared Temp As String = Path.Combine(Path.GetTempPath(), "pelrotor-tests")
    Public Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(TestContext.CurrentContext.TestDirectory, ".."))
    ''' <summary>The texts of the message boxes that the last Run showed, in order.</summary>
    Public Shared ReadOnly Boxes As New List(Of String)

    <OneTimeSetUp>
    Public Sub Load()
        If Directory.Exists(Temp) Then Directory.Delete(Temp, True)
        Directory.CreateDirectory(Temp)
        Environment.SetEnvironmentVariable("COMPUTERNAME", "PC01")
        Environment.SetEnvironmentVariable("USERNAME", "ana")
        Environment.SetEnvironmentVariable("TEMP", Temp)
        Acad = New Host(Path.Combine(TestContext.CurrentContext.TestDirectory, "PELROTOR.dll"))
    End Sub

    <OneTimeTearDown>
    Public Sub Unload()
        Acad.Terminate()
    End Sub

    ''' <summary>
    ''' Runs a command line. Each message box it shows is recorded in Boxes and answered with the
    ''' next of answers (OK past them); each other window, once no box is open, is handed to window,
    ''' or closed as a person would. Then waits up to 10 s for shown boxes, since those of a worker
    ''' thread come late.
    ''' </summary>
    Public Shared Function Run(line As String, Optional answers As DialogResult() = Nothing, Optional window As Action(Of Form) = Nothing, Optional shown As Integer = 0) As String
        Dim seen As New HashSet(Of Form)
        Boxes.Clear()
        Using clock As New Timer With {.Interval = 100}
            AddHandler clock.Tick,
                Sub()
                    Dim forms As List(Of Form) = Application.OpenForms.Cast(Of Form)().Where(Function(f) Not seen.Contains(f)).ToList()
                    Dim open As List(Of Form) = forms.Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
                    For Each box As Form In open
                        seen.Add(box)
                        Boxes.Add(CStr(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box)))
                        box.DialogResult = If(answers IsNot Nothing AndAlso Boxes.Count <= answers.Length, answers(Boxes.Count - 1), DialogResult.OK)
                    Next
                    If open.Count > 0 Then Return
                    For Each other As Form In forms
                        seen.Add(other)
                        ' Posted, so that the boxes it opens find this timer free to tick.
                        If window Is Nothing Then other.Close() Else other.BeginInvoke(window, other)
                    Next
                End Sub
            clock.Start()
            Run = Acad.Run(line)
            Dim until As Date = Now.AddSeconds(10)
            While Boxes.Count < shown AndAlso Now < until
                Application.DoEvents()
                Threading.Thread.Sleep(50)
            End While
        End Using
    End Function

    ''' <summary>Starts a stand-in server of stubs/ on 127.0.0.1; returns it, and its port through port.</summary>
    Public Shared Function Serve(python As String, script As String, arguments As String, ByRef port As String) As Process
        Dim server As Process = Process.Start(New ProcessStartInfo(python, """" & Path.Combine(Root, "stubs", script) & """ " & arguments) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        port = server.StandardOutput.ReadLine()
        Return server
    End Function

    ''' <summary>Sets a value of HKCU\Software\VALNERO, or deletes it for Nothing; returns the value it had.</summary>
    Public Shared Function Setting(name As String, value As String) As String
        Dim key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.CurrentUser.CreateSubKey("Software\VALNERO")
        Dim old As String = CStr(key.GetValue(name))
        If value Is Nothing Then key.DeleteValue(name, False) Else key.SetValue(name, value)
        Return old
    End Function
End Class
