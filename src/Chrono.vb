Imports System.Threading
Imports System.Runtime.InteropServices
Public Class Chrono

#Region "Member Variables"

    '-------------------------------------------------------------------------
    '--- Public Member Variables -- --------------------------------------------------------------------
    'These values are set by the main form using the public interface 
    Public m_Planedata As DC.tplanedata


    '-------------------------------------------------------------------------
    '--- Private Member Variables ----------------------------------------------------------------------
    'These values are accessed via the public interface, 
    'and the values are set internally by the Timer_execute routine
    Dim m_ButCon, m_ButSel, m_ButVolt As Byte

    Dim ButSelPrevState As Byte = 0
    Dim ButConPrevState As Byte = 0
    Dim SelConState As Byte = 0


    Dim m_Bufferin(10) As Byte
    Dim Chrono_Timer As System.Threading.Thread
    ''' <summary>
    ''' Read by the timer thread at the top of every pass.
    ''' </summary>
    Dim aborting As Boolean = False
    Dim PID As UShort

    '-------------------------------------------------------------------------
    '--- Private Variables used inside the timer, but not accessed externally

    Dim lscreen(4)() As Integer
    ''' <summary>
    ''' 55 elements, indices 0 to 54, the size dc_convert fills.
    ''' </summary>
    Dim bidon(54) As Integer
    Dim oscreen(4)() As Integer
    Public StateDisplay As Byte
    Dim flagFT As Boolean = False
    Dim FTWatch As New Stopwatch
    Dim Tempowatch As New Stopwatch
    Dim TargetFT As Double
    Dim TargetET As Double
    Dim StartET As Double
    Dim ActEt As Double
    Dim ETWatch As New Stopwatch
    Dim ETSens As Byte = 0

