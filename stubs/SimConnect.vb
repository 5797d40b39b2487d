' Stand-in for Microsoft.FlightSimulator.SimConnect, FSX's managed client: FSX can't run here.
' FSX counts as running while the file named by the environment variable SIMCONNECT_SIM exists;
' it holds lines NAME=value, one for each simulation variable asked for.
Imports System.Collections.Generic
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices

Namespace Microsoft.FlightSimulator.SimConnect

    Public Enum SIMCONNECT_DATATYPE
        FLOAT64
    End Enum

    Public Enum SIMCONNECT_PERIOD
        SIM_FRAME
    End Enum

    Public Enum SIMCONNECT_DATA_REQUEST_FLAG
        [DEFAULT]
    End Enum

    Public Class SIMCONNECT_RECV
    End Class

    Public Class SIMCONNECT_RECV_OPEN
        Inherits SIMCONNECT_RECV
    End Class

    Public Class SIMCONNECT_RECV_EXCEPTION
        Inherits SIMCONNECT_RECV
        Public dwException As UInteger
    End Class

    Public Class SIMCONNECT_RECV_SIMOBJECT_DATA
        Inherits SIMCONNECT_RECV
        Public dwRequestID As UInteger
        Public dwData As Object()
    End Class

    Public Class SimConnect
        Implements IDisposable

        Public Delegate Sub RecvOpenEventHandler(ByVal sender As SimConnect, ByVal data As SIMCONNECT_RECV_OPEN)
        Public Delegate Sub RecvQuitEventHandler(ByVal sender As SimConnect, ByVal data As SIMCONNECT_RECV)
        Public Delegate Sub RecvExceptionEventHandler(ByVal sender As SimConnect, ByVal data As SIMCONNECT_RECV_EXCEPTION)
        Public Delegate Sub RecvSimobjectDataEventHandler(ByVal sender As SimConnect, ByVal data As SIMCONNECT_RECV_SIMOBJECT_DATA)

        Public Event OnRecvOpen As RecvOpenEventHandler
        Public Event OnRecvQuit As RecvQuitEventHandler
        Public Event OnRecvException As RecvExceptionEventHandler
        Public Event OnRecvSimobjectData As RecvSimobjectDataEventHandler

        ' Exception number sent when a requested variable is unknown to the sim.
        Private Const UNKNOWN_VARIABLE As UInteger = 1

        Private ReadOnly simFile As String = Environment.GetEnvironmentVariable("SIMCONNECT_SIM")
        ' Mono's internal XplatUI.PostMessage, and the window and user message to post to it.
        Private ReadOnly postMessage As MethodInfo
        Private ReadOnly postArguments As Object()
        Private ReadOnly definitions As New Dictionary(Of Integer, List(Of String))
        Private ReadOnly structures As New Dictionary(Of Integer, Type)
        Private requested, definition As Integer
        Private frameTimer As Threading.Timer
        Private opened As Boolean

        Public Sub New(ByVal szName As String, ByVal hWnd As IntPtr, ByVal UserEventWin32 As UInteger, ByVal hEventHandle As Threading.WaitHandle, ByVal ConfigIndex As UInteger)
            If String.IsNullOrEmpty(simFile) OrElse Not File.Exists(simFile) Then
                Throw New COMException("No simulator is running", &H80004005)
            End If
            Dim forms As Assembly = GetType(Windows.Forms.Form).Assembly
            Dim msg As Object = [Enum].ToObject(forms.GetType("System.Windows.Forms.Msg"), CInt(UserEventWin32))
            postMessage = forms.GetType("System.Windows.Forms.XplatUI").GetMethod("PostMessage", BindingFlags.Static Or BindingFlags.NonPublic, Nothing,
                {GetType(IntPtr), msg.GetType(), GetType(IntPtr), GetType(IntPtr)}, Nothing)
            postArguments = {hWnd, msg, IntPtr.Zero, IntPtr.Zero}
        End Sub

        ''' <summary>
        ''' UnitsName, DatumType and fEpsilon are ignored: the value goes on exactly as written in
        ''' the file, with no unit conversion, unlike SimConnect.
        ''' </summary>
        Public Sub AddToDataDefinition(ByVal DefineID As [Enum], ByVal DatumName As String, ByVal UnitsName As String, ByVal DatumType As SIMCONNECT_DATATYPE, ByVal fEpsilon As Single, ByVal DatumID As UInteger)
            Dim id As Integer = Convert.ToInt32(DefineID)
            If Not definitions.ContainsKey(id) Then definitions(id) = New List(Of String)
            definitions(id).Add(DatumName)
        End Sub

        Public Sub RegisterDataDefineStruct(Of T)(ByVal dwID As [Enum])
            structures(Convert.ToInt32(dwID)) = GetType(T)
        End Sub

        ''' <summary>
        ''' Only the last request is kept, and ObjectID, Flags, origin, interval and limit are
        ''' ignored; SimConnect serves each request separately.
        ''' </summary>
        Public Sub RequestDataOnSimObject(ByVal RequestID As [Enum], ByVal DefineID As [Enum], ByVal ObjectID As UInteger, ByVal Period As SIMCONNECT_PERIOD, ByVal Flags As SIMCONNECT_DATA_REQUEST_FLAG, ByVal origin As UInteger, ByVal interval As UInteger, ByVal limit As UInteger)
            requested = Convert.ToInt32(RequestID)
            definition = Convert.ToInt32(DefineID)
            ' Any other period sends nothing here, whereas SimConnect would send data on that
            ' period.
            If Period = SIMCONNECT_PERIOD.SIM_FRAME Then
                frameTimer = New Threading.Timer(AddressOf PostFrame, Nothing, 30, 30)
            End If
        End Sub

        ' Tells the window that a message is waiting, as the real client does with UserEventWin32.
        Private Sub PostFrame(ByVal state As Object)
            Try
                postMessage.Invoke(Nothing, postArguments)
            Catch ex As Exception
                ' The window is gone: nobody is left to receive.
            End Try
        End Sub

        ' Hands the waiting message to the handlers, on the caller's thread.
        Public Sub ReceiveMessage()
            If frameTimer Is Nothing Then Return
            Dim lines As String()
            Try
                lines = File.ReadAllLines(simFile)
            Catch ex As IOException
                Dispose()
                RaiseEvent OnRecvQuit(Me, New SIMCONNECT_RECV)
                Return
            End Try
            If Not opened Then
                opened = True
                RaiseEvent OnRecvOpen(Me, New SIMCONNECT_RECV_OPEN)
                Return
            End If
            Dim values As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)
            For Each line As String In lines
                Dim parts As String() = line.Split("="c)
                If parts.Length = 2 Then values(parts(0).Trim()) = Double.Parse(parts(1), Globalization.CultureInfo.InvariantCulture)
            Next
            Dim names As List(Of String) = definitions(definition)
            Dim buffer As IntPtr = Marshal.AllocHGlobal(names.Count * 8)
            Try
                For i As Integer = 0 To names.Count - 1
                    If Not values.ContainsKey(names(i)) Then
                        Dispose()
                        RaiseEvent OnRecvException(Me, New SIMCONNECT_RECV_EXCEPTION With {.dwException = UNKNOWN_VARIABLE})
                        Return
                    End If
                    Marshal.WriteInt64(buffer, i * 8, BitConverter.DoubleToInt64Bits(values(names(i))))
                Next
                Dim data As New SIMCONNECT_RECV_SIMOBJECT_DATA With {.dwRequestID = CUInt(requested)}
                data.dwData = {Marshal.PtrToStructure(buffer, structures(definition))}
                RaiseEvent OnRecvSimobjectData(Me, data)
            Finally
                Marshal.FreeHGlobal(buffer)
            End Try
        End Sub

        ''' <summary>
        ''' This only stops the timer; SimConnect's Dispose also closes the link to the sim.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If frameTimer IsNot Nothing Then frameTimer.Dispose()
            frameTimer = Nothing
        End Sub
    End Class

End Namespace
