' Implements a stop-and-wait framed protocol over a System.IO.Ports.SerialPort. Send and SendEx
' build frames from a four-byte start mark, a little-endian sequence number, a little-endian
' payload length, the payload and a 16-bit byte-sum checksum, then queue them. A data frame goes
' out only when no earlier one is waiting for its ACK, and the DataReceived handler sends the next
' queued frame after an ACK or resends the last one on NACK. The same handler rebuilds incoming
' frames in a ByteBuffer, checks length, checksum and sequence, replies with ACK and raises
' _ReceivedEvent, and also turns four-byte control markers into events. Wherever both locks are
' held, lockObject is taken before sendQueuelockObject.
Option Explicit On
Option Strict On

Imports System.Runtime.InteropServices
Imports System.IO.Ports

Public Class Comport

    '''<summary>
    '''Raised when data or a connection control request is received
    '''</summary>
    '''<param name="e">A ReceivedEventArgs that contains the event data</param>
    Public Event _ReceivedEvent(ByVal e As ReceivedEventArgs)

    '''<summary>
    '''Raised when a communication error occurs
    '''</summary>
    '''<param name="e">A ControlEventArgs that contains the event data</param>
    Public Event _ErrorEvent(ByVal e As ControlEventArgs)

    ''' <summary>
    ''' These two shared fields give each instance a distinct PortID: 0 for the first constructed,
    ''' then 1, 2 and so on across all instances in the process.
    ''' </summary>
    Private Shared SharedLockObject As Object = New Object
    Private Shared sharedPortID As Integer = 0

    ''' <summary>
    ''' lockObject serialises the receive handler, portObj_SendData and sendbuffEmpty over
    ''' waitingAck, ByteBuf and the frame-parsing state. sendQueuelockObject guards only SendQueue.
    ''' </summary>
    Private lockObject As Object
    Private sendQueuelockObject As Object

    Private WithEvents portObj As System.IO.Ports.SerialPort
    Private _PortID As Integer
    ''' <summary>
    ''' _error is set on any framing or I/O failure and blocks every send and receive path until
    ''' Open resets it.
    ''' </summary>
    Private _opened As Boolean = False
    Private _error As Boolean = False


    ''' <summary>
    ''' receiveSeqNo holds the last accepted incoming sequence number. sendSeqNo holds the number to
    ''' stamp on the next outgoing data frame.
    ''' </summary>
    Private receiveSeqNo As UShort
    Private sendSeqNo As UShort

    ''' <summary>
    ''' True while a data frame (longer than HEAD_LENGTH) has been written and neither ACK nor
    ''' another reply has arrived. While it is set, portObj_SendData writes nothing.
    ''' </summary>
    Private waitingAck As Boolean
    ''' <summary>
    ''' Set once a start mark has been seen at the front of ByteBuf. It stays set across
    ''' DataReceived events, so a frame that arrives in pieces keeps being parsed without the mark
    ''' being checked again.
    ''' </summary>
    Private StartDone As Boolean = False

    ''' <summary>
    ''' Holds Byte() frames waiting to be written, in order. Data frames and four-byte
    ''' keep-connection requests share it.
    ''' </summary>
    Private SendQueue As ArrayList

    Private ByteBuf As ByteBuffer
    Private DataLength As Integer
    Private NewReceivedSeqNo As Integer

    ''' <summary>
    ''' Kept so that a NACK can rewrite exactly the same bytes, including the same sequence number.
    ''' </summary>
    Private lastSentData() As Byte

    ''' <summary>
    ''' Uses the C runtime memcmp to compare the first count bytes of two arrays; ByteArrayCompare
    ''' treats a zero result as equal.
    ''' </summary>
    <DllImport("msvcrt.dll", EntryPoint:="memcmp", CallingConvention:=CallingConvention.Cdecl)>
    Private Shared Function memcmp(ByVal b1() As Byte, ByVal b2() As Byte, ByVal count As UIntPtr) As Integer

    End Function

    Public Sub New(portName As String)
        portObj = New System.IO.Ports.SerialPort()
        portObj.PortName = portName
        portObj.ReadBufferSize = 8192
        portObj.WriteBufferSize = 8192

        ' The ID counter is shared by all instances, so the read and increment are done under the
        ' shared lock to keep two threads from getting the same ID.
        SyncLock SharedLockObject
            _PortID = sharedPortID
            sharedPortID += 1
        End SyncLock

        ' The receive buffer has room for the largest frame the parser accepts. The outgoing queue
        ' and both locks are created per instance.
        ByteBuf = New ByteBuffer(MAX_PACKET_LENGTH)
        SendQueue = New ArrayList
        lockObject = New Object()
        sendQueuelockObject = New Object()
    End Sub

    Public ReadOnly Property PortID() As Integer
        Get
            PortID = _PortID
        End Get
    End Property

    Public ReadOnly Property portName() As String
        Get
            portName = portObj.PortName
        End Get
    End Property

    ''' <summary>
    ''' True when the port is closed, or when it is open, no frame awaits an ACK and the queue is
    ''' empty. A caller can poll it to know that every queued frame has been written and
    ''' acknowledged.
    ''' </summary>
    Public ReadOnly Property sendbuffEmpty() As Boolean
        Get
            If _opened Then
                SyncLock lockObject
                    If Not waitingAck Then
                        SyncLock sendQueuelockObject
                            If SendQueue.Count = 0 Then
                                Return True
                            End If
                        End SyncLock
                    End If
                    Return False
                End SyncLock
            End If
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Resets all protocol state before opening. The first outgoing data frame carries sequence 1
    ''' and the first incoming one must carry 1. Frames queued before the call are discarded.
    ''' </summary>
    Public Sub Open()
        portObj.ReadBufferSize = MAX_PACKET_LENGTH
        receiveSeqNo = 0
        sendSeqNo = 1
        waitingAck = False
        SyncLock sendQueuelockObject
            SendQueue.Clear()
        End SyncLock
        _error = False
        portObj.DtrEnable = True
        portObj.Open()
        _opened = True
    End Sub

    ''' <summary>
    ''' Exceptions from closing or disposing are swallowed, so the queue is still cleared. _opened
    ''' stays True if Close itself throws.
    ''' </summary>
    Public Sub Close()
        Try
            portObj.Close()
            _opened = False
            portObj.Dispose()
        Catch ex As Exception

        End Try
        SyncLock sendQueuelockObject
            SendQueue.Clear()
        End SyncLock
    End Sub

    ''' <summary>
    ''' Example: data {1,2,3} gives a 13-byte frame: start mark, sequence bytes, length bytes 03 00,
    ''' the payload, then checksum 06 00. The frame is queued and written at once only if no ACK is
    ''' pending.
    ''' </summary>
    Public Sub Send(ByVal data() As Byte)
        If _opened And Not _error Then
            Dim sendData() As Byte
            ' The frame holds 4 start-mark bytes, 2 sequence bytes, 2 length bytes, the payload
            ' and 2 checksum bytes; ReDim takes the upper bound, so 1 is subtracted.
            ReDim sendData(HEAD_LENGTH + 4 + data.Length + 2 - 1)
            Array.Copy(START_MARK, sendData, HEAD_LENGTH)

            sendData(HEAD_LENGTH) = CByte(sendSeqNo And &HFF)
            sendData(HEAD_LENGTH + 1) = CByte(sendSeqNo >> 8 And &HFF)
            ' The UShort is widened before adding, so 65535 + 1 becomes 65536 And &HFFFF, which is
            ' 0, and no overflow is raised.
            sendSeqNo = CUShort((sendSeqNo + 1) And &HFFFF)

            sendData(HEAD_LENGTH + 2) = CByte(data.Length And &HFF)
            sendData(HEAD_LENGTH + 3) = CByte(data.Length >> 8 And &HFF)

            Array.Copy(data, 0, sendData, HEAD_LENGTH + 4, data.Length)

            ' Only the low 16 bits of the sum go on the wire. Bytes 255 and 2 sum to 257, so the
            ' checksum bytes are 01 01.
            Dim retSum As UInteger = 0
            For i As Integer = 0 To data.Length - 1 Step 1
                retSum += data(i)
            Next i

            sendData(data.Length + HEAD_LENGTH + 4) = CByte(retSum And &HFF)
            sendData(data.Length + HEAD_LENGTH + 5) = CByte(retSum >> 8 And &HFF)

            SyncLock sendQueuelockObject
                SendQueue.Add(sendData)
            End SyncLock
            portObj_SendData()
        End If
    End Sub

    ''' <summary>
    ''' Takes a payload whose last two bytes are already its checksum, in the same form as the
    ''' Message of a DataEvent, so a received frame can be forwarded unchanged. The length field
    ''' excludes those two bytes.
    ''' </summary>
    Public Sub SendEx(ByVal dataWithSum() As Byte)
        If _opened And Not _error Then
            Dim sendData() As Byte
            ReDim sendData(HEAD_LENGTH + 4 + dataWithSum.Length - 1)
            Array.Copy(START_MARK, sendData, HEAD_LENGTH)

            sendData(HEAD_LENGTH) = CByte(sendSeqNo And &HFF)
            sendData(HEAD_LENGTH + 1) = CByte(sendSeqNo >> 8 And &HFF)
            sendSeqNo = CUShort((sendSeqNo + 1) And &HFFFF)

            sendData(HEAD_LENGTH + 2) = CByte((dataWithSum.Length - 2) And &HFF)
            sendData(HEAD_LENGTH + 3) = CByte((dataWithSum.Length - 2) >> 8 And &HFF)

            Array.Copy(dataWithSum, 0, sendData, HEAD_LENGTH + 4, dataWithSum.Length)

            SyncLock sendQueuelockObject
                SendQueue.Add(sendData)
            End SyncLock
            portObj_SendData()
        End If
    End Sub

    ''' <summary>
    ''' This request is queued without checking _opened; portObj_SendData does that check. Being
    ''' only HEAD_LENGTH bytes, it does not set waitingAck once written.
    ''' </summary>
    Public Sub SendKeepConnectReq()
        Dim sendData() As Byte
        ReDim sendData(HEAD_LENGTH - 1)
        Array.Copy(KEEP_CONNECTION_REQ, sendData, HEAD_LENGTH)

        SyncLock sendQueuelockObject
            SendQueue.Add(sendData)
        End SyncLock
        portObj_SendData()
    End Sub

    Public Sub SendSuspendAck()
        SendConnectionControl(SUSSPEND_CONNECTION_ACK)
    End Sub

    Public Sub SendDisconnectAck()
        SendConnectionControl(DISCONNECT_ACK)
    End Sub

    ''' <summary>
    ''' Acknowledgements to control requests are written at once, bypassing the queue and any
    ''' pending ACK wait.
    ''' </summary>
    Private Sub SendConnectionControl(ByVal data() As Byte)
        If _opened And Not _error Then
            Dim sendData() As Byte
            ReDim sendData(HEAD_LENGTH - 1)
            Array.Copy(data, sendData, HEAD_LENGTH)
            portObj.Write(sendData, 0, sendData.Length)
        End If
    End Sub

    ''' <summary>
    ''' Runs on the SerialPort event thread. Each pass of the loop handles one step: an ACK/NACK
    ''' reply, one queued send, one control marker or one complete frame. Only a complete valid
    ''' frame reaches the _ReceivedEvent raise after the lock.
    ''' </summary>
    Private Sub portObj_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles portObj.DataReceived
        ' Starts as an empty array and is replaced by the frame's payload plus checksum when one
        ' is accepted.
        Dim retData(-1) As Byte
        Dim ErrorOccur As Boolean = False
        If e.EventType <> System.IO.Ports.SerialData.Eof Then
            Do While True
                If _opened And Not _error Then
                    SyncLock lockObject
                        Try
                            ' Reads no more than the buffer can still hold; bytes beyond that
                            ' remain in the port for a later pass.
                            Dim n As Integer = Math.Min(portObj.BytesToRead, ByteBuf.Buf.Length - ByteBuf.Length)
                            If n > 0 Then
                                portObj.Read(ByteBuf.Buf, ByteBuf.Length, n)
                                ByteBuf.Length += n
                            End If

                            ' While an ACK is pending, the first four buffered bytes are taken as
                            ' the reply. Fewer than four bytes ends the handler until more arrive.
                            If waitingAck Then
                                If ByteBuf.Length >= HEAD_LENGTH Then
                                    If ByteArrayCompare(ByteBuf.Buf, ACK, HEAD_LENGTH) Then
                                        waitingAck = False
                                        ByteBuf.Remove(HEAD_LENGTH)
                                    ElseIf ByteArrayCompare(ByteBuf.Buf, NACK, HEAD_LENGTH) Then
                                        ByteBuf.Remove(HEAD_LENGTH)
                                        ' NACK resends the exact bytes of the last data packet, so
                                        ' its sequence number is reused. It awaits its ACK before
                                        ' the next queued packet goes out.
                                        portObj.Write(lastSentData, 0, lastSentData.Length)
                                        Exit Do
                                    Else
                                        ' Any reply other than ACK or NACK drops the pending
                                        ' frame, all buffered input and the whole send queue. Only
                                        ' a disconnect request is also reported as an event.
                                        If ByteArrayCompare(ByteBuf.Buf, DISCONNECT_REQ, HEAD_LENGTH) Then
                                            RaiseEvent _ReceivedEvent(New ReceivedEventArgs(Me, receivedEventType.DisconnectReqEvent, Nothing))
                                        End If
                                        waitingAck = False
                                        ByteBuf.Clear()
                                        SyncLock sendQueuelockObject
                                            SendQueue.Clear()
                                        End SyncLock
                                        Exit Do
                                    End If
                                Else
                                    Exit Do
                                End If
                            End If

                            ' A queued frame is written here once no ACK is pending, for example
                            ' straight after an ACK was consumed above. The handler then returns,
                            ' and bytes still in ByteBuf wait for the next DataReceived event.
                            SyncLock sendQueuelockObject
                                If SendQueue.Count > 0 Then
                                    Dim tmpData As Byte()
                                    tmpData = CType(SendQueue(0), Byte())
                                    portObj.Write(tmpData, 0, tmpData.Length)
                                    If tmpData.Length > HEAD_LENGTH Then
                                        lastSentData = tmpData
                                        waitingAck = True
                                    End If
                                    SendQueue.RemoveAt(0)
                                    Exit Do
                                End If
                            End SyncLock

                            If ByteBuf.Length = 0 Then
                                Exit Do
                            End If

                            ' Outside a frame, the first four bytes must be either a start mark or
                            ' a control marker. Any other four bytes are discarded without an
                            ' event.
                            If Not StartDone Then
                                If ByteBuf.Length >= HEAD_LENGTH Then
                                    If ByteArrayCompare(ByteBuf.Buf, START_MARK, HEAD_LENGTH) Then
                                        StartDone = True
                                    Else
                                        If ByteArrayCompare(ByteBuf.Buf, DISCONNECT_REQ, HEAD_LENGTH) Then
                                            RaiseEvent _ReceivedEvent(New ReceivedEventArgs(Me, receivedEventType.DisconnectReqEvent, Nothing))
                                        ElseIf ByteArrayCompare(ByteBuf.Buf, SUSSPEND_CONNECTION_REQ, HEAD_LENGTH) Then
                                            RaiseEvent _ReceivedEvent(New ReceivedEventArgs(Me, receivedEventType.SuspendReqEvent, Nothing))
                                        ElseIf ByteArrayCompare(ByteBuf.Buf, KEEP_CONNECTION_REQ, HEAD_LENGTH) Then
                                            RaiseEvent _ReceivedEvent(New ReceivedEventArgs(Me, receivedEventType.KeepConnectionReqEvent, Nothing))
                                        End If
                                        ByteBuf.Remove(HEAD_LENGTH)
                                        Exit Do
                                    End If
                                Else
                                    Exit Do
                                End If
                            End If

                            ' Eight bytes are enough for the start mark, sequence and length. The
                            ' fixed offsets 4 to 7 follow from HEAD_LENGTH being 4.
                            If ByteBuf.Length >= 8 Then
                                NewReceivedSeqNo = ByteBuf.Buf(4) + ByteBuf.Buf(5) * 256
                                DataLength = ByteBuf.Buf(6) + ByteBuf.Buf(7) * 256

                                ' Buf holds MAX_PACKET_LENGTH + 1 = 65537 bytes, so the largest
                                ' accepted DataLength is 65527, since 8 + 65527 + 2 = 65537. A
                                ' larger length field is treated as corruption instead of waiting
                                ' forever for a frame that cannot fit.
                                If 8 + DataLength + 2 > ByteBuf.Buf.Length Then
                                    StartDone = False
                                    ByteBuf.Clear()
                                    _error = True
                                    Throw New Exception(portObj.PortName + ":portObj_DataReceived:Invalid DataLength")
                                End If

                                If ByteBuf.Length >= 8 + DataLength + 2 Then
                                    ' Compares the 16-bit sum of the payload with the
                                    ' little-endian checksum after it, using the same byte-sum as
                                    ' Send.
                                    If ByteBuf.CalcSum(8, DataLength) <> ByteBuf.Buf(8 + DataLength) + ByteBuf.Buf(8 + DataLength + 1) * 256 Then
                                        StartDone = False
                                        ByteBuf.Clear()
                                        _error = True
                                        Throw New Exception(portObj.PortName + ":portObj_DataReceived:Invalid CheckSum")
                                    Else
                                        ' Sequence numbers start at 0 here and at 1 on the sending
                                        ' side, so the first frame expected is number 1 and each
                                        ' later frame must be exactly one higher, 65535 being
                                        ' followed by 0.
                                        receiveSeqNo = CUShort((receiveSeqNo + 1) And &HFFFF)
                                        If NewReceivedSeqNo <> receiveSeqNo Then
                                            StartDone = False
                                            ByteBuf.Clear()
                                            _error = True
                                            Throw New Exception("portObj_DataReceived:Invalid SeqNo")
                                        Else
                                            ' The message handed to subscribers is the payload
                                            ' followed by its two checksum bytes.
                                            retData = ByteBuf.Read(8, DataLength + 2)
                                            ByteBuf.Remove(8 + DataLength + 2)
                                            StartDone = False
                                            ' ACK is written only after the frame is removed from
                                            ' the buffer and StartDone is cleared, so the next
                                            ' frame is parsed from a clean start.
                                            portObj.Write(ACK, 0, HEAD_LENGTH)
                                        End If
                                    End If
                                Else
                                    Exit Do
                                End If
                            Else
                                Exit Do
                            End If
                        Catch ex As Exception
                            ErrorOccur = True
                        End Try

                        ' Every exception caught above, including the length, checksum and
                        ' sequence failures, ends here. The error event is raised and the port is
                        ' closed while lockObject is still held.
                        If ErrorOccur Then
                            _error = True
                            RaiseEvent _ErrorEvent(New ControlEventArgs(Me))
                            Me.Close()
                            Exit Do
                        End If
                    End SyncLock

                    RaiseEvent _ReceivedEvent(New ReceivedEventArgs(Me, receivedEventType.DataEvent, retData))
                End If

                ' Keep going while the port or the buffer still has unread bytes, because one event
                ' or one read can cover several frames.
                If portObj.BytesToRead <= 0 And (ByteBuf.Length = 0 Or Not _opened Or _error) Then
                    Exit Do
                End If
            Loop
        End If
    End Sub

    ''' <summary>
    ''' Writes at most one queued frame per call, and nothing while an ACK is pending. Frames that
    ''' stay queued are sent later by the receive handler.
    ''' </summary>
    Private Sub portObj_SendData()
        Dim ErrorOccur As Boolean = False
        If _opened And Not _error Then
            SyncLock lockObject
                Try
                    If waitingAck Then
                        Exit Sub
                    End If
                    SyncLock sendQueuelockObject
                        If SendQueue.Count > 0 Then
                            Dim tmpData As Byte()
                            tmpData = CType(SendQueue(0), Byte())
                            portObj.Write(tmpData, 0, tmpData.Length)
                            ' Only frames longer than HEAD_LENGTH are data frames that expect an
                            ' ACK. Four-byte control packets leave waitingAck unchanged.
                            If tmpData.Length > HEAD_LENGTH Then
                                lastSentData = tmpData
                                waitingAck = True
                            End If
                            SendQueue.RemoveAt(0)
                        End If
                    End SyncLock
                Catch ex As Exception
                    ErrorOccur = True
                End Try

                If ErrorOccur Then
                    _error = True
                    RaiseEvent _ErrorEvent(New ControlEventArgs(Me))
                    Me.Close()
                End If
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' Compares from index 0 of both arrays, so the caller relies on ByteBuf always keeping the
    ''' next unread byte at Buf(0).
    ''' </summary>
    Private Shared Function ByteArrayCompare(ByVal a() As Byte, ByVal b() As Byte, ByVal length As Integer) As Boolean
        Return (0 = memcmp(a, b, CType(CULng(length), UIntPtr)))
    End Function


    ''' <summary>
    ''' Public limit used for the port read buffer size and the receive buffer capacity.
    ''' </summary>
    Public Const MAX_PACKET_LENGTH As Integer = 65536

    Private Const HEAD_LENGTH As Integer = 4

    Private START_MARK() As Byte = New Byte() {&HFD, &HFC, &HFB, &HFA}
    Private ACK() As Byte = New Byte() {&HF9, &HF8, &HF7, &HF6}
    Private NACK() As Byte = New Byte() {&HE1, &HE0, &HDF, &HDE}
    Private DISCONNECT_REQ() As Byte = New Byte() {&HF5, &HF4, &HF3, &HF2}
    Private SUSSPEND_CONNECTION_REQ() As Byte = New Byte() {&HF1, &HF0, &HEF, &HEE}
    Private KEEP_CONNECTION_REQ() As Byte = New Byte() {&HED, &HEC, &HEB, &HEA}
    Private SUSSPEND_CONNECTION_ACK() As Byte = New Byte() {&HE9, &HE8, &HE7, &HE6}
    Private DISCONNECT_ACK() As Byte = New Byte() {&HE5, &HE4, &HE3, &HE2}

    ''' <summary>
    ''' Tells subscribers whether Message carries frame data or whether a control request arrived,
    ''' in which case Message is Nothing.
    ''' </summary>
    Public Enum receivedEventType
        DataEvent
        DisconnectReqEvent
        SuspendReqEvent
        KeepConnectionReqEvent
    End Enum

    ''' <summary>
    ''' A fixed-capacity byte array whose first Length bytes are unread input. Bytes are appended by
    ''' writing past Length and then raising it, and consumed from the front by Remove.
    ''' </summary>
    Private Class ByteBuffer
        Public Sub New(ByVal length As Integer)
            ' ReDim takes an upper bound, so the array has length + 1 elements.
            ReDim _buf(length)
            _length = 0
        End Sub

        Public ReadOnly Property Buf() As Byte()
            Get
                Buf = _buf
            End Get
        End Property

        Public Property Length() As Integer
            Get
                Length = _length
            End Get
            Set(ByVal value As Integer)
                _length = value
            End Set
        End Property

        ''' <summary>
        ''' Shifts the remaining bytes to the front so that parsing always starts at index 0. A zero
        ''' or negative len does nothing.
        ''' </summary>
        Public Sub Remove(ByVal len As Integer)
            If 0 < len Then
                Array.Copy(_buf, len, _buf, 0, _length - len)
                _length -= len
            End If
        End Sub

        Public Sub Clear()
            _length = 0
        End Sub

        ''' <summary>
        ''' Returns a new copy, so later Remove calls do not change the returned bytes.
        ''' </summary>
        Public Function Read(ByVal pos As Integer, ByVal length As Integer) As Byte()
            Dim data(length - 1) As Byte
            Array.Copy(_buf, pos, data, 0, length)
            Return data
        End Function

        ''' <summary>
        ''' Adds bytes in a UInteger and keeps the low 16 bits, matching the checksum that Send
        ''' writes.
        ''' </summary>
        Public Function CalcSum(ByVal pos As Integer, ByVal length As Integer) As UShort
            Dim i As Integer
            Dim retSum As UInteger = 0
            For i = pos To pos + length - 1
                retSum += _buf(i)
            Next i

            Return CUShort(retSum And &HFFFF)
        End Function

        Private _buf() As Byte
        Private _length As Integer
    End Class
