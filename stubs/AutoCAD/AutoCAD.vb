' Stand-in for AutoCAD (a CAD host, not rebuilt): only the Autodesk.AutoCAD members that PELROTOR
' calls, and Host, the host's part: load the plug-in, run its commands and LISP functions by name.
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.Runtime
    Public Interface IExtensionApplication
        Sub Initialize()
        Sub Terminate()
    End Interface

    <AttributeUsage(AttributeTargets.Method)>
    Public Class CommandMethodAttribute
        Inherits Attribute
        Public ReadOnly GlobalName As String
        Public Sub New(globalName As String)
            Me.GlobalName = globalName
        End Sub
    End Class

    <AttributeUsage(AttributeTargets.Method)>
    Public Class LispFunctionAttribute
        Inherits Attribute
        Public ReadOnly GlobalName As String
        Public Sub New(globalName As String)
            Me.GlobalName = globalName
        End Sub
    End Class
End Namespace

Namespace Autodesk.AutoCAD.DatabaseServices
    Public Structure TypedValue
        Public ReadOnly TypeCode As Short
        Public ReadOnly Value As Object
        Public Sub New(typeCode As Integer, value As Object)
            Me.TypeCode = CShort(typeCode)
            Me.Value = value
        End Sub
    End Structure

    Public Class ResultBuffer
        Private ReadOnly Values As TypedValue()
        Public Sub New(ParamArray values As TypedValue())
            Me.Values = values
        End Sub
        Public Function AsArray() As TypedValue()
            Return Values
        End Function
    End Class
End Namespace

Namespace Autodesk.AutoCAD.EditorInput
    Public Class Editor
        ''' <summary>
        ''' Unlike AutoCAD's Editor.WriteMessage, which writes to the command line window and takes
        ''' format arguments, this stub writes the bare text to standard output, which is what lets
        ''' tests capture it by redirecting Console.Out.
        ''' </summary>
        Public Sub WriteMessage(message As String)
            Console.Write(message)
        End Sub
    End Class
End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices
    Public Class Document
        Public ReadOnly Property Editor As New EditorInput.Editor
    End Class

    Public Class DocumentCollection
        ''' <summary>
        ''' This stub always gives the same single document, whereas AutoCAD's MdiActiveDocument can
        ''' be null when no drawing is open.
        ''' </summary>
        Public ReadOnly Property MdiActiveDocument As New Document
    End Class

    Public NotInheritable Class Application
        Public Shared ReadOnly Property DocumentManager As New DocumentCollection
        Public Shared Function ShowModalDialog(form As Form) As DialogResult
            Return form.ShowDialog()
        End Function
        Public Shared Sub ShowModelessDialog(form As Form)
            Try
                form.Show()
            Catch ex As ObjectDisposedException When form.IsDisposed
                ' Mono's Show reaches for the handle of a minimized form that its own Load closed.
            End Try
        End Sub
    End Class
End Namespace

Namespace Autodesk.AutoCAD
    ''' <summary>Loads a plug-in and runs command lines against it, as AutoCAD's command line does.</summary>
    Public Class Host
        Private ReadOnly Plugin As Assembly
        Private ReadOnly Extension As IExtensionApplication
        Private ReadOnly Instances As New Dictionary(Of Type, Object)

        Public Sub New(dllPath As String)
            Plugin = Assembly.LoadFrom(dllPath)
            Dim appType As Type = Plugin.GetTypes().First(Function(t) GetType(IExtensionApplication).IsAssignableFrom(t))
            Extension = CType(Activator.CreateInstance(appType), IExtensionApplication)
            Instances(appType) = Extension
            Extension.Initialize()
        End Sub

        ''' <summary>A bare name runs that command; (NAME "a" "b") calls that LISP function. Returns what is echoed.</summary>
        Public Function Run(line As String) As String
            ' Only double-quoted string arguments match, and each becomes a type 5005 value; a
            ' line with numbers or symbols as arguments fails this pattern and is then looked up
            ' as a command name, unlike AutoCAD's LISP, which passes those too.
            Dim lisp As Match = Regex.Match(line.Trim(), "^\((\S+)((?:\s+""(?:[^""\\]|\\.)*"")*)\s*\)$")
            Dim name As String = If(lisp.Success, lisp.Groups(1).Value, line.Trim())
            Dim method As MethodInfo = Find(name, lisp.Success)
            If method Is Nothing Then Return If(lisp.Success, "; error: no function definition: " & name, "Unknown command """ & name & """.")
            If Not Instances.ContainsKey(method.DeclaringType) Then Instances(method.DeclaringType) = Activator.CreateInstance(method.DeclaringType)
            Dim echo As String = ""
            Try
                If lisp.Success Then
                    Dim args As TypedValue() = Regex.Matches(lisp.Groups(2).Value, """((?:[^""\\]|\\.)*)""").Cast(Of Match)() _
                        .Select(Function(m) New TypedValue(5005, Regex.Replace(m.Groups(1).Value, "\\(.)", "$1"))).ToArray()
                    Dim result As ResultBuffer = CType(method.Invoke(Instances(method.DeclaringType), {New ResultBuffer(args)}), ResultBuffer)
                    echo = Printed(result)
                Else
                    method.Invoke(Instances(method.DeclaringType), Nothing)
                End If
            Catch ex As TargetInvocationException
                echo = "; error: " & ex.InnerException.Message
            End Try
            ' The host's own loop handles pending window messages between commands.
            System.Windows.Forms.Application.DoEvents()
            Return echo
        End Function

        Private Function Find(name As String, lisp As Boolean) As MethodInfo
            For Each method As MethodInfo In Plugin.GetTypes().SelectMany(Function(t) t.GetMethods())
                Dim globalName As String = If(lisp, method.GetCustomAttribute(Of LispFunctionAttribute)()?.GlobalName, method.GetCustomAttribute(Of CommandMethodAttribute)()?.GlobalName)
                If String.Equals(globalName, name, StringComparison.OrdinalIgnoreCase) Then Return method
            Next
            Return Nothing
        End Function

        Private Shared Function Printed(result As ResultBuffer) As String
            If result Is Nothing Then Return "nil"
            Dim values As String() = result.AsArray().Select(Function(v) """" & CStr(v.Value) & """").ToArray()
            Return If(values.Length = 1, values(0), "(" & String.Join(" ", values) & ")")
        End Function

        Public Sub Terminate()
            Extension.Terminate()
        End Sub

        ''' <summary>PELROTOR.dll's path as the argument, then one command line per input line.</summary>
        Public Shared Sub Main(args As String())
            Dim acad As New Host(args(0))
            Console.Write("Command: ")
            Dim line As String = Console.ReadLine()
            While line IsNot Nothing
                If line.Trim() <> "" Then Console.WriteLine(acad.Run(line))
                Console.Write("Command: ")
                line = Console.ReadLine()
            End While
            acad.Terminate()
        End Sub
    End Class
End Namespace
