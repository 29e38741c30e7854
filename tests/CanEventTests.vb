' Drives the real window, with the CAN stand-in of stubs/ underneath, through its own controls.
Public Class CanEventTests
    ''' <summary>
    ''' The exact text the window writes to a status list when a port fails to open; the same-port
    ''' test looks for it in either list.
    ''' </summary>
    Private Const PortFailure As String = "Failed to open the CAN port, please check the CAN port name!"

    ''' <summary>
    ''' Looks a control up by its Name among the form's own controls; the result is Object, so
    ''' callers reach Items, Text, Enabled, Checked and PerformClick by late binding.
    ''' </summary>
    Private Shared Function Ctl(ByVal form As Form, ByVal name As String) As Object
        Return form.Controls(name)
    End Function

    ' Pumps the window's messages until the line is in the list or the seconds run out.
    Private Shared Function WaitFor(ByVal form As Form, ByVal list As String, ByVal line As String, Optional ByVal seconds As Integer = 5) As Boolean
        Dim deadline As Date = Date.Now.AddSeconds(seconds)
        Do
            ' DoEvents lets the window handle its pending messages so that new status lines can
            ' appear; the list is checked at least once even when the time is already up, and the
            ' 5 ms sleep keeps the loop from spinning.
            Application.DoEvents()
            If Ctl(form, list).Items.Contains(line) Then Return True
            Threading.Thread.Sleep(5)
        Loop While Date.Now < deadline
        Return False
    End Function

    ' Opens a window, runs the test on it and closes it, so the ports are free for the next test.
    Private Shared Sub WithWindow(ByVal test As Action(Of Form))
        Dim form As New can_event.can_event()
        form.Show()
        ' The Finally closes the window even when an assertion throws, so a failed test does not
        ' leave can1 or can2 held for the next one.
        Try
            test(form)
        Finally
            form.Close()
        End Try
    End Sub

    <Fact>
    Public Sub WindowOffersPortsCan1ToCan255()
        WithWindow(Sub(form)
                       For Each name In {"LeftCanPort", "RightCanPort"}
                           Dim ports = Ctl(form, name).Items
                           ' Both pickers hold 255 names, so index 254 is the last one, can255.
                           Assert.Equal(255, ports.Count)
                           Assert.Equal("can1", ports(0))
                           Assert.Equal("can255", ports(254))
                       Next
                       Assert.Equal("can1", Ctl(form, "LeftCanPort").Text)
                       Assert.Equal("can2", Ctl(form, "RightCanPort").Text)
                   End Sub)
    End Sub

    <Fact>
    Public Sub StartSendsNumberedDataFrames()
        WithWindow(Sub(form)
                       ' One click starts both sides: the right port sends and the left port
                       ' receives.
                       Ctl(form, "StartStop").PerformClick()
                       Assert.True(WaitFor(form, "RightStatus", "Package 100 sending ok!"))
                       Assert.True(WaitFor(form, "LeftStatus", "Package 1 is 1"))
                       Assert.True(WaitFor(form, "LeftStatus", "Package 100 is 100"))
                       ' While running, the button reads Stop and the port pickers and the RTR box
                       ' are disabled.
                       Assert.Equal("Stop", Ctl(form, "StartStop").Text)
                       For Each name In {"LeftCanPort", "RightCanPort", "RightRTR"}
                           Assert.False(Ctl(form, name).Enabled)
                       Next
                       ' Numbering runs on across batches.
                       Assert.True(WaitFor(form, "RightStatus", "Package 200 sending ok!"))
                       Assert.True(WaitFor(form, "LeftStatus", "Package 101 is 101"))
                   End Sub)
    End Sub

    <Fact>
    Public Sub ReceiveOverflowIsReportedAlone()
        WithWindow(Sub(form)
                       Ctl(form, "StartStop").PerformClick()
                       Assert.True(WaitFor(form, "LeftStatus", "Package 1 is 1"))
                       ' Another node sends two batches at once, more than the receive queue holds.
                       Dim node As New AdvCANIO()
                       ' can3 is free because the window holds only can1 and can2; acCanWrite
                       ' delivers only to ports in work mode with the same baud, so 1000 must
                       ' match the window's baud for the frames to be heard.
                       Assert.Equal(0, node.acCanOpen("can3", False, 100, 100))
                       node.acSetBaud(1000)
                       node.acEnterWorkMode()
                       Dim frames(199) As AdvCAN.canmsg_t
                       ' The 200 frames are empty, so Receive has no data to copy; once the
                       ' window's receive queue is full, further frames are dropped and its
                       ' overflow flag is set.
                       node.acCanWrite(frames, 200, 0)
                       node.acCanClose()
                       Assert.True(WaitFor(form, "LeftStatus", "Receive buffer overflow!"))
                   End Sub)
    End Sub

    <Fact>
    Public Sub RtrSendsRemoteFrames()
        WithWindow(Sub(form)
                       ' The box is set before Start because it is disabled while running.
                       Ctl(form, "RightRTR").Checked = True
                       Ctl(form, "StartStop").PerformClick()
                       Assert.True(WaitFor(form, "LeftStatus", "Package 1 is a RTR package"))
                   End Sub)
    End Sub

    <Fact>
    Public Sub StopEndsBothLoopsAndStartRunsAgain()
        WithWindow(Sub(form)
                       Ctl(form, "StartStop").PerformClick()
                       Assert.True(WaitFor(form, "RightStatus", "Package 100 sending ok!"))
                       Ctl(form, "StartStop").PerformClick()
                       Assert.True(WaitFor(form, "LeftStatus", "Stop!"))
                       Assert.True(WaitFor(form, "RightStatus", "Stop!"))
                       Assert.Equal("Start", Ctl(form, "StartStop").Text)
                       For Each name In {"LeftCanPort", "RightCanPort", "RightRTR"}
                           Assert.True(Ctl(form, name).Enabled)
                       Next
                       ' Starting again succeeds only if Stop closed both ports, since acCanOpen
                       ' refuses a name that is still open.
                       Ctl(form, "StartStop").PerformClick()
                       Assert.True(WaitFor(form, "RightStatus", "Package 100 sending ok!"))
                       Assert.True(WaitFor(form, "LeftStatus", "Package 100 is 100"))
                   End Sub)
    End Sub

    <Fact>
    Public Sub SamePortOnBothSidesFailsOnOneAndTimesOutOnTheOther()
        WithWindow(Sub(form)
                       ' Both sides name can1, so whichever opens second is refused; thread timing
                       ' decides which, so the left list is probed for one second before the right
                       ' one is assumed.
                       Ctl(form, "RightCanPort").Text = "can1"
                       Ctl(form, "StartStop").PerformClick()
                       Dim failed = If(WaitFor(form, "LeftStatus", PortFailure, 1), "LeftStatus", "RightStatus")
                       Assert.True(WaitFor(form, failed, PortFailure))
                       Assert.True(Ctl(form, "LeftCanPort").Enabled)
                       If failed = "LeftStatus" Then
                           ' With the right side open alone, no other port hears it, so acCanWrite
                           ' returns -2 once its write timeout passes; the text is matched
                           ' exactly, spacing included.
                           Assert.True(WaitFor(form, "RightStatus", "Package  sending timeout!"))
                       Else
                           ' With the left side open alone, no frames arrive, so acWaitEvent times
                           ' out.
                           Assert.True(WaitFor(form, "LeftStatus", " Receive timeout!"))
                       End If
                   End Sub)
    End Sub

    <Fact>
    Public Sub ClosingWhileRunningFreesBothPorts()
        ' The first window is closed while it runs; the second can then open can1 and can2.
        WithWindow(Sub(form)
                       Ctl(form, "StartStop").PerformClick()
                       Assert.True(WaitFor(form, "RightStatus", "Package 100 sending ok!"))
                   End Sub)
        ' The second window can open can1 and can2 only if closing the first while it ran released
        ' both names.
        WithWindow(Sub(form)
                       Ctl(form, "StartStop").PerformClick()
                       Assert.True(WaitFor(form, "LeftStatus", "Package 100 is 100"))
                   End Sub)
    End Sub
End Class
