Imports System.IO
Imports System.Threading

''' <summary>
''' The program as the README starts it, with FSX and the clock, watched through the display lines
''' that it sends the clock: the upper display, then the time shown with its name.
''' </summary>
Public Class ClockTests

    <Fact>
    Public Sub Clock_ShowsThirtyVoltsUntilSimData_ThenOnlyChangedLines()
        Using program As New Program(Nothing, "fsx.txt", "clock.txt")
            ' Patterns are regular expressions anchored at both ends, so the leading " +" means
            ' one or more spaces: " +27.0V" matches "      27.0V". Each later wait starts at the
            ' index of the 30.0V line, so 30.0V must be shown before FSX's 28.5V.
            Dim at As Integer = program.WaitForLine(" +30.0V")
            program.WaitForLine(" +28.5V", at)
            program.WaitForLine("UT    12:34", at)
            ' The pause lets the startup lines settle, so the count taken next holds only lines
            ' sent before the voltage changes.
            Thread.Sleep(500)
            at = program.LinesSince(0).Length
            program.SetValue("fsx.txt", "ELECTRICAL MAIN BUS VOLTAGE=27")
            program.WaitForLine(" +27.0V", at)
            Thread.Sleep(500)
            ' Exactly one line must follow the change: only the upper display is resent, because
            ' the lower time line did not change.
            Assert.Equal({"      27.0V"}, program.LinesSince(at))
            ' Removing FSX's file makes the next read fail, which reports FSX quitting; Ended then
            ' gives the program up to 10 s to exit.
            File.Delete(program.FileIn("fsx.txt"))
            Assert.True(program.Ended())
        End Using
    End Sub

    <Fact>
    Public Sub Select_StepsUtLtFtEt_VoltOatShowsTheTemperature()
        Using program As New Program(Nothing, "fsx.txt", "clock.txt")
            Dim at As Integer = program.WaitForLine("UT    12:34")
            ' Starting each wait one past the last match keeps the same line from matching twice.
            ' FT's digits are matched by \d\d because FT may be running. LT 13:34 is UT plus the
            ' hour that the example file's LOCAL TIME adds.
            For Each shown As String In {"LT    13:34", "FT    00:\d\d", "ET    00:00", "UT    12:34"}
                program.Press("S")
                at = program.WaitForLine(shown, at + 1)
            Next
            program.Press("V")
            ' " +15C" is 15 after leading spaces, the temperature from FSX's file.
            program.WaitForLine(" +15C", at)
        End Using
    End Sub

    <Fact>
    Public Sub FlightTime_RunsInFlight_PausesOnTheGround_ControlHeldResetsIt()
        Using program As New Program(Nothing, "fsx.txt", "clock.txt")
            ' Two S presses step the lower display from UT through LT to FT.
            program.StepFromUT(2)
            ' Lines are sent only when they change, so a second FT line after the first shows that
            ' FT advanced.
            Dim running As Integer = program.WaitForLine("FT    00:\d\d", program.WaitForLine("FT    00:\d\d") + 1)
            ' Fifteen presses of 250 ms each hold C for 3.75 s in all, but never for long at any
            ' one time.
            For i As Integer = 1 To 15
                program.Press("C")
            Next
            program.SetValue("fsx.txt", "SIM ON GROUND=1")
            ' The first second lets the last running update arrive before the count is taken;
            ' after that, 2 s with no line at all means the whole display stood still.
            Thread.Sleep(1000)
            Dim paused As Integer = program.LinesSince(0).Length
            Thread.Sleep(2000)
            Assert.Empty(program.LinesSince(paused))
            ' Short holds, over 3 s in all, reset nothing.
            Assert.DoesNotContain("FT    00:00", program.LinesSince(running))
            ' A single 3.3 s hold, unlike the short ones, must reset FT; the 00:00 line is looked
            ' for only among lines after the pause began.
            program.Press("C", 3300)
            program.WaitForLine("FT    00:00", paused)
        End Using
    End Sub

    <Fact>
    Public Sub FlightTimeAlarm_ForcesFtOntoTheDisplayAndFlashesUntilSelect()
        ' The dial value reaches the program through DC_DIAL, here one minute.
        Using program As New Program("0:01:00", "fsx.txt", "clock.txt")
            program.StepFromUT(2)
            program.WaitForLine("FT    00:\d\d")
            ' Holding C, then pressing C and S together and releasing both, is the sequence this
            ' test uses to set the FT alarm from the dial.
            program.Hold("C")
            program.Press("CS")
            program.Press("S")
            ' The S press moves the lower display off FT to ET before the alarm is due.
            Dim at As Integer = program.WaitForLine("ET    00:00")
            ' "FT +" is FT followed only by spaces, the blank phase of the flash. It must come
            ' within 70 s, after a minute of FT, and show that FT was forced back onto the
            ' display.
            at = program.WaitForLine("FT +", at, 70)
            ' The lit phase of the flash shows 01 in the minutes, the dial's one minute.
            program.WaitForLine("FT    01:\d\d", at)
            Acknowledged(program, "S", "FT    01:\d\d")
        End Using
    End Sub

    <Fact>
    Public Sub ElapsedTime_ControlStartsIt_ControlAgainResetsIt()
        Using program As New Program(Nothing, "fsx.txt", "clock.txt")
            ' Three S presses step the display from UT to ET.
            program.StepFromUT(3)
            Dim at As Integer = program.WaitForLine("ET    00:00")
            program.Press("C")
            ' 00:02 has to appear within the default 10 s, so ET must be counting once C is
            ' pressed.
            at = program.WaitForLine("ET    00:02", at)
            program.Press("C")
            ' Searching from the 00:02 line makes this match the reset, not the 00:00 shown before
            ' the start.
            program.WaitForLine("ET    00:00", at)
        End Using
    End Sub

    <Fact>
    Public Sub ElapsedTimeCountdown_FromTheDialToZero_FlashesUntilControlOrSelect()
        Using program As New Program("0:00:03", "fsx.txt", "clock.txt")
            ' Each round acknowledges the flash with a different button.
            For Each button As String In {"C", "S"}
                ' Starting from the current line count keeps this round's waits from matching
                ' lines of the round before.
                Dim at As Integer = program.LinesSince(0).Length
                program.StepFromUT(3)
                program.WaitForLine("ET    00:00", at)
                program.Hold("C")
                program.Press("CS")
                ' The same hold sequence as in the FT alarm test loads the dial's 3 s into ET.
                at = program.WaitForLine("ET    00:03", at)
                Thread.Sleep(1500)
                ' For 1.5 s no line may follow the 00:03 line, so loading the value must not start
                ' the count.
                Assert.Empty(program.LinesSince(at + 1))
                ' C starts the countdown, which must pass 02, 01 and 00 in that order before the
                ' blank phase of the flash.
                program.Press("C")
                For Each left As String In {"02", "01", "00"}
                    at = program.WaitForLine("ET    00:" & left, at)
                Next
                program.WaitForLine("ET +", at)
                Acknowledged(program, button, "ET    00:00")
            Next
        End Using
    End Sub

    ''' <summary>Select or control stops a flashing time, which then stays lit; the next select steps on.</summary>
    Private Shared Sub Acknowledged(ByVal program As Program, ByVal button As String, ByVal lit As String)
        ' The 300 ms lets the press stop the flash before the count is taken. Then, for 2.2 s,
        ' every new line must be exactly the lit text, with no blank phase; no lines at all also
        ' passes.
        program.Press(button)
        Thread.Sleep(300)
        Dim at As Integer = program.LinesSince(0).Length
        Thread.Sleep(2200)
        Assert.All(program.LinesSince(at), Sub(line) Assert.Matches("^" & lit & "$", line))
        program.Press("S")
        ' The lower display steps UT, LT, FT, ET, so after FT comes ET, still at 00:00, and after
        ' ET it wraps to UT.
        program.WaitForLine(If(lit.StartsWith("FT"), "ET    00:00", "UT    12:34"), at)
    End Sub

End Class
