' Stand-in for the FSUIPC client, FS9's link: FS9 can't run here.
' FS9 counts as running while the file named by the environment variable FSUIPC_SIM exists; it
' holds lines offset=value, the offset in hex.
Imports System.Collections.Generic
Imports System.IO

Namespace FSUIPC

    Public Enum FSUIPCError
        FSUIPC_ERR_NOFS
        FSUIPC_ERR_SENDMSG
    End Enum

    Public Class FSUIPCException
        Inherits Exception

        Private ReadOnly code As FSUIPCError

        Public Sub New(ByVal code As FSUIPCError, ByVal message As String)
            MyBase.New(message)
            Me.code = code
        End Sub

        Public ReadOnly Property FSUIPCErrorCode() As FSUIPCError
            Get
                Return code
            End Get
        End Property
    End Class

    Public MustInherit Class Offset
        Friend Shared ReadOnly All As New List(Of Offset)
        Friend ReadOnly Address As Integer

        Protected Sub New(ByVal address As Integer)
            Me.Address = address
            SyncLock All
                All.Add(Me)
            End SyncLock
        End Sub

        Friend MustOverride Sub SetFrom(ByVal value As Double)
    End Class

    Public Class Offset(Of T)
        Inherits Offset

        Private current As T

        Public Sub New(ByVal address As Integer)
            MyBase.New(address)
        End Sub

        ''' <summary>
        ''' Value has no setter and Process only reads, so nothing is ever written to the sim,
        ''' unlike the FSUIPC client, whose Process also writes the offsets that were changed.
        ''' </summary>
        Public ReadOnly Property Value() As T
            Get
                Return current
            End Get
        End Property

        Friend Overrides Sub SetFrom(ByVal value As Double)
            current = CType(Convert.ChangeType(value, GetType(T)), T)
        End Sub
    End Class

    Public Class FSUIPCConnection

        Private Shared ReadOnly Property SimFile() As String
            Get
                Return Environment.GetEnvironmentVariable("FSUIPC_SIM")
            End Get
        End Property

        Public Shared Sub Open()
            If String.IsNullOrEmpty(SimFile) OrElse Not File.Exists(SimFile) Then
                Throw New FSUIPCException(FSUIPCError.FSUIPC_ERR_NOFS, "FS9 is not running")
            End If
        End Sub

        ' Reads every offset created so far from the sim, in one round trip of about a frame.
        Public Shared Sub Process()
            Threading.Thread.Sleep(20)
            Dim lines As String()
            Try
                lines = File.ReadAllLines(SimFile)
            Catch ex As IOException
                Throw New FSUIPCException(FSUIPCError.FSUIPC_ERR_SENDMSG, "The link to FS9 is lost")
            End Try
            Dim values As New Dictionary(Of Integer, Double)
            For Each line As String In lines
                Dim parts As String() = line.Split("="c)
                If parts.Length = 2 Then values(Convert.ToInt32(parts(0).Trim(), 16)) = Double.Parse(parts(1), Globalization.CultureInfo.InvariantCulture)
            Next
            SyncLock Offset.All
                For Each o As Offset In Offset.All
                    If values.ContainsKey(o.Address) Then o.SetFrom(values(o.Address))
                Next
            End SyncLock
        End Sub
    End Class

End Namespace
