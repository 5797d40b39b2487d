Imports System.IO
Imports System.Linq
Imports System.Threading

''' <summary>
''' FormDC with the sims and the clock, each test on the stand-ins' files copied from example/.
''' </summary>
Public Class FormDCTests

    <Fact>
    Public Sub Start_WithFsxRunning_ConnectsToFsx()
        Using link As New Link("fsx.txt")
            link.WaitForStatus("LFSStatus", "Sim: Connected to FSX")
            ' No clock.txt is copied here, yet this label reads Connected, so it does not depend
            ' on the clock's file.
            Assert.Equal("USB: Connected", link.Status("LUSBStatus"))
        End Using
    End Sub

    <Fact>
    Public Sub Start_WithOnlyFs9Running_ConnectsToFs9()
        ' With no fsx.txt, opening FSX fails and the form must settle on FS9.
        Using link As New Link("fs9.txt")
            link.WaitForStatus("LFSStatus", "Sim: Connected to FS9")
        End Using
    End Sub

    <Fact>
    Public Sub Start_WithNoSim_AsksThenClosesOnCancel()
        ' No file is copied, so neither sim opens. The harness answers Cancel to the first box and
        ' the only button of the closing one, and the texts are checked in that order.
        Using link As New Link()
            Assert.True(link.Closed())
            Assert.Equal({"No Sim detected !" & vbCr & "Please, check if one is running.",
                          "The PRIVARA Digital Clock link is about to close!"}, link.Messages.ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub FsxData_ReachesTheClocksPlaneData()
        ' Chrono stays Nothing until the clock is found, so it is checked first. 45296 s is 43200
        ' + 2040 + 56, that is 12 h 34 min 56 s; 48896 s is one hour more, so 13 is checked for
        ' the local hours.
        Using link As New Link("fsx.txt", "clock.txt")
            ' ZULU TIME 45296 s and LOCAL TIME 48896 s split into hours, minutes and seconds.
            SimFiles.WaitFor(Function() link.Chrono IsNot Nothing AndAlso
                New Double() {12, 34, 56, 13, 28.5, 15, 1, 0}.SequenceEqual(PlaneData(link.Chrono.m_Planedata)), "FSX's data")
        End Using
    End Sub

    <Fact>
    Public Sub Fs9Offsets_ReachTheClocksPlaneData()
        Using link As New Link("fs9.txt", "clock.txt")
            ' The temperature offset holds 4352, 17 degrees times 256.
            SimFiles.WaitFor(Function() link.Chrono IsNot Nothing AndAlso
                New Double() {9, 41, 7, 10, 27.5, 17, 1, 0}.SequenceEqual(PlaneData(link.Chrono.m_Planedata)), "FS9's data")
        End Using
    End Sub

    ''' <summary>
    ''' The eight fields come in the order of the expected arrays: UT hours, minutes and seconds, LT
    ''' hours, volts, Celsius, battery, ground.
    ''' </summary>
    Private Shared Function PlaneData(ByVal data As Chrono.DC.tplanedata) As Double()
        Return {data.fUTHours, data.fUTMinutes, data.fUTSeconds, data.fLTHours, data.fVoltage, data.fCelsius, data.fbattery, data.fGround}
    End Function

    <Fact>
    Public Sub FsxQuits_TheProgramCloses()
        Using link As New Link("fsx.txt")
            link.WaitForStatus("LFSStatus", "Sim: Connected to FSX")
            ' Deleting the file makes the next read fail, which the form takes as FSX quitting: it
            ' must close without any message box.
            File.Delete(link.FileIn("fsx.txt"))
            Assert.True(link.Closed())
            Assert.Empty(link.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub FsxWithoutAVariable_ShowsItsMessageThenCloses()
        Using link As New Link("fsx.txt")
            link.WaitForStatus("LFSStatus", "Sim: Connected to FSX")
            ' Only ZULU TIME is left, so reading a defined variable that is missing raises
            ' exception 1, which the box shows before the form closes.
            File.WriteAllText(link.FileIn("fsx.txt"), "ZULU TIME=45296")
            Assert.True(link.Closed())
            Assert.Equal({"Exception : 1" & vbCr & "PRIVARA DC Link is about to close..."}, link.Messages.ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub Fs9ConnectionLost_ShowsItsMessageAndThePollingEnds()
        Using link As New Link("fs9.txt")
            link.WaitForStatus("LFSStatus", "Sim: Connected to FS9")
            ' The FS9 polling thread must end within 10 s once its read fails, leaving exactly one
            ' message; the window itself is not required to close.
            File.Delete(link.FileIn("fs9.txt"))
            Assert.True(CType(SimFiles.Field(link.Form, "threadFS9"), Thread).Join(10000))
            Assert.Equal({"Connection lost with FS9"}, link.Messages.ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub ClockPlugged_StartsTheChrono_AnotherDeviceIsIgnored()
        Using link As New Link("fsx.txt", "clock.txt")
            link.WaitForStatus("LDCStatus", "DC: Connected")
            ' Chrono_Timer is read by reflection, and its thread must be running once the clock is
            ' connected.
            SimFiles.WaitFor(Function() link.Chrono IsNot Nothing AndAlso CType(SimFiles.Field(link.Chrono, "Chrono_Timer"), Thread).IsAlive, "the clock's thread")
        End Using
        Using link As New Link("fsx.txt")
            ' WParam 1 is the library's plug-in notice, and LParam 7 is a handle with no clock
            ' file behind it, so the form must not take it as the clock.
            Dim plugged As Message = Message.Create(link.Form.Handle, 32968, New IntPtr(1), New IntPtr(7))
            ' DefWndProc is protected, so it is reached by reflection, and it is called through
            ' Invoke so that it runs on the window's own thread.
            link.Form.Invoke(Sub() link.Form.GetType().GetMethod("DefWndProc", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(link.Form, {plugged}))
            Assert.Equal("DC: Not Connected", link.Status("LDCStatus"))
            Assert.Null(link.Chrono)
        End Using
    End Sub

    <Fact>
    Public Sub ClockUnplugged_ShowsItsMessageThenCloses()
        Using link As New Link("fsx.txt", "clock.txt")
            link.WaitForStatus("LDCStatus", "DC: Connected")
            ' Removing clock.txt makes the clock count as unplugged.
            File.Delete(link.FileIn("clock.txt"))
            Assert.True(link.Closed())
            Assert.Equal({"The DC has been unplugged." & vbCr & "BeldeDex is about to close"}, link.Messages.ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub ClosingTheWindow_StopsTheClockAndFs9Threads()
        Using link As New Link("fs9.txt", "clock.txt")
            link.WaitForStatus("LFSStatus", "Sim: Connected to FS9")
            SimFiles.WaitFor(Function() link.Chrono IsNot Nothing, "the clock")
            ' Both threads are taken before closing, so they can still be joined after the form is
            ' gone.
            Dim threads As Thread() = {CType(SimFiles.Field(link.Chrono, "Chrono_Timer"), Thread), CType(SimFiles.Field(link.Form, "threadFS9"), Thread)}
            ' Close has to run on the window's thread, so it is called through Invoke.
            link.Form.Invoke(New MethodInvoker(AddressOf link.Form.Close))
            Assert.True(link.Closed())
            Assert.All(threads, Sub(t) Assert.True(t.Join(5000)))
        End Using
    End Sub

End Class
