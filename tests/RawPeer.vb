Imports System.IO

''' <summary>
''' The far end of a pseudo-terminal linked as COMn in the current folder, for the test to write and
''' read the raw bytes of the link.
''' </summary>
Friend Class RawPeer
    Implements IDisposable

    Private ReadOnly portName As String
    Private ReadOnly socat As Process
    Private ReadOnly writer As FileStream
    Private ReadOnly received As New List(Of Byte)

    Public Sub New(portName As String)
        Me.portName = portName
        ' socat joins two raw pseudo-terminals without echo, so bytes written at portName &
        ' ".peer" come out unchanged at portName, where the program opens its port, and the
        ' reverse.
        socat = Process.Start(New ProcessStartInfo("socat", $"pty,raw,echo=0,link={portName} pty,raw,echo=0,link={portName}.peer") With {.UseShellExecute = False})
        ' socat creates both links after it starts, so the streams can only be opened once both
        ' names exist; WaitUntil fails the test after ten seconds.
        RunningProgram.WaitUntil(Function() File.Exists(portName) AndAlso File.Exists(portName & ".peer"))
        Dim reader As New FileStream(portName & ".peer", FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1)
        ' Reading and writing use separate streams on the same peer, and a buffer size of 1 leaves
        ' writes unbuffered.
        writer = New FileStream(portName & ".peer", FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
        ' Runs in the background so it cannot keep the test process alive; it stops when Read
        ' returns 0 or throws IOException.
        Dim readThread As New Thread(Sub()
                                         Dim chunk(8191) As Byte
                                         Dim n = 1
                                         Try
                                             Do While n > 0
                                                 n = reader.Read(chunk, 0, chunk.Length)
                                                 SyncLock received
                                                     received.AddRange(chunk.Take(n))
                                                 End SyncLock
                                             Loop
                                         Catch ex As IOException
                                         End Try
                                     End Sub) With {.IsBackground = True}
        readThread.Start()
    End Sub

    Public Sub Write(hex As String)
        ' Each pair of hex digits gives one byte, so "0A1B" sends &H0A then &H1B; a trailing odd
        ' digit is dropped.
        Dim data = Enumerable.Range(0, hex.Length \ 2).Select(Function(i) Convert.ToByte(hex.Substring(i * 2, 2), 16)).ToArray()
        writer.Write(data, 0, data.Length)
        writer.Flush()
    End Sub

    ''' <summary>
    ''' Everything received so far, as hex, once nothing more has come for 200 ms.
    ''' </summary>
    Public Function Take() As String
        Dim count = -1
        ' Waits until the byte count stays the same across a full 200 ms pause, so every call
        ' takes at least 200 ms.
        Do
            count = received.Count
            Thread.Sleep(200)
        Loop Until count = received.Count
        SyncLock received
            ' Each byte becomes two uppercase digits, so 10 gives "0A".
            Take = String.Concat(received.Select(Function(b) b.ToString("X2")))
            received.Clear()
        End SyncLock
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        socat.Kill()
        socat.WaitForExit()
        File.Delete(portName)
        File.Delete(portName & ".peer")
    End Sub
End Class
