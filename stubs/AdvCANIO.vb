' Stand-in for the CAN driver and its CAN card, which can't be had here: an in-process virtual
' CAN bus that the ports of this process share. It holds only the members that can_event calls.
' Returns: 0 done, -1 failed, -2 timeout.
Namespace AdvCAN
    Public Structure canmsg_t
        Public flags As Integer
        Public cob As Integer
        Public id As Integer
        Public length As Short
        Public data() As Byte
    End Structure
End Namespace

Public Class AdvCANIO
    ' Every open port by name; also the lock for all ports' state.
    Private Shared ReadOnly Bus As New Dictionary(Of String, AdvCANIO)

    Private PortName As String
    Private ReadOnly RxFifo As New Queue(Of AdvCAN.canmsg_t)
    Private RxFifoSize As Integer
    Private RxOverflow, WorkMode As Boolean
    Private Baud, WriteTimeout, ReadTimeout, CommMask As Integer

    Public Function acCanOpen(ByVal PortName As String, ByVal synchronization As Boolean, ByVal ReadBufferSize As Integer, ByVal WriteBufferSize As Integer) As Integer
        SyncLock Bus
            If Me.PortName IsNot Nothing OrElse Bus.ContainsKey(PortName) Then Return -1
            Bus.Add(PortName, Me)
            Me.PortName = PortName
            RxFifoSize = ReadBufferSize
            RxFifo.Clear()
            RxOverflow = False
            WorkMode = False
            Return 0
        End SyncLock
    End Function

    Public Sub acCanClose()
        SyncLock Bus
            If PortName Is Nothing Then Exit Sub
            Bus.Remove(PortName)
            PortName = Nothing
            WorkMode = False
            Threading.Monitor.PulseAll(Bus)
        End SyncLock
    End Sub

    Public Function acEnterResetMode() As Integer
        Return SetMode(False)
    End Function

    Public Function acEnterWorkMode() As Integer
        Return SetMode(True)
    End Function

    Private Function SetMode(ByVal work As Boolean) As Integer
        SyncLock Bus
            If PortName Is Nothing Then Return -1
            WorkMode = work
            Threading.Monitor.PulseAll(Bus)
            Return 0
        End SyncLock
    End Function

    Public Function acSetBaud(ByVal Baud As Integer) As Integer
        SyncLock Bus
            If PortName Is Nothing Then Return -1
            Me.Baud = Baud
            Return 0
        End SyncLock
    End Function

    Public Function acSetTimeOut(ByVal WriteTimeout As Integer, ByVal ReadTimeout As Integer) As Integer
        SyncLock Bus
            If PortName Is Nothing Then Return -1
            Me.WriteTimeout = WriteTimeout
            Me.ReadTimeout = ReadTimeout
            Return 0
        End SyncLock
    End Function

    Public Function acSetCommMask(ByVal Mask As Integer) As Boolean
        SyncLock Bus
            If PortName Is Nothing Then Return False
            CommMask = Mask
            Return True
        End SyncLock
    End Function

    Public Function acGetCommMask(ByRef Mask As Integer) As Boolean
        SyncLock Bus
            If PortName Is Nothing Then Return False
            Mask = CommMask
            Return True
        End SyncLock
    End Function

    Public Function acClearRxFifo() As Integer
        SyncLock Bus
            If PortName Is Nothing Then Return -1
            RxFifo.Clear()
            Return 0
        End SyncLock
    End Function

    ' Hands a copy of the first Count frames to every other open port in work mode at the same
    ' baud. With no such port no node acknowledges, and the write times out.
    Public Function acCanWrite(ByVal msgs() As AdvCAN.canmsg_t, ByVal Count As Integer, ByRef Sent As Integer) As Integer
        SyncLock Bus
            Dim deadline As Date = Date.Now.AddMilliseconds(WriteTimeout)
            Do
                If PortName Is Nothing Then Return -1
                Dim hearers = Bus.Values.Where(Function(p) p IsNot Me AndAlso p.WorkMode AndAlso p.Baud = Baud).ToList()
                If WorkMode AndAlso hearers.Count > 0 Then
                    For Each port In hearers
                        For i = 0 To Count - 1
                            port.Receive(msgs(i))
                        Next
                    Next
                    Sent = Count
                    Threading.Monitor.PulseAll(Bus)
                    Return 0
                End If
            Loop While WaitUntil(deadline)
            Return -2
        End SyncLock
    End Function

    Private Sub Receive(ByVal msg As AdvCAN.canmsg_t)
        If RxFifo.Count >= RxFifoSize Then
            RxOverflow = True
            Exit Sub
        End If
        If msg.data IsNot Nothing Then msg.data = CType(msg.data.Clone(), Byte())
        RxFifo.Enqueue(msg)
    End Sub

    ' Waits up to the read timeout for frames and fills up to Count of them into msgs. Flags is
    ' nonzero when frames were dropped on a full receive queue since the last call.
    Public Function acWaitEvent(ByVal msgs() As AdvCAN.canmsg_t, ByVal Count As Integer, ByRef Received As Integer, ByRef Flags As Integer) As Integer
        SyncLock Bus
            Dim deadline As Date = Date.Now.AddMilliseconds(ReadTimeout)
            Do
                If PortName Is Nothing Then Return -1
                If RxFifo.Count > 0 Then
                    Received = 0
                    Do While Received < Count AndAlso RxFifo.Count > 0
                        msgs(Received) = RxFifo.Dequeue()
                        Received += 1
                    Loop
                    Flags = If(RxOverflow, 1, 0)
                    RxOverflow = False
                    Return 0
                End If
            Loop While WaitUntil(deadline)
            Return -2
        End SyncLock
    End Function

    ' Waits on the bus lock for a change until the deadline; False once it has passed.
    Private Shared Function WaitUntil(ByVal deadline As Date) As Boolean
        Dim remaining As Double = (deadline - Date.Now).TotalMilliseconds
        If remaining <= 0 Then Return False
        Threading.Monitor.Wait(Bus, CInt(Math.Ceiling(remaining)))
        Return True
    End Function
End Class
