' Stand-in for System.IO.Ports where the build is not on Windows (Mono's SerialPort never raises
' DataReceived and cannot open a pseudo-terminal): PortName is opened as a path in the current
' folder, COMn being a link to the device's tty, and a background reader raises DataReceived.
Imports System.Runtime.InteropServices
Imports System.Threading

Namespace Global.System.IO.Ports

    Public Enum SerialData
        Chars = 1
        Eof = 2
    End Enum

    Public Class SerialDataReceivedEventArgs
        Inherits EventArgs

        Friend Sub New(eventType As SerialData)
            Me.EventType = eventType
        End Sub

        Public ReadOnly Property EventType As SerialData
    End Class

    Public Class SerialPort
        Implements IDisposable

        Public Event DataReceived(sender As Object, e As SerialDataReceivedEventArgs)

        Public Property PortName As String
        Public Property ReadBufferSize As Integer
        Public Property WriteBufferSize As Integer
        Public Property DtrEnable As Boolean

        Private ReadOnly received As New List(Of Byte)
        Private writer As FileStream
        Private opened As Boolean

        <StructLayout(LayoutKind.Sequential)>
        Private Structure PollFd
            Public Fd As Integer
            Public Events As Short
            Public Revents As Short
        End Structure

        Private Const POLLIN As Short = 1

        <DllImport("libc")>
        Private Shared Function poll(ByRef fds As PollFd, nfds As ULong, timeout As Integer) As Integer
        End Function

        Public Sub Open()
            Dim reader As New FileStream(PortName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1)
            writer = New FileStream(PortName, FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
            opened = True
            Dim readThread As New Thread(Sub() ReadLoop(reader)) With {.IsBackground = True}
            readThread.Start()
        End Sub

        ''' <summary>
        ''' Waits at most 100 ms at a time, so that a closed port's reader ends and takes no bytes
        ''' meant for the port opened after it.
        ''' </summary>
        Private Sub ReadLoop(reader As FileStream)
            Dim pollFd As New PollFd With {.Fd = reader.SafeFileHandle.DangerousGetHandle().ToInt32(), .Events = POLLIN}
            Dim chunk(8191) As Byte
            Try
                Do While opened
                    If poll(pollFd, 1, 100) > 0 Then
                        Dim n = reader.Read(chunk, 0, chunk.Length)
                        If n <= 0 Then Exit Do
                        SyncLock received
                            received.AddRange(chunk.Take(n))
                        End SyncLock
                        RaiseEvent DataReceived(Me, New SerialDataReceivedEventArgs(SerialData.Chars))
                    End If
                Loop
            Catch ex As IOException
                ' The device went away.
            Finally
                reader.Dispose()
            End Try
        End Sub

        Public ReadOnly Property BytesToRead As Integer
            Get
                SyncLock received
                    Return received.Count
                End SyncLock
            End Get
        End Property

        Public Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer
            SyncLock received
                count = Math.Min(count, received.Count)
                received.CopyTo(0, buffer, offset, count)
                received.RemoveRange(0, count)
                Return count
            End SyncLock
        End Function

        Public Sub Write(buffer As Byte(), offset As Integer, count As Integer)
            SyncLock writer
                writer.Write(buffer, offset, count)
                writer.Flush()
            End SyncLock
        End Sub

        Public Sub Close()
            opened = False
            If writer IsNot Nothing Then writer.Dispose()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class
End Namespace
