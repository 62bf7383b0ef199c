' Stand-in for Windows' WMI (System.Management) where the build is not on Windows: the instances of
' Win32_PnPEntity are the plugged devices, one COMn.pnp file each in the current folder, holding one
' key=value line per property (HardwareID may repeat).
Namespace Global.System.Management

    Public Class ManagementClass
        Implements IDisposable

        Public Sub New(path As String)
            ' The device-change broadcast starts with the first look at the plugged devices.
            Global.CloneBridge.DeviceChangeBroadcast.Start()
        End Sub

        Public Function GetInstances() As ManagementObjectCollection
            Dim instances As New ManagementObjectCollection
            For Each file In IO.Directory.GetFiles(".", "COM*.pnp")
                Try
                    instances.Add(New ManagementObject(IO.File.ReadAllLines(file)))
                Catch ex As IO.IOException
                    ' Unplugged while being read.
                End Try
            Next
            Return instances
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' Holds no resources: the files are read whole by GetInstances.
    ''' </summary>
    Public Class ManagementObjectCollection
        Inherits List(Of ManagementObject)
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class ManagementObject
        Implements IDisposable

        Private ReadOnly _properties As New Dictionary(Of String, Object)

        Friend Sub New(lines As String())
            For Each entry In lines.Select(Function(line) line.Split(New Char() {"="c}, 2)).GroupBy(Function(pair) pair(0))
                Dim values = entry.Select(Function(pair) pair(1)).ToArray()
                _properties(entry.Key) = If(entry.Key = "HardwareID", CObj(values), values(0))
            Next
        End Sub

        Default Public ReadOnly Property Item(name As String) As Object
            Get
                Dim value As Object = Nothing
                _properties.TryGetValue(name, value)
                Return value
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace
