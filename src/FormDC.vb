' Bridges a USB HID clock gauge and a flight simulator, copying battery, bus voltage, temperature,
' UTC and local time, and on-ground values into the Chrono object's m_Planedata. When the form is
' shown, it looks for FSX through SimConnect first, then FS9 through FSUIPC. HID notifications
' arrive as window messages that DefWndProc turns into the form's gauge events: plugging the
' matching device creates and starts the Chrono, reads pass the 8-byte report to Chrono.Bufferin,
' and unplugging closes the form. FSX data is pushed to handlers on the UI thread through
' ReceiveMessage, while FS9 is polled on a separate thread until the shared aborting flag is set.
' myChrono stays Nothing until the gauge is plugged, so every writer checks it first.
Imports System.Threading
Imports System.Runtime.InteropServices

'FSX
Imports Microsoft.FlightSimulator.SimConnect

' FS9
Imports FSUIPC

Public Class FormDC

    '******************************************************************************************
    ' HID Events handler
    '******************************************************************************************

    Public Event OnGaugePlugged(ByVal DeviceHandle As Integer)
    ''' <summary>
    ''' Each of these events is raised by DefWndProc from a HID window message, with LParam passed
    ''' as the device handle, and is handled by this form itself.
    ''' </summary>
    Public Event OnGaugeUnPlugged(ByVal DeviceHandle As Integer)
    Public Event OnGaugeChange(ByVal DeviceHandle As Integer)
    Public Event OnGaugeRead(ByVal DeviceHandle As Integer)

    ''' <summary>
    ''' Created only when the matching gauge is plugged; before that the SimConnect handler and the
    ''' FS9 thread skip writing m_Planedata.
    ''' </summary>
    Dim myChrono As Chrono

    '*******************************************
    ' To stop evrything before closing the app
    Dim aborting As Boolean = False

#Region " COM Imports & Constants "

    ' User-defined win32 event 
    Private Const WM_USER_SIMCONNECT As Integer = &H402

