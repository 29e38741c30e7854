' Drives a two-port CAN test form. The Start button launches two worker threads. One configures
' the left port and lists every frame or status it receives. The other configures the right port
' and repeatedly writes a batch of frames, reporting each write. Both run the same setup sequence
' (open, reset mode, baud, timeouts, event mask, clear receive FIFO, work mode) and give up at the
' first failing step. Workers never touch controls directly; they pass text and enable state to
' the UI thread through Invoke with the delegates declared here. Stop or form closing clears the
' run flags that keep both loops going and closes both devices.
Imports System.Threading
Namespace can_event
Public Class can_event
    ''' <summary>
    ''' Device1 serves the left port and Device2 the right; each is used by one worker thread plus
    ''' the Stop and closing handlers, which close it.
    ''' </summary>
    Private Device1, Device2 As New AdvCANIO
    ''' <summary>
    ''' Loop flag for the receive thread, set True once its port is configured and cleared to end
    ''' the loop.
    ''' </summary>
    Public m_bRun1 As Boolean = False
    ''' <summary>
    ''' Loop flag for the send thread, held as an Integer: it is set to -1 and tested as a Boolean,
    ''' where any nonzero value counts as True, so 0 stops the loop.
    ''' </summary>
    Public m_bRun2 As Integer = 0
    Public LeftRtrFlag, RightRtrFlag As Boolean

    Private Thread1 As Thread
    Private Thread2 As Thread

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Public strCAN1PortName, strCAN2PortName As String
    ''' <summary>
    ''' Number of frames in each receive and send batch; it is also passed to acCanOpen for both
    ''' queue sizes, so changing it resizes the buffers and the batch length together.
    ''' </summary>
    Private nMsgCount As Integer = 100
    ''' <summary>
    ''' Created in the Load handler; workers invoke it with True after a setup failure to re-enable
    ''' the port and RTR controls.
    ''' </summary>
    Private EnableControl As myEnable
    ''' <summary>
    ''' The button caption doubles as the run state. Port names and the RTR choice are copied into
    ''' fields before the threads start because the workers read those fields, not the controls. New
    ''' Thread objects are made on every Start since a thread cannot be restarted.
    ''' </summary>
    Private Sub StartStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StartStop.Click
        If (StartStop.Text = "Start") Then
            Thread1 = New Thread(AddressOf ThreadFunc1)
            Thread2 = New Thread(AddressOf ThreadFunc2)

            LeftStatus.Items.Clear()
            RightStatus.Items.Clear()

            strCAN1PortName = LeftCanPort.Text
            strCAN2PortName = RightCanPort.Text
            RightRtrFlag = RightRTR.Checked

            Thread1.Start()
            Thread2.Start()

            StartStop.Text = "Stop"
            LeftCanPort.Enabled = False
            RightCanPort.Enabled = False
            RightRTR.Enabled = False
        Else
            ' Clearing the flags lets each loop exit at its next check, once its current wait or
            ' write returns, while the devices are closed right away.
            m_bRun1 = False
            m_bRun2 = 0
            Device1.acCanClose()
            Device2.acCanClose()

            StartStop.Text = "Start"
            LeftCanPort.Enabled = True
            RightCanPort.Enabled = True
            RightRTR.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Target of EnableControl; toggles only the port and RTR selectors, not the Start/Stop button.
    ''' </summary>
    Public Sub EnableCtl(ByVal enable As Boolean)
        LeftCanPort.Enabled = enable
        RightCanPort.Enabled = enable
        RightRTR.Enabled = enable
    End Sub

    ''' <summary>
    ''' Signature for the list and button updaters, so worker threads can pass them to
    ''' Control.Invoke with one string argument.
    ''' </summary>
    Public Delegate Sub myDelegate(ByVal aString As String)
    Public Delegate Sub myEnable(ByVal enable As Boolean)

    ''' <summary>
    ''' Runs on the UI thread via Invoke. The newest entry goes at index 0, and once the list
    ''' reaches 100000 items it is emptied entirely rather than trimmed.
    ''' </summary>
    Public Sub LeftList(ByVal aString As String)
        LeftStatus.Items.Insert(0, aString)

        If (LeftStatus.Items.Count >= 100000) Then
            LeftStatus.Items.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Same as LeftList, for the send thread's list.
    ''' </summary>
    Public Sub RightList(ByVal aString As String)
        RightStatus.Items.Insert(0, aString)

        If (RightStatus.Items.Count >= 100000) Then
            RightStatus.Items.Clear()
        End If
    End Sub

    Public Sub ButtonDelegate(ByVal aString As String)
        StartStop.Text = aString
    End Sub

    ''' <summary>
    ''' Receive worker for the left port; the numbering of listed frames carries over from batch to
    ''' batch through nReads.
    ''' </summary>
    Sub ThreadFunc1()
        Dim echobuf() As Char
        Dim nIndex, nFlags, nCapabilities As Integer

        Dim Baud As Integer
        Dim ret, i, nMask As Integer

        Dim rcv_rtr_count, rcv_count As Integer
        Dim nReads, nFrameIndex As Integer
        Dim msgs() As AdvCAN.canmsg_t
        Dim msg As String

        Dim ReadTimeout, WriteTimeout As Integer
        Dim nbytes As Integer

        Dim ListDelegate, EButtonDelegate As myDelegate

        Baud = 1000 'kHz
        rcv_rtr_count = 1
        rcv_count = 0
        nReads = 0
        nFrameIndex = 0
        ReadTimeout = 3000
        WriteTimeout = 3000
        nbytes = 0

        ListDelegate = New myDelegate(AddressOf LeftList)
        EButtonDelegate = New myDelegate(AddressOf ButtonDelegate)

        'disable to read RTR packages
        ret = Device1.acCanOpen(strCAN1PortName, False, nMsgCount, nMsgCount)
        ' Each setup step signals failure with a negative result or False; the thread then reports
        ' it, re-enables the controls and exits without setting m_bRun1.
        If (ret < 0) Then
            Me.LeftStatus.Invoke(ListDelegate, New Object() {"Failed to open the CAN port, please check the CAN port name!"})
            Me.Invoke(EnableControl, New Object() {True})
            Exit Sub
        End If

        '进入复位模式
        ret = Device1.acEnterResetMode()
        If (ret < 0) Then
            Me.LeftStatus.Invoke(ListDelegate, New Object() {"Failed to stop opertion!"})
            Me.Invoke(EnableControl, New Object() {True})
            Exit Sub
        End If

        '设置波特率
        ret = Device1.acSetBaud(Baud)
        If (ret < 0) Then
            Me.LeftStatus.Invoke(ListDelegate, New Object() {"Failed to set Baud Rate!"})
            Me.Invoke(EnableControl, New Object() {True})
            Exit Sub
        End If

        ret = Device1.acSetTimeOut(WriteTimeout, ReadTimeout)
        If (ret < 0) Then
            Me.LeftStatus.Invoke(ListDelegate, New Object() {"Failed to set timeout!"})
            Me.Invoke(EnableControl, New Object() {True})
            Exit Sub
        End If

        '设置事件掩码
        nMask = 129
        ' The mask is written and then read back into nMask; only the success of each call decides
        ' whether setup continues.
        If (Not Device1.acSetCommMask(nMask)) Then
            Me.LeftStatus.Invoke(ListDelegate, New Object() {"Failed to set event mask!"})
            Me.Invoke(EnableControl, New Object() {True})
            Exit Sub
        End If

        '获取事件掩码
        If (Not Device1.acGetCommMask(nMask)) Then
            Me.LeftStatus.Invoke(ListDelegate, New Object() {"Failed to get event mask!"})
            Me.Invoke(EnableControl, New Object() {True})
            Exit Sub
        End If

        ret = Device1.acClearRxFifo()
        If (ret < 0) Then
            Me.LeftStatus.Invoke(ListDelegate, New Object() {"Failed to receive buffer!"})
            Me.Invoke(EnableControl, New Object() {True})
            Exit Sub
        End If

        '进入工作模式
        ret = Device1.acEnterWorkMode()
        If (ret < 0) Then
            Me.LeftStatus.Invoke(ListDelegate, New Object() {"Failed to restart operation!"})
            Me.Invoke(EnableControl, New Object() {True})
            Exit Sub
        End If

        ' One receive buffer of nMsgCount frames, each with an 8-byte data array, is allocated
        ' once and reused by every acWaitEvent call.
        ReDim msgs(0 To nMsgCount - 1)
        For i = 0 To nMsgCount - 1
            ReDim msgs(i).data(0 To 7)
        Next

        ReDim echobuf(0 To 7)

        m_bRun1 = True
        nFrameIndex = 0
        nReads = 0

        While (m_bRun1)
            ' Sleep(0) only yields the rest of the time slice; the loop is paced by acWaitEvent,
            ' whose -2 result is reported as a timeout.
            Thread.Sleep(0)
            If Not m_bRun1 Then
                Exit While
            End If

            msg = ""
            nFlags = 0
            ' nFlags is reset before each wait so only this call's status bits are reported;
            ' several bits can be set at once and their texts are joined on one line, after the
            ' timeout text if the wait also timed out.
            ret = Device1.acWaitEvent(msgs, nMsgCount, rcv_count, nFlags)
            If (ret = -2) Then
                msg = msg + " Receive timeout!"
                Me.LeftStatus.Invoke(ListDelegate, New Object() {msg})
            End If

            If (nFlags > 0) Then
                If (nFlags And 1) Then
                    msg = msg + "Receive buffer overflow!"
                End If
                If (nFlags And 2) Then
                    msg = msg + "CAN controller message overflow"
                End If
                If (nFlags And 4) Then
                    msg = msg + "CAN Controller Bus Off!"
                End If
                If (nFlags And 8) Then
                    msg = msg + "CAN Controller in error passive!"
                End If

                Me.LeftStatus.Invoke(ListDelegate, New Object() {msg})
            End If

            ' Only ret 0 means rcv_count frames were filled. An id of -1 marks a bad frame and
            ' flag bit 1 an RTR frame. Otherwise the data bytes are appended as decimal numbers
            ' with no separator, so with nReads 6 a first frame holding bytes 1, 0, 5 is listed as
            ' Package 7 is 105.
            If ret = 0 Then
                For nIndex = 0 To rcv_count - 1
                    msg = "Package "
                    msg = msg + Convert.ToString(nReads + nIndex + 1) + " is "
                    If msgs(nIndex).id = -1 Then
                        msg = msg + "a incorrect package"
                    Else
                        If (msgs(nIndex).flags And 1) Then
                            msg = msg + "a RTR package"
                        Else
                            For i = 0 To msgs(nIndex).length - 1
                                msg = msg + msgs(nIndex).data(i).ToString()
                            Next
                        End If
                    End If
                    Me.LeftStatus.Invoke(ListDelegate, New Object() {msg})
                Next nIndex
                nReads += rcv_count
            End If
        End While

        Me.LeftStatus.Invoke(ListDelegate, New Object() {"Stop!"})
    End Sub

    ''' <summary>
    ''' Send worker for the right port: every 400 ms it writes the unsent part of an nMsgCount-frame
    ''' batch and refills the batch with fresh payloads once all have gone out.
    ''' </summary>
    Sub ThreadFunc2()
        Dim echobuf() As Char
        Dim nIndex, nFrameIndex As Integer

        Dim Baud As Integer
        Dim ret, i, nMask As Integer

        Dim sended_rtr_count, sended_count As Integer
        Dim msg As String
        Dim msgs(), sendedmsgs() As AdvCAN.canmsg_t

        Dim ReadTimeout, WriteTimeout As Integer
        Dim left, nbytes As Integer

        Dim ListDelegate, EButtonDelegate As myDelegate

        Baud = 1000 'kHz

        sended_rtr_count = 0
        sended_count = 0
        left = 0
        nFrameIndex = 0

        ReadTimeout = 3000
        WriteTimeout = 3000
        nbytes = 0

        ListDelegate = New myDelegate(AddressOf RightList)
        EButtonDelegate = New myDelegate(AddressOf ButtonDelegate)

        ret = Device2.acCanOpen(strCAN2PortName, False, nMsgCount, nMsgCount)
        If (ret < 0) Then
            Me.RightStatus.Invoke(ListDelegate, New Object() {"Failed to open the CAN port, please check the CAN port name!"})
            Me.Invoke(EnableControl, New Object() {True})
            Exit Sub
        End If

        '进入复位模式
        ret = Device2.acEnterResetMode()
        If (ret < 0) Then
            Me.RightStatus.Invoke(ListDelegate, New Object() {"Failed to stop opertion!"})
            Me.Invoke(EnableControl, New Object() {True})
            Exit Sub
        End If

        '设置波特率
        ret = Device2.acSetBaud(Baud)
        If (ret < 0) Then
            Me.RightStatus.Invoke(ListDelegate, New Object() {"Failed to set Baud Rate!"})
            Me.Invoke(EnableControl, New Object() {True})
            Exit Sub
        End If

        ret = Device2.acSetTimeOut(WriteTimeout, ReadTimeout)
        If (ret < 0) Then
            Me.RightStatus.Invoke(ListDelegate, New Object() {"Failed to set timeout!"})
            Me.Invoke(EnableControl, New Object() {True})
            Exit Sub
        End If

        '设置事件掩码
        nMask = 129
        If (Not Device2.acSetCommMask(nMask)) Then
            Me.RightStatus.Invoke(ListDelegate, New Object() {"Failed to set event mask!"})
            Me.Invoke(EnableControl, New Object() {True})
            Exit Sub
        End If

        '获取事件掩码
        If (Not Device2.acGetCommMask(nMask)) Then
            Me.RightStatus.Invoke(ListDelegate, New Object() {"Failed to get event mask!"})
            Me.Invoke(EnableControl, New Object() {True})
            Exit Sub
        End If

        ret = Device2.acClearRxFifo()
        If (ret < 0) Then
            Me.LeftStatus.Invoke(ListDelegate, New Object() {"Failed to receive buffer!"})
            Me.Invoke(EnableControl, New Object() {True})
            Exit Sub
        End If

        '进入工作模式
        ret = Device2.acEnterWorkMode()
        If (ret < 0) Then
            Me.RightStatus.Invoke(ListDelegate, New Object() {"Failed to restart operation!"})
            Me.Invoke(EnableControl, New Object() {True})
            Exit Sub
        End If

        ' All frames share id 1 and flags 4. When RTR is chosen, flag bit 1 is added (flags 5)
        ' with length 0, matching the RTR test on the receive side; otherwise each frame gets an
        ' 8-byte data array.
        ReDim msgs(0 To nMsgCount - 1)
        ReDim sendedmsgs(0 To nMsgCount - 1)
        For i = 0 To nMsgCount - 1
            msgs(i).flags = 4
            msgs(i).cob = 0
            msgs(i).id = 1
            If RightRtrFlag Then
                'RTR package
                msgs(i).flags += 1
                msgs(i).length = 0
            Else
                'Data package
                msgs(i).length = 8
                ReDim msgs(i).data(0 To 7)
            End If
        Next

        ReDim echobuf(0 To 7)

        m_bRun2 = -1
        nFrameIndex = 0
        nbytes = 0
        While (m_bRun2)
            ' The 400 ms pause sets the rate of write attempts.
            Thread.Sleep(400)
            If (Not m_bRun2) Then
                Exit While
            End If

            ' left counts frames of the current batch not yet written. After a partial write the
            ' tail of msgs is moved to the front of sendedmsgs; for example, with 70 of 100 sent,
            ' msgs(70) to msgs(99) become sendedmsgs(0) to sendedmsgs(29).
            If left > 0 Then
                Array.Copy(msgs, nMsgCount - left, sendedmsgs, 0, left)
            Else
                ' A new batch: each data frame carries the decimal digits of its running number,
                ' one digit per byte. With nFrameIndex 100, the frame at nIndex 11 holds 1, 1, 2
                ' with length 3. RTR frames keep their fixed empty payload.
                For nIndex = 0 To nMsgCount - 1
                    If (Not RightRtrFlag) Then          'Normal Data Frame
                        echobuf = Convert.ToString(nFrameIndex + 1 + nIndex).ToCharArray
                        For i = 0 To echobuf.Length - 1
                            msgs(nIndex).data(i) = CByte(Val(echobuf(i).ToString()))
                        Next
                        msgs(nIndex).length = CType(echobuf.Length, Short)
                    End If
                    left = nMsgCount
                    Array.Copy(msgs, 0, sendedmsgs, 0, nMsgCount)
                Next nIndex
            End If

            msg = "Package "
            ' Writes left frames from sendedmsgs. Results -2 and -1 are reported as timeout and
            ' error. Only ret 0 advances the counters by sended_count, so the listed number is the
            ' total of frames sent so far.
            ret = Device2.acCanWrite(sendedmsgs, left, sended_count)
            If (ret = -2) Then
                msg = msg + " sending timeout!"
            End If

            If ret = -1 Then
                msg = msg + " sending error!"
            End If

            If ret = 0 Then
                nFrameIndex = nFrameIndex + sended_count
                left = left - sended_count
                msg = msg + CStr(nFrameIndex)
                msg = msg + " sending ok!"
            End If
            Me.RightStatus.Invoke(ListDelegate, New Object() {msg})
        End While
        Me.RightStatus.Invoke(ListDelegate, New Object() {"Stop!"})
    End Sub

    ''' <summary>
    ''' Offers can1 through can255 in both port lists and defaults the pair to can1 and can2.
    ''' EnableControl is created here so it exists before any worker can invoke it.
    ''' </summary>
    Private Sub Event_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim Port_Name As String

        Dim n As UInteger
        For n = 0 To 254
            Port_Name = "can" + CStr(n + 1)
            LeftCanPort.Items.Add(Port_Name)
            RightCanPort.Items.Add(Port_Name)
        Next
        LeftCanPort.Text = "can1"
        RightCanPort.Text = "can2"

        EnableControl = New myEnable(AddressOf EnableCtl)
    End Sub

    ''' <summary>
    ''' Performs the same shutdown as Stop, so the worker loops end and both ports are closed when
    ''' the form closes.
    ''' </summary>
    Private Sub EventClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        m_bRun1 = False
        m_bRun2 = 0
        Device1.acCanClose()
        Device2.acCanClose()
    End Sub
End Class
End Namespace