#End Region


    Public WriteOnly Property Bufferin() As Byte()
        Set(ByVal value As Byte())
            Try
                ' A failure while copying is shown in a message box, and byte 4 is still decoded
                ' from whatever the buffer then holds.
                For i As Byte = 0 To value.Length - 1
                    m_Bufferin(i) = value(i)
                Next
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try
            ' Buttons are active-low: a set bit means released (0), a clear bit means pressed (1).
            If (m_Bufferin(4) And 1) Then m_ButVolt = 0 Else m_ButVolt = 1 'b0

            If (m_Bufferin(4) And 2) Then m_ButCon = 0 Else m_ButCon = 1 'b1

            If (m_Bufferin(4) And 4) Then m_ButSel = 0 Else m_ButSel = 1 'b2
            ' Runs on the caller's thread each time a report is stored, not on the timer thread.
            Process_Buttons(m_ButSel, m_ButCon)
        End Set
    End Property

    Public ReadOnly Property ButVolts() As Byte
        Get
            Return m_ButVolt
        End Get
    End Property

    Public ReadOnly Property ButSel() As Byte
        Get
            Return m_ButSel
        End Get

    End Property
    Public ReadOnly Property ButCon() As Byte
        Get
            Return m_ButCon
        End Get
    End Property

    Public Sub New(ByVal ChronoPID As Integer)
        PID = ChronoPID
        m_dc_display = New DC.tdc
        Dim i As Byte
        For i = 0 To 4 Step 1
            ' Each line holds 11 words, so the 5 lines take the 55 words from dc_convert.
            Dim newLine(10) As Integer
            lscreen(i) = newLine
            Dim oldLine(10) As Integer
            oscreen(i) = oldLine
        Next
        m_dc_display.line = 0
        m_Planedata = New DC.tplanedata
        ' The thread is created here, but it only runs after Start.
        Chrono_Timer = New Thread(AddressOf Timer_execute)
        StateDisplay = 0
    End Sub

    ''' <summary>
    ''' The timer loop exits after its current pass once aborting is set.
    ''' </summary>
    Public Sub halt()
        aborting = True
        Me.Finalize()
    End Sub

    Public Sub Start()
        Chrono_Timer.Start()
    End Sub

    Private Sub Timer_execute()
        Dim tFT As Double
        Do While Not aborting
            'envoi d'une commande de datarequest
            Get_Buttons()


            'gestion de signal alarme FT et 
            If flagFT Then
                flagFT = False
                Pop_Display(2)
            End If

            ' Flight time runs only while fGround is 0. On the ground it pauses without resetting.
            If m_Planedata.fGround = 0 Then
                If Not FTWatch.IsRunning() Then FTWatch.Start()

            Else
                If FTWatch.IsRunning Then FTWatch.Stop()
            End If

            'chargement des données acquises sur le Sim dans un tableau d'attente
            If TargetFT > 0 Then
                ' Milliseconds to seconds, for example 9900 ms gives 9.9 s, compared against
                ' TargetFT in seconds.
                tFT = FTWatch.ElapsedMilliseconds / 1000
                If tFT >= TargetFT Then
                    ' While the target is passed, the alarm flash is set and display 2 is forced
                    ' on every pass until a button clears TargetFT.
                    m_Planedata.fFTAlarmFlash = 1
                    Pop_Display(2)
                End If

            End If
            ' Elapsed.Hours drops whole days, so the displayed hours wrap after 24.
            m_Planedata.fFTSeconds = FTWatch.Elapsed.Seconds
            m_Planedata.fFTMinutes = FTWatch.Elapsed.Minutes
            m_Planedata.fFTHours = FTWatch.Elapsed.Hours

            If (ETSens = 0) Then

                m_Planedata.fETSeconds = ETWatch.Elapsed.Seconds
                m_Planedata.fETMinutes = ETWatch.Elapsed.Minutes
                m_Planedata.fETHours = ETWatch.Elapsed.Hours

            Else
                ' Once the countdown reaches 0 it stays there with the alarm flashing, and the
                ' shown fields keep their last value.
                If ActEt = 0 Then
                    m_Planedata.fETAlarmFlash = 1
                Else
                    ' For example, a StartET of 90 s with 30000 ms elapsed leaves 60 s, shown as 0
                    ' h 1 min 0 s.
                    ActEt = StartET - (ETWatch.ElapsedMilliseconds / 1000)
                    If ActEt < 0 Then
                        ActEt = 0
                    End If
                    SecToTime(ActEt, m_Planedata.fETHours, m_Planedata.fETMinutes, m_Planedata.fETSeconds)
                End If

            End If

            ' Convert data from Planedata to dc_display via Davtronm803 DLL
            Try
                DC.davtronm803(m_Planedata, m_dc_display)
            Catch ex As Exception
                MsgBox(ex.Message)
            End Try

            'Add button readings to dc_display
            m_dc_display.button_control = m_ButCon
            m_dc_display.button_oat = m_ButVolt
            m_dc_display.button_select = m_ButSel

            ' Convert data from dc_display via DC.dc_convert
            'cette fonction met un tableau de 55 word (7 bit) héxadécimal dans le tableau bidon
            DC.dc_convert(m_dc_display, bidon)
            'transformation du tableau bidon en tableau lscreen matrice 5x11 d'entier
            bidon2lscreen()

            'redirection des données de ValeurX vers le chrono 
            'reecriture des 5 lignes
            'on ne trsferts que ce qui a changé depuis 
            ' Transmit data to clock if changed since last displayed.
            Dim lineIndex As Byte
            For lineIndex = 0 To 4 Step 1
                'transmission que du brutal
                okidisplay(lscreen(lineIndex), oscreen(lineIndex))
            Next

            Thread.Sleep(20) 'temps d'acquisition des paramètres il faut dormir un peu pour ne pas surcharger le µC
        Loop
    End Sub
    Private Sub okidisplay(ByRef valeur() As Integer, ByRef valeur2() As Integer)
        ' V1.22 - Change from BA to BS data commands at 23.03.2006
        'valeur 1 la nouvelle valeur à afficher
        'valeur2 l'ancienne valeur 
        Dim changedWords As Integer
        Dim index As Byte
        Dim stuff(9) As Byte
        changedWords = 0
        ' New values are copied into the old line, so each change is sent only once.
        For index = 0 To 10 Step 1
            ' V1.22 - End of change
            If valeur2(index) <> valeur(index) Then
                valeur2(index) = valeur(index)
                changedWords = changedWords + 1
            End If
        Next
        If changedWords <> 0 Then
            ' Any change resends the whole line: words 0 to 4 in the first report, 5 to 10 in the
            ' second. Each word must fit in a Byte.
            stuff(0) = &H0 : stuff(1) = &H2 : stuff(2) = &H1 'Start transmission, start of text, BA command
            stuff(3) = valeur(0) : stuff(4) = valeur(1) : stuff(5) = valeur(2) : stuff(6) = valeur(3) : stuff(7) = valeur(4)
            stuff(8) = &H3 'End of data
            HIDInterface.hidWriteEx(&HD59, PID, stuff(0)) ' Send via Hid

            stuff(0) = &H0 : stuff(1) = &H2 : stuff(2) = &H2 'Start transmission, start of text, BA command
            stuff(3) = valeur(5) : stuff(4) = valeur(6) : stuff(5) = valeur(7) : stuff(6) = valeur(8) : stuff(7) = valeur(9) : stuff(8) = valeur(10)
            stuff(9) = &H3 'End of data
            HIDInterface.hidWriteEx(&HD59, PID, stuff(0)) ' Send via Hid
        End If
    End Sub
    Private Sub Get_Buttons()

        Dim stuff(8) As Byte
        ' Requests a button report, whose reply reaches this class through Bufferin.
        stuff(0) = &H0 : stuff(1) = &H2 : stuff(2) = &H41
        stuff(3) = &H3 'End of data
        HIDInterface.hidWriteEx(&HD59, PID, stuff(0)) ' Send via Hid
    End Sub

    Private Sub bidon2lscreen()
        Dim index As Byte = 0
        Dim row, col As Byte

        ' Fills rows of 11, row-major. For example, index 23 lands at row 2, column 1. Row and
        ' column restart at 0 on each call.
        For index = 0 To 54 Step 1
            lscreen(row)(col) = bidon(index)
            col += 1
            If col = 11 Then
                col = 0
                row += 1
            End If
        Next
    End Sub
    Private Function Convert_to_sec(ByVal hour As Double, ByVal minut As Double, ByVal second As Double) As Double
        Return hour * 3600 + minut * 60 + second
    End Function

    Private Sub Pop_Display(ByVal display As Byte)
        ' Steps the display forward one select press at a time, wrapping 3 to 0. The target must
        ' be 0 to 3, otherwise the loop does not end.
        If StateDisplay = display Then
        Else
            Do
                StateDisplay += 1
                If StateDisplay = 4 Then
                    StateDisplay = 0
                End If
                m_dc_display.button_select = 1

                'envoi du signal de passage au display direct
                Try
                    DC.davtronm803(m_Planedata, m_dc_display)
                Catch ex As Exception
                    MsgBox(ex.Message)
                End Try
                Thread.Sleep(10)
            Loop Until StateDisplay = display

        End If
    End Sub

    Private Sub SecToTime(ByVal valeur As Double, ByRef Hour As Double, ByRef Min As Double, ByRef Sec As Double)
        ' For example, 3725 s gives 1 h, 2 min, 5 s.
        Hour = Int(valeur / 3600)
        Min = Int((valeur - Hour * 3600) / 60)
        Sec = Int(valeur - Hour * 3600 - Min * 60)
    End Sub

    ''' <summary>
    ''' Button state machine where 1 means pressed. The Static values keep the press history between
    ''' reports.
    ''' </summary>
    Private Sub Process_Buttons(ByVal stateSel As Byte, ByVal StateCon As Byte)
        Static samp_Con As Object = 0
        Static SelFirst As Object = 0
        Static samp_Sel As Object = 0
        Static STDflag As Object = False
        If StateCon = 0 Then
            Tempowatch.Stop()
            If samp_Sel = 0 And SelFirst = 1 Then
                SelFirst = 0
                If StateDisplay = 2 And Not STDflag Then

                    ' Tempowatch runs while control is held. A hold over 2999 ms on display 2
                    ' resets flight time, and a shorter one only acknowledges the FT alarm.
                    If Tempowatch.ElapsedMilliseconds > 2999 Then

                        FTWatch.Reset()
                        Tempowatch.Reset()
                    ElseIf FTWatch.IsRunning And m_Planedata.fFTAlarmFlash = 1 Then
                        m_Planedata.fFTAlarmFlash = 0
                        TargetFT = 0
                    End If

                End If
                If StateDisplay = 3 Then
                    If ETWatch.IsRunning Then
                        ETWatch.Reset()
                        ETSens = 0
                        m_Planedata.fETAlarmFlash = 0
                        m_Planedata.set_ettime = 0

                    Else

                        ' STDflag swallows the control release that follows a set-time
                        ' confirmation, so that release does not start the ET watch.
                        If STDflag = True Then
                            STDflag = False

                        Else
                            ETWatch.Start()

                        End If
                    End If
                End If
            End If
        End If

        If StateCon = 1 Then
            SelFirst = 1
            If Not Tempowatch.IsRunning Then Tempowatch.Restart()

            If stateSel = 1 Then
                samp_Sel = 1
            End If
            If samp_Sel = 1 Then
                m_Planedata.set_ettime = 0
            End If
        End If

        If stateSel = 0 Then
            ' Select released after a press without control: clears an alarm, or steps the display
            ' 0, 1, 2, 3, then back to 0.
            If samp_Sel = 0 And samp_Con = 1 Then
                samp_Con = 0
                If StateDisplay = 2 And m_Planedata.fFTAlarmFlash = 1 Then
                    TargetFT = 0
                    m_Planedata.fFTAlarmFlash = 0
                ElseIf StateDisplay = 3 And m_Planedata.fETAlarmFlash = 1 Then
                    If ETWatch.IsRunning Then
                        ETWatch.Reset()
                        ETSens = 0
                        m_Planedata.fETAlarmFlash = 0
                    End If
                ElseIf STDflag Then
                    STDflag = False
                Else
                    If StateDisplay < 3 Then
                        StateDisplay += 1
                    Else : StateDisplay = 0
                    End If
                End If


            ElseIf samp_Sel = 1 And samp_Con = 1 Then

                If m_Planedata.set_fttime = 1 Then
                    samp_Sel = 0
                    STDflag = True
                    m_Planedata.set_fttime = 0
                    ' Only hours and minutes count. For example, 2 h 45 min gives a TargetFT of
                    ' 9900 s.
                    TargetFT = Convert_to_sec(m_Planedata.fFTAlarmHours, m_Planedata.fFTAlarmMinutes, 0)

                End If
                If m_Planedata.set_ettime = 1 Then
                    samp_Sel = 0
                    SelFirst = 0
                    STDflag = True
                    m_Planedata.set_ettime = 0
                    ' For example, 0 h 5 min 30 s starts a 330 s countdown.
                    StartET = Convert_to_sec(m_Planedata.fETHours, m_Planedata.fETMinutes, m_Planedata.fETSeconds)
                    ActEt = StartET
                    ETSens = 1
                End If

            End If
        End If

        If stateSel = 1 Then
            samp_Con = 1

            If StateCon = 1 Then
                samp_Sel = 1
            End If
            If samp_Sel = 1 Then
                m_Planedata.set_ettime = 0
            End If
        End If
    End Sub

#Region "chrono DLL Interface"

    ''' <summary>
    ''' Shared between the timer loop and Pop_Display, which both pass it to the DLL.
    ''' </summary>
    Friend m_dc_display As DC.tdc

    Public Class DC
        <DllImport("dcdll.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="_davtronm803")> _
        Public Shared Sub davtronm803(ByRef planedata As DC.tplanedata, ByRef dc_display As DC.tdc)
        End Sub

        ''' <summary>
        ''' The entry point must match the exported name exactly.
        ''' </summary>
        <DllImport("dcdll.dll", CharSet:=CharSet.Auto, SetLastError:=True, EntryPoint:="@dc_convert$qp3tdcpa11$i")> _
        Public Shared Sub dc_convert(ByRef dc_display As DC.tdc, ByVal data() As Integer)
        End Sub
        ''' <summary>
        ''' Passed by reference to the DLL, so field order and types must keep this layout.
        ''' </summary>
        Public Structure tdc
            Public line As Integer        'Line update content
            Public mode_ut As Integer     'UT Mode: normal, set hour, set min, set sec
            Public mode_lt As Integer     'LT Mode: normal, set local hour, set min
            Public mode_ft As Integer     'FT Mode: normal, set hour, set min, set sec, set flash, set alarm
            Public mode_et As Integer     'ET Mode: normal, set hour, set min, set sec, synch counter, set flash, set alarm
            Public dot_time As Integer    'Dot=0, no dot in time displays; Dot=1, decimal point after 2nd digit
            Public dot_value As Integer   'Dot=0, no dot in value displays; Dot=1, decimal point after 2nd digit

            'Display contents, line by line; displayed right to left starting from the end of the array
            'byte value ranges from 00<=x<=79 = symbols 0-9, A-Z, -, |, /, and space

            Public digits1 As Byte
            Public digits2 As Byte
            Public digits3 As Byte
            Public digits4 As Byte
            Public digits5 As Byte
            Public digits6 As Byte
            Public digits7 As Byte
            Public digits8 As Byte

            Public button_select As Integer 'select button normal=0, pressed=1
            Public button_control As Integer 'control button normal=0, pressed=1
            Public button_oat As Integer     'oat button normal=0, pressed=1
        End Structure

        Public Structure tplanedata
            'voltages
            Public fbattery As Double     '28vdc bus
            Public fVoltage As Double     '115vac bus

            'temperatures
            Public fCelsius As Double      'eg +18.5 c

            'universal time, utc - based on real time.  see chrono_a320.dll
            Public fUTHours As Double      'eg 23
            Public fUTMinutes As Double    'eg 59
            Public fUTSeconds As Double    'eg 59

            'local time.  see chrono_a320.dll
            Public fLTHours As Double      'eg 01

            'flight time - flight duration.  see chrono_a320.dll
            Public fFTHours As Double      'eg 14
            Public fFTMinutes As Double    'eg 00
            Public fFTSeconds As Double    'eg 00
            Public fFTAlarmHours As Double 'eg 02
            Public fFTAlarmMinutes As Double 'eg 45
            Public fFTAlarmFlash As Double 'eg 0=no flash, 1=flash

            'Elapsed or chronograph timer.  see chrono_a320.dll
            Public fETHours As Double      'eg 23
            Public fETMinutes As Double    'eg 59
            Public fETSeconds As Double    'eg 59
            Public fETCounter As Double    'eg time at synch
            Public fETAlarmFlash As Double   'eg 0=no flash, 1=flash

            Public fGround As Double     'convert to bool 1=on ground, 0=flying.  read only

            'set time flags.  0=no change, 1=apply change
            Public set_uttime As Integer
            Public set_lttime As Integer
            Public set_fttime As Integer
            Public set_ftflash As Integer
            Public set_ftalarm As Integer
            Public set_ettime As Integer
            Public set_etflash As Integer
            Public set_etcounter As Integer
        End Structure

    End Class
#End Region

End Class