#End Region
#Region " Private Members "

   
    ' FS9 Thread
    Private threadFS9 As Thread

    ''' <summary>
    ''' Set by IsSim when the FSX connection opens; DefWndProc pumps its messages, and
    ''' fsx_onReceiveQuit disposes it and resets it to Nothing.
    ''' </summary>
    Private Fsx_SimConnect As SimConnect


    Public Enum PriorityGroup
        SIMCONNECT_GROUP_PRIORITY_HIGHEST = 1
        SIMCONNECT_GROUP_PRIORITY_STANDARD = 1900000000
    End Enum

    ''' <summary>
    ''' Identifier of the data definition that InitFsx builds field by field and registers against
    ''' Struct1.
    ''' </summary>
    Public Enum StrucDef
        Struct1 = 1
    End Enum

    ' this is how you declare a data structure so that 
    ' SimConnect can fill it
    <StructLayout(LayoutKind.Sequential, Pack:=1)> _
    Public Structure Struct1
        ''' <summary>
        ''' Field order must match the datum indices 0 to 6 given to AddToDataDefinition in InitFsx,
        ''' because sequential layout with Pack 1 lets SimConnect place the seven FLOAT64 values
        ''' straight into these Doubles.
        ''' </summary>
        Friend ZuluTime As Double
        Friend ZoneOffset As Double
        Friend LocalTime As Double
        Friend BatteryVoltage As Double
        Friend AmbientTemp As Double
        Friend MasterBat As Double
        Friend SimOnGround As Double
    End Structure


    ' Data request values
    Public Enum DataReq
        ''' <summary>
        ''' Request ID passed to RequestDataOnSimObject; fsx_onRecvSimObjectData decodes only
        ''' replies carrying this ID.
        ''' </summary>
        Request1 = 1
    End Enum

#End Region
#Region " WndProc "

    ' This is where we define the user-defined event
    ' which will be fired when information is sent from FSX
    ' to our client
    Protected Overrides Sub DefWndProc(ByRef m As System.Windows.Forms.Message)

        ' SimConnect was created with this message ID and the form handle, so this message means
        ' pending SimConnect data should be dispatched, which runs the fsx_ handlers on the UI
        ' thread.
        If m.Msg = WM_USER_SIMCONNECT Then
            If Fsx_SimConnect IsNot Nothing Then
                Fsx_SimConnect.ReceiveMessage()
            End If
        End If
        ' Message 32968 carries the HID notifications: WParam selects the kind of event and LParam
        ' is the device handle. These messages are not passed on to the base handler.
        If m.Msg = 32968 Then
            Select Case m.WParam
                Case 1
                RaiseEvent OnGaugePlugged(m.LParam)

                Case 3
                RaiseEvent OnGaugeChange(m.LParam)

                Case 2
                RaiseEvent OnGaugeUnPlugged(m.LParam)

                Case 4
                RaiseEvent OnGaugeRead(m.LParam)

                Case Else
                Debug.Print("HID event not handled: " + m.WParam.ToString)
            End Select
        Else
            ' Every other message, including the SimConnect one, still reaches the base handler.
            MyBase.DefWndProc(m)
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Halts the Chrono and sets aborting so the FS9 polling loop exits on its next pass.
    ''' </summary>
    Private Sub FormDC_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If myChrono IsNot Nothing Then myChrono.halt()
        aborting = True
    End Sub


    'Handle Loading/Shown/Initial stuff
    Private Sub FormDC_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Both statuses start as not connected; the form handle is then handed to hidConnect, and
        ' only the USB status changes here on success.
        LUSBStatus.Text = "USB: Not Connected"
        LDCStatus.Text = "DC: Not Connected"

        ' Start USB events Handling
        If HIDInterface.hidConnect(Me.Handle) Then
            LUSBStatus.Text = "USB: Connected"
        End If

    End Sub

    '*****************************************************************************************
    ' USB Handling
    '***************************************

    ' Private function initiated when a new device is plugged
    Private Sub FormDC_OnGaugePlugged(ByVal DeviceHandle As Integer) Handles Me.OnGaugePlugged

        Dim PID As Integer
        ' Only a device with vendor &HD59 and product &H2A8 is treated as the gauge; any other
        ' device is ignored here and in the read and unplug handlers.
        If HIDInterface.hidGetVendorID(DeviceHandle) = &HD59 Then
            PID = HIDInterface.hidGetProductID(DeviceHandle)
            If PID = &H2A8 Then
                LDCStatus.Text = "DC: Connected"
                ' Read notification is turned on for this device before the Chrono is created.
                HIDInterface.hidSetReadNotify(DeviceHandle, True)

                ' Initialise Chrono
                myChrono = New Chrono(PID)
                myChrono.Start()
                ' Voltage and temperature get starting values of 30 and 23 until the simulator
                ' supplies real ones.
                myChrono.m_Planedata.fVoltage = 30
                myChrono.m_Planedata.fCelsius = 23
            End If
        End If

    End Sub

    ' Private function initiated when gauge changes (handle read notification (triggered under heavy circumtances)
    Private Sub FormDC_OnGaugeRead(ByVal DeviceHandle As Integer) Handles Me.OnGaugeRead

        ' Eight-byte buffer (indices 0 to 7); hidRead receives its first element by reference as
        ' the start of the report, and the whole array is then given to the Chrono.
        Dim buffer(7) As System.Byte
        Dim PID As Integer
        If HIDInterface.hidGetVendorID(DeviceHandle) = &HD59 Then
            PID = HIDInterface.hidGetProductID(DeviceHandle)
            If PID = &H2A8 Then
                HIDInterface.hidRead(DeviceHandle, buffer(0))
                If myChrono IsNot Nothing Then
                    myChrono.Bufferin = buffer
                End If
            End If
        End If

    End Sub

    ' Private function initiated when device is unplugged
    Private Sub FormDC_OnGaugeUnPlugged(ByVal DeviceHandle As Integer) Handles Me.OnGaugeUnPlugged

        Dim PID As Integer
        If HIDInterface.hidGetVendorID(DeviceHandle) = &HD59 Then
            PID = HIDInterface.hidGetProductID(DeviceHandle)
            If PID = &H2A8 Then
                ' Unplugging the gauge ends the program: aborting stops the FS9 thread, and Close
                ' runs FormClosing, which halts the Chrono.
                MsgBox("The DC has been unplugged." & vbCr & "BeldeDex is about to close", MsgBoxStyle.Information)
                aborting = True
                Close()
            End If
        End If
    End Sub

    '******************************************************************************************
    ' Simulators handling
    '******************************************************************************************

    '**************************************
    ' FS X
    '***************************************

    
    ' Events handler for Data from FSX
    '**********************************
    Private Sub fsx_onRecvSimObjectData(ByVal sender As SimConnect, ByVal data As SIMCONNECT_RECV_SIMOBJECT_DATA)
        Dim data_struct As Struct1

        ' Only Request1 replies are decoded; dwData(0) holds the Struct1 laid out by the
        ' registered definition.
        Select Case data.dwRequestID

            Case DataReq.Request1
                data_struct = CType(data.dwData(0), Struct1)
                Process_DC(data_struct)

            Case Else
                MessageBox.Show("Unhandled ID request")

        End Select


    End Sub

    '**************************************************
    ' Convert FSX Data and send them to the Chrono
    '**********************************************
    Private Sub Process_DC(ByVal s1 As Struct1)
        Dim Hour, Min, Sec As Double

        ' Does nothing until the gauge has created the Chrono, so frames received before plugging
        ' are dropped.
        If myChrono IsNot Nothing Then
            myChrono.m_Planedata.fbattery = s1.MasterBat
            myChrono.m_Planedata.fVoltage = s1.BatteryVoltage
            myChrono.m_Planedata.fCelsius = s1.AmbientTemp

            ' Zulu time arrives as seconds and is split into hours, minutes and seconds; from
            ' local time only the hour is kept.
            SecToTime(s1.ZuluTime, Hour, Min, Sec)
            myChrono.m_Planedata.fUTHours = Hour
            myChrono.m_Planedata.fUTMinutes = Min
            myChrono.m_Planedata.fUTSeconds = Sec

            SecToTime(s1.LocalTime, Hour, Min, Sec)
            myChrono.m_Planedata.fLTHours = Hour

            myChrono.m_Planedata.fGround = s1.SimOnGround

        End If


    End Sub


    '**************************************
    ' FS 2004
    '***************************************

    ' Thread for FS9 exec
    '*********************
    Private Sub threadFS9_execute()

        ' Polls FSUIPC with no pause until aborting is set. A send-message failure is reported and
        ' stops the loop, while other FSUIPC errors are ignored and polling goes on. The offset
        ' values are copied after each pass, even one that failed.
        While Not aborting
            Try
                FSUIPCConnection.Process()
            Catch ex As FSUIPCException
                If ex.FSUIPCErrorCode = FSUIPCError.FSUIPC_ERR_SENDMSG Then
                    MsgBox("Connection lost with FS9", MsgBoxStyle.Critical)
                    aborting = True
                End If
            End Try
            If myChrono IsNot Nothing Then
                myChrono.m_Planedata.fbattery = fsBatSwitch.Value
                ' The raw OAT value is divided by 256 before it is stored as fCelsius; for
                ' example, raw 5888 gives 23 and raw -640 gives -2.5.
                myChrono.m_Planedata.fCelsius = fsOAT.Value / 256
                myChrono.m_Planedata.fUTHours = fsZuluHour.Value
                myChrono.m_Planedata.fUTMinutes = fsZulumin.Value
                myChrono.m_Planedata.fUTSeconds = fsClockSec.Value
                myChrono.m_Planedata.fLTHours = fsClockHour.Value
                myChrono.m_Planedata.fGround = fsPlaneOnGround.Value
                myChrono.m_Planedata.fVoltage = fsBusVoltage.Value
            End If
        End While

    End Sub

    ' Offsets que nous devons lire
    '******************************

    ' Direct batter switch
    Private fsBatSwitch As Offset(Of Byte) = New Offset(Of Byte)(&H3102)

    ' Bus Voltage
    Private fsBusVoltage As Offset(Of Double) = New Offset(Of Double)(&H2840)

    ' Outside Air Temperature
    Private fsOAT As Offset(Of Short) = New Offset(Of Short)(&HE8C)

    ' Zulu Time
    Private fsZuluHour As Offset(Of Byte) = New Offset(Of Byte)(&H23B) ' Zule time
    ''' <summary>
    ''' Each Offset is filled when FSUIPCConnection.Process runs in threadFS9_execute, and its Value
    ''' is then copied into m_Planedata.
    ''' </summary>
    Private fsZulumin As Offset(Of Byte) = New Offset(Of Byte)(&H23C) ' Zulu Time

    ' Clock
    Private fsClockHour As Offset(Of Byte) = New Offset(Of Byte)(&H238)
    Private fsClockMin As Offset(Of Byte) = New Offset(Of Byte)(&H239)
    Private fsClockSec As Offset(Of Byte) = New Offset(Of Byte)(&H23A)

    ' On the ground
    Private fsPlaneOnGround As Offset(Of UShort) = New Offset(Of UShort)(&H366)

    '************************************************
    ' SIM Conection routine 
    '************************************************

    ' FS9 Conection
    '*************** 
    Private Sub InitFS9()
        ' Runs only after IsSim has opened FSUIPC; the thread keeps polling until aborting is set.
        threadFS9 = New Thread(AddressOf threadFS9_execute)
        threadFS9.Start()
        LFSStatus.Text = "Sim: Connected to FS9"
    End Sub


    ' Check what type of sim is running now
    '*************************************
    Public Enum Sim
        None
        FSX
        FS9
    End Enum

    ''' <summary>
    ''' FSX is tried first by opening a SimConnect connection bound to this window and
    ''' WM_USER_SIMCONNECT; if that throws, FSUIPC is tried. An exception from either attempt just
    ''' means that simulator was not found, and None is returned when both fail.
    ''' </summary>
    Private Function IsSim() As Sim
        Try
            Fsx_SimConnect = New SimConnect("DigitalChrono", Me.Handle, WM_USER_SIMCONNECT, Nothing, 0)
            Return Sim.FSX
        Catch ex As Exception
        End Try

        Try
            FSUIPCConnection.Open()
            Return Sim.FS9
        Catch ex As Exception
        End Try

        Return Sim.None

    End Function


    ' Handle both display loop and Connect loop
    '*******************************************
    Private Sub FormDC_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown

        ' Try to connect to sim
        Dim myabort As Boolean = False
        ' Loops until a simulator is found or the user chooses Cancel; Retry goes round and probes
        ' again.
        While 1
            Select Case IsSim()
                Case Sim.FSX
                    InitFsx()
                    Exit While
                Case Sim.FS9
                    InitFS9()
                    Exit While
                Case Else
                    If MsgBox("No Sim detected !" & vbCr & "Please, check if one is running.", MsgBoxStyle.RetryCancel + MsgBoxStyle.Exclamation) = MsgBoxResult.Cancel Then myabort = True
            End Select
            If myabort Then Exit While
        End While

        ' Reached only through Cancel; the form is closed without any simulator link.
        If myabort Then
            MsgBox("The PRIVARA Digital Clock link is about to close!", MsgBoxStyle.Information)
            Close()
        End If
    End Sub


    ' Calculate Hours, Minutes and Seconds from Seconds
    Private Sub SecToTime(ByVal valeur As Double, ByRef Hour As Double, ByRef Min As Double, ByRef Sec As Double)

        ' Example: 45296.7 s gives Hour = Int(12.58) = 12, Min = Int(2096.7 / 60) = 34, Sec =
        ' Int(2096.7 - 2040) = 56. Hours are not wrapped at 24, and fractions of a second are
        ' dropped.
        Hour = Int(valeur / 3600)
        Min = Int((valeur - Hour * 3600) / 60)
        Sec = Int(valeur - Hour * 3600 - Min * 60)

    End Sub

    ' For FSX Requests
    Private Sub InitFsx()
        ' Handlers are attached first. The last argument of each AddToDataDefinition is the datum
        ' index matching Struct1's field order, and registration ties the definition to Struct1 so
        ' that replies can be cast to it. The request then asks for the user aircraft (object 0)
        ' every sim frame. Any exception is only shown in a message box.
        Try
            ' listen to events
            AddHandler Fsx_SimConnect.OnRecvSimobjectData, AddressOf fsx_onRecvSimObjectData
            AddHandler Fsx_SimConnect.OnRecvOpen, AddressOf fsx_onReceiveOpen
            AddHandler Fsx_SimConnect.OnRecvQuit, AddressOf fsx_onReceiveQuit
            AddHandler Fsx_SimConnect.OnRecvException, AddressOf fsx_onReceiveException

            ' Add data we want to get
            ' ZULU TIME
            Fsx_SimConnect.AddToDataDefinition(StrucDef.Struct1, "ZULU TIME", "seconds", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, 0)
            ' TIME ZONE OFFSET
            Fsx_SimConnect.AddToDataDefinition(StrucDef.Struct1, "TIME ZONE OFFSET", "seconds", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, 1)
            ' Local time
            Fsx_SimConnect.AddToDataDefinition(StrucDef.Struct1, "LOCAL TIME", "seconds", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, 2)
            ' Bus voltage
            Fsx_SimConnect.AddToDataDefinition(StrucDef.Struct1, "ELECTRICAL MAIN BUS VOLTAGE", "Volt", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, 3)
            ' Ambient Temp
            Fsx_SimConnect.AddToDataDefinition(StrucDef.Struct1, "AMBIENT TEMPERATURE", "Celsius", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, 4)
            ' Direct battery switch
            Fsx_SimConnect.AddToDataDefinition(StrucDef.Struct1, "ELECTRICAL MASTER BATTERY", "Bool", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, 5)

            ' On the ground
            Fsx_SimConnect.AddToDataDefinition(StrucDef.Struct1, "SIM ON GROUND", "Bool", SIMCONNECT_DATATYPE.FLOAT64, 0.0F, 6)

            ' Last thing : register data
            Fsx_SimConnect.RegisterDataDefineStruct(Of Struct1)(StrucDef.Struct1)

            ' define our request
            Fsx_SimConnect.RequestDataOnSimObject(DataReq.Request1, StrucDef.Struct1, 0, SIMCONNECT_PERIOD.SIM_FRAME, SIMCONNECT_DATA_REQUEST_FLAG.DEFAULT, 0, 0, 0)
        Catch ex As Exception
            ' error
            MsgBox("problème " + ex.Message)
        End Try
    End Sub

    Private Sub fsx_onReceiveOpen(ByVal sender As SimConnect, ByVal data As SIMCONNECT_RECV_OPEN)
        ' The status switches to FSX only when the simulator confirms the open, not when IsSim
        ' creates the connection.
        LFSStatus.Text = "Sim: Connected to FSX"
    End Sub

    Private Sub fsx_onReceiveQuit(ByVal sender As SimConnect, ByVal data As SIMCONNECT_RECV)
        ' The connection is disposed and cleared so that DefWndProc stops calling ReceiveMessage
        ' on it; then the form closes.
        If Fsx_SimConnect IsNot Nothing Then
            Fsx_SimConnect.Dispose()
            Fsx_SimConnect = Nothing
        End If
        Close()
    End Sub

    Private Sub fsx_onReceiveException(ByVal sender As SimConnect, ByVal data As SIMCONNECT_RECV_EXCEPTION)
        ' Any exception reported by SimConnect shows its code and closes the form.
        MsgBox("Exception : " + data.dwException.ToString + vbCr + "PRIVARA DC Link is about to close...", MsgBoxStyle.Exclamation)
        Close()
    End Sub

End Class
