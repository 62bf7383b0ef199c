' Stand-in for the WM_DEVICECHANGE broadcast that Windows sends where the build is not on Windows:
' it watches the current folder for COMn.pnp files and hands each arrival or removal to the WndProc
' of every open form, on that form's UI thread.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Threading

Friend Class DeviceChangeBroadcast
    Private Const WM_DEVICECHANGE As Integer = &H219
    Private Const DBT_DEVICEARRIVAL As Integer = &H8000
    Private Const DBT_DEVICEREMOVECOMPLETE As Integer = &H8004
    Private Const DBT_DEVTYP_PORT As Integer = 3

    Private Shared ReadOnly WndProc As MethodInfo = GetType(Form).GetMethod("WndProc", BindingFlags.Instance Or BindingFlags.NonPublic)
    Private Shared watchThread As Thread

    Public Shared Sub Start()
        SyncLock WndProc
            If watchThread Is Nothing Then
                watchThread = New Thread(AddressOf Watch) With {.IsBackground = True}
                watchThread.Start()
            End If
        End SyncLock
    End Sub

    Private Shared Function PluggedPorts() As String()
        Return IO.Directory.GetFiles(".", "COM*.pnp").Select(Function(file) IO.Path.GetFileNameWithoutExtension(file)).ToArray()
    End Function

    Private Shared Sub Watch()
        Dim known = PluggedPorts()
        Do
            Thread.Sleep(100)
            Dim plugged = PluggedPorts()
            For Each port In plugged.Except(known)
                Broadcast(DBT_DEVICEARRIVAL, port)
            Next
            For Each port In known.Except(plugged)
                Broadcast(DBT_DEVICEREMOVECOMPLETE, port)
            Next
            known = plugged
        Loop
    End Sub

    Private Shared Sub Broadcast(eventType As Integer, port As String)
        For Each form In Application.OpenForms.Cast(Of Form)().ToArray()
            Try
                form.BeginInvoke(New MethodInvoker(Sub() Deliver(form, eventType, port)))
            Catch ex As InvalidOperationException
                ' The form closed meanwhile.
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Lays out a DEV_BROADCAST_PORT (size, device type, reserved, an eight-character name) for lParam.
    ''' </summary>
    Private Shared Sub Deliver(form As Form, eventType As Integer, port As String)
        Dim name = Text.Encoding.Unicode.GetBytes(port)
        Dim size = 12 + 16
        Dim lParam = Marshal.AllocHGlobal(size)
        Try
            Marshal.Copy(New Byte(size - 1) {}, 0, lParam, size)
            Marshal.WriteInt32(lParam, 0, size)
            Marshal.WriteInt32(lParam, 4, DBT_DEVTYP_PORT)
            Marshal.Copy(name, 0, lParam + 12, Math.Min(name.Length, 14))
            WndProc.Invoke(form, New Object() {Message.Create(form.Handle, WM_DEVICECHANGE, New IntPtr(eventType), lParam)})
        Finally
            Marshal.FreeHGlobal(lParam)
        End Try
    End Sub
End Class