End Class

''' <summary>
''' Provides the received data
''' </summary>
Public Class ReceivedEventArgs

    Inherits EventArgs

    ''' <summary>
    ''' Construction
    ''' </summary>
    ''' <param name="_port">The port receiving the data</param>
    ''' <param name="type">The kind of event received</param>
    ''' <param name="_message">The byte array of received data</param>
    ''' <remarks>You should not create instances of this class.</remarks>
    Sub New(ByRef _port As Comport, ByVal type As Comport.receivedEventType, ByRef _message As Byte())
        Port = _port
        EventType = type
        Message = _message
    End Sub

    ''' <summary>
    ''' The port that the event occured on
    ''' </summary>
    Public Port As Comport

    ''' <summary>
    ''' DataEvent comes with the payload-plus-checksum Message. The three request kinds come with
    ''' Message set to Nothing.
    ''' </summary>
    Public EventType As Comport.receivedEventType

    ''' <summary>
    ''' The byte array of received data
    ''' </summary>
    Public Message As Byte()

End Class

''' <summary>
''' Provides data for the _ErrorEvent event.
''' </summary>
Public Class ControlEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Construction
    ''' </summary>
    ''' <param name="_port">The port that the event occured on</param>
    ''' <remarks>You should not create instances of this class.</remarks>
    Public Sub New(ByRef _port As Comport)
        Port = _port
    End Sub
    ' Declarations
    ''' <summary>
    ''' The Port that the event occured on
    ''' </summary>
    Public Port As Comport
End Class
