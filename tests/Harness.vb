Imports System.Collections.Concurrent
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports System.Text.RegularExpressions
Imports System.Threading

''' <summary>
''' The stand-ins' files, copied from example/ into a folder of the test's and named by the
''' environment variables that the stand-ins read.
''' </summary>
Public MustInherit Class SimFiles
    Implements IDisposable

    Public ReadOnly Folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName

    Protected Sub New(ByVal files As String())
        For Each name As String In files
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "example", name), FileIn(name))
        Next
        Environment.SetEnvironmentVariable("SIMCONNECT_SIM", FileIn("fsx.txt"))
        Environment.SetEnvironmentVariable("FSUIPC_SIM", FileIn("fs9.txt"))
        Environment.SetEnvironmentVariable("MCHID_CLOCK", FileIn("clock.txt"))
    End Sub

    Public Function FileIn(ByVal name As String) As String
        Return Path.Combine(Folder, name)
    End Function

    ''' <summary>Sets one line NAME=value of a sim's file.</summary>
    Public Sub SetValue(ByVal name As String, ByVal line As String)
        Dim key As String = line.Split("="c)(0) & "="
        Write(name, String.Join(vbLf, File.ReadAllLines(FileIn(name)).Select(Function(l) If(l.StartsWith(key), line, l))))
    End Sub

    ''' <summary>Replaces a file at once, so that the stand-ins never read it half written.</summary>
    Public Sub Write(ByVal name As String, ByVal text As String)
        File.WriteAllText(FileIn(name) & ".new", text)
        File.Replace(FileIn(name) & ".new", FileIn(name), Nothing)
    End Sub

    Public Shared Sub WaitFor(ByVal condition As Func(Of Boolean), ByVal what As String, Optional ByVal seconds As Integer = 10)
        Dim limit As Date = Now.AddSeconds(seconds)
        Do Until condition()
            If Now > limit Then Throw New TimeoutException("waited for " & what)
            Thread.Sleep(20)
        Loop
    End Sub

    Public Shared Function Field(ByVal owner As Object, ByVal name As String) As Object
        Return owner.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(owner)
    End Function

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Folder, True)
    End Sub
End Class

''' <summary>
''' FormDC on a thread of its own, run as My.Application runs it. Message boxes are answered as
''' they come, Cancel where it is offered, and their texts kept in Messages.
''' </summary>
Public Class Link
    Inherits SimFiles

    Public Form As FormDC
    Public ReadOnly Messages As New ConcurrentQueue(Of String)
    Public ReadOnly UI As New Thread(AddressOf Run) With {.IsBackground = True}
    Private ReadOnly answered As New HashSet(Of Form)

    Public Sub New(ParamArray files As String())
        MyBase.New(files)
        UI.Start()
        WaitFor(Function() Form IsNot Nothing AndAlso Form.IsHandleCreated, "the window")
    End Sub

    Private Sub Run()
        Form = New FormDC
        Dim answering As New Windows.Forms.Timer With {.Interval = 100}
        AddHandler answering.Tick, AddressOf Answer
        answering.Start()
        Application.Run(Form)
        answering.Dispose()
    End Sub

    Private Sub Answer(ByVal sender As Object, ByVal e As EventArgs)
        Dim boxes As Form()
        Try
            boxes = Application.OpenForms.OfType(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm").ToArray()
        Catch ex As InvalidOperationException
            Return
        End Try
        For Each box As Form In boxes
            If answered.Add(box) Then
                Messages.Enqueue(CStr(Field(box, "msgbox_text")))
                Dim buttons As Button() = CType(Field(box, "buttons"), Button()).Where(Function(b) b IsNot Nothing).ToArray()
                Dim choice As Button = If(buttons.FirstOrDefault(Function(b) b.Text = "Cancel"), buttons(0))
                box.BeginInvoke(New MethodInvoker(AddressOf choice.PerformClick))
            End If
        Next
    End Sub

    Public Function Status(ByVal label As String) As String
        Return CType(Form.Controls("StatusStrip1"), StatusStrip).Items(label).Text
    End Function

    Public Sub WaitForStatus(ByVal label As String, ByVal text As String)
        WaitFor(Function() Status(label) = text, text)
    End Sub

    Public ReadOnly Property Chrono() As Chrono
        Get
            Return CType(Field(Form, "myChrono"), Chrono)
        End Get
    End Property

    Public Function Closed() As Boolean
        Return UI.Join(10000)
    End Function

    Public Overrides Sub Dispose()
        If UI.IsAlive Then Form.BeginInvoke(New MethodInvoker(AddressOf Form.Close))
        Closed()
        Dim fs9 As Thread = CType(Field(Form, "threadFS9"), Thread)
        If fs9 IsNot Nothing Then fs9.Join(5000)
        MyBase.Dispose()
    End Sub
End Class

''' <summary>
''' The program started as the README starts it, in a process of its own; the clock's display
''' lines are read from its standard output, and its buttons held through the clock's file.
''' </summary>
Public Class Program
    Inherits SimFiles

    Public ReadOnly Lines As New List(Of String)
    Private ReadOnly running As Process

    Public Sub New(ByVal dial As String, ParamArray files As String())
        MyBase.New(files)
        Dim start As New ProcessStartInfo("mono", "BeldeDex.exe") With {.UseShellExecute = False, .RedirectStandardOutput = True,
            .WorkingDirectory = AppDomain.CurrentDomain.BaseDirectory}
        start.EnvironmentVariables("DC_DIAL") = dial
        running = Process.Start(start)
        AddHandler running.OutputDataReceived, Sub(s, e)
                                                   If e.Data IsNot Nothing Then SyncLock Lines : Lines.Add(e.Data) : End SyncLock
                                               End Sub
        running.BeginOutputReadLine()
    End Sub

    ''' <summary>Waits for a display line that matches a pattern, and returns its place.</summary>
    Public Function WaitForLine(ByVal pattern As String, Optional ByVal after As Integer = 0, Optional ByVal seconds As Integer = 10) As Integer
        Dim found As Integer = -1
        WaitFor(Function()
                    SyncLock Lines
                        found = Lines.FindIndex(after, Function(l) Regex.IsMatch(l, "^" & pattern & "$"))
                    End SyncLock
                    Return found >= 0
                End Function, "the line '" & pattern & "'", seconds)
        Return found
    End Function

    Public Function LinesSince(ByVal first As Integer) As String()
        SyncLock Lines
            Return Lines.Skip(first).ToArray()
        End SyncLock
    End Function

    ''' <summary>Holds the buttons named by their letters (V, C, S) and no others.</summary>
    Public Sub Hold(ByVal buttons As String, Optional ByVal milliseconds As Integer = 250)
        Write("clock.txt", buttons)
        Thread.Sleep(milliseconds)
    End Sub

    ''' <summary>Waits for UT on the lower display, then steps it on by select presses.</summary>
    Public Sub StepFromUT(ByVal presses As Integer)
        WaitForLine("UT    12:34")
        For i As Integer = 1 To presses
            Press("S")
        Next
    End Sub

    Public Sub Press(ByVal buttons As String, Optional ByVal milliseconds As Integer = 250)
        Hold(buttons, milliseconds)
        Hold("")
    End Sub

    Public Function Ended() As Boolean
        Return running.WaitForExit(10000)
    End Function

    Public Overrides Sub Dispose()
        If Not running.HasExited Then running.Kill()
        MyBase.Dispose()
    End Sub
End Class
