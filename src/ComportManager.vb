' Finds serial ports that belong to matching USB devices, opens each one as a Comport, closes them
' when they disappear, and re-raises their connection, data and error events to the host form. The
' constructor, onDeviceChanged, RemovePort, ForceUpdatePorts and the EnableUsb setter all build an
' UpdatePortParams and start a background thread that runs UpdataThread. That thread holds
' syncCurrentPorts while it scans through WMI and changes CurrentComports. Events are sent through
' Invoke on the form passed to the constructor. Data events are the exception: they may be raised
' on the receive thread while _raiseReceivedEventInUIThread is False.
Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions
Imports System.Management
Imports System.Threading

Public Class ComportManager

    'Connected com ports //-----------------------------------------
    Private Class UpdatePortParams
        ''' <summary>
        ''' Chooses the path in UpdataThread. A forced update rescans and also closes ports that are
        ''' no longer found. bRemove without force closes only PortName. Otherwise the thread
        ''' rescans and opens new ports only.
        ''' </summary>
        Public bForceUpdate As Boolean = False
        Public bRemove As Boolean
        Public PortName As String
        Public Sub New(_bForceUpdate As Boolean, _bRemove As Boolean, _portName As String)
            bRemove = _bRemove
            bForceUpdate = _bForceUpdate
            PortName = _portName
        End Sub
    End Class

    Private Class ConnectedPort
        ''' <summary>
        ''' A port found by the scan: its COM name and how it was detected.
        ''' </summary>
        Public Port As String
        Public Type As PortType
        Public Sub New(_port As String, _type As PortType)
            Port = _port
            Type = _type
        End Sub
    End Class
    Private Class OpenedPort
        ''' <summary>
        ''' A port this manager has opened and holds in CurrentComports.
        ''' </summary>
        Public Com As Comport
        Public Type As PortType
        Public Sub New(_com As Comport, _type As PortType)
            Com = _com
            Type = _type
        End Sub
    End Class

    Public Event ReceivedEvent(sender As Object, e As ReceivedEventArgs)
    Public Event ConnectedEvent(sender As Object, e As ConnectionEventArgs)
    Public Event DisconnectedEvent(sender As Object, e As ConnectionEventArgs)
    Public Event ErrorEvent(sender As Object, e As ControlEventArgs)

    ''' <summary>
    ''' Holds OpenedPort items and is only changed inside SyncLock syncCurrentPorts in UpdataThread.
    ''' </summary>
    Private CurrentComports As New ArrayList()
    Private syncCurrentPorts As New Object
    Private _UserForm As Form
    Private _enableUsb As Boolean

    ''' <summary>
    ''' When True, ReceivedEvent is marshalled onto the form thread.
    ''' RaiseReceivedEventInDataReceivedContext clears it. A connect, a disconnect, an error or any
    ''' non-data received event sets it back to True.
    ''' </summary>
    Private _raiseReceivedEventInUIThread As Boolean

    ''' <summary>
    ''' Compared without regard to case against each PnP entity's ClassGuid.
    ''' </summary>
    Const Ports_GUID As String = "{4d36e978-e325-11ce-bfc1-08002be10318}"
    Const DBT_DEVTYP_PORT As UInteger = &H3

    ''' <summary>
    ''' All three substrings must appear in the first hardware ID for a USB port to be accepted.
    ''' </summary>
    Const MivanixVID As String = "VID_065A"
    Const MivanixPID_2D As String = "PID_A002"
    Const OPH_5000Rev As String = "REV_5000"


    <StructLayout(LayoutKind.Sequential)>
    Private Structure DEV_BROADCAST_HDR
        ''' <summary>
        ''' Common header read first from LParam to learn the device type before the longer port
        ''' structure is read.
        ''' </summary>
        Public dbcp_size As UInteger
        Public dbcp_devicetype As UInteger
        Public dbcp_reserved As UInteger
    End Structure

    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure DEV_BROADCAST_PORT
        Public dbcp_size As UInteger
        Public dbcp_devicetype As UInteger
        Public dbcp_reserved As UInteger
        ''' <summary>
        ''' The port name is read from a fixed inline buffer of 8 characters after the three header
        ''' fields.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=8)>
        Public dbcp_name As String
    End Structure

    Private Enum DevChangeEvent As UInteger
        ''' <summary>
        ''' Device-change codes taken from WParam; any other code is ignored.
        ''' </summary>
        DBT_DEVICEARRIVAL = &H8000
        DBT_DEVICEREMOVECOMPLETE = &H8004
    End Enum
    Public Enum PortType As Integer
        PORT_USB = 0
        PORT_BLUETOOTH = 1
    End Enum


    ''' <summary>
    ''' The form is the Invoke target for every event. The initial scan runs while _enableUsb is
    ''' still False, so it opens nothing unless EnableUsb was set before the thread ran.
    ''' </summary>
    Public Sub New(ByVal UserForm As Form)
        _UserForm = UserForm
        _raiseReceivedEventInUIThread = True
        UpdatePorts(New UpdatePortParams(False, False, ""))
    End Sub

    Public ReadOnly Property count As Integer
        Get
            Return CurrentComports.Count
        End Get
    End Property

    Public Property EnableUsb As Boolean
        Get
            Return _enableUsb
        End Get
        Set(value As Boolean)
            If _enableUsb <> value Then
                _enableUsb = value
                ForceUpdatePorts()
            End If

        End Set
    End Property

    ''' <summary>
    ''' Expects a device-change message whose WParam is the event code and whose LParam points to a
    ''' broadcast structure. An arrival triggers a full rescan that ignores the port name. A removal
    ''' closes only the named port.
    ''' </summary>
    Public Sub onDeviceChanged(ByRef m As Message)
        Dim DevChangeValue As DevChangeEvent = CType(CInt(m.WParam), DevChangeEvent)

        If ((DevChangeValue = DevChangeEvent.DBT_DEVICEARRIVAL) Or (DevChangeValue = DevChangeEvent.DBT_DEVICEREMOVECOMPLETE)) Then
            Dim dbc_hdr As DEV_BROADCAST_HDR = CType(Marshal.PtrToStructure(m.LParam, GetType(DEV_BROADCAST_HDR)), DEV_BROADCAST_HDR)
            If (dbc_hdr.dbcp_devicetype = DBT_DEVTYP_PORT) Then
                ' LParam is reinterpreted as the port structure only after the header confirms a
                ' port device.
                Dim Port As DEV_BROADCAST_PORT = CType(Marshal.PtrToStructure(m.LParam, GetType(DEV_BROADCAST_PORT)), DEV_BROADCAST_PORT)
                Dim bRemove As Boolean = False
                If DevChangeValue = DevChangeEvent.DBT_DEVICEREMOVECOMPLETE Then
                    bRemove = True
                End If
                UpdatePorts(New UpdatePortParams(False, bRemove, Port.dbcp_name))
            End If
        End If
        Return
    End Sub

    ''' <summary>
    ''' Closes the named port if it is open; no rescan is done and an unknown name does nothing.
    ''' </summary>
    Public Sub RemovePort(ByVal _portName As String)
        UpdatePorts(New UpdatePortParams(False, True, _portName))
    End Sub

    Public Sub ForceUpdatePorts()
        UpdatePorts(New UpdatePortParams(True, False, ""))
    End Sub



    ''' <summary>
    ''' Each request runs on its own thread. The lock serialises them, but the order in which
    ''' waiting threads get the lock is not guaranteed.
    ''' </summary>
    Private Sub UpdatePorts(param As UpdatePortParams)
        Dim updatethread As New Thread(AddressOf UpdataThread)

        updatethread.Priority = ThreadPriority.AboveNormal
        updatethread.Start(param)
    End Sub

    Private Sub UpdataThread(param As UpdatePortParams)

        SyncLock (syncCurrentPorts)
            ' A forced request takes the scan path even if bRemove is also True.
            If param.bRemove = False Or param.bForceUpdate Then
                Dim ports As ArrayList = SearchScannerPorts()


                ' Each scanned port is looked up by name among the opened ports, so ports already
                ' open are left alone.
                For Each port As ConnectedPort In ports
                    Dim isOpened As Boolean = False

                    For Each openedport As OpenedPort In CurrentComports
                        If (port.Port = openedport.Com.portName) Then
                            isOpened = True
                            Exit For
                        End If
                    Next

                    If (isOpened = False) Then
                        ' If opening fails, the port is not added and no event is raised. It stays
                        ' out of the list, so the next scan tries it again.
                        Try
                            Dim comport As New Comport(port.Port)

                            AddHandler comport._ReceivedEvent, AddressOf Comport_ReceivedEvent
                            AddHandler comport._ErrorEvent, AddressOf Comport_ErrorEvent

                            comport.Open()

                            Dim OpenedComport As New OpenedPort(comport, port.Type)
                            CurrentComports.Add(OpenedComport)

                            ' Invoke waits for the form thread to run the Connected handlers, so
                            ' the lock stays held until they return.
                            ComportManager_ConnectedEvent(New ConnectionEventArgs(comport, port.Port))

                        Catch ex As Exception
                            'open error
                        End Try

                    End If
                Next

                If (param.bForceUpdate = True) Then
                    ' The loop walks backwards so RemoveAt(i) shifts only items already visited.
                    ' With three items, removing index 2 and then 1 leaves index 0 valid.
                    For i As Int32 = CurrentComports.Count - 1 To 0 Step -1
                        Dim portinfo As OpenedPort = CurrentComports.Item(i)
                        Dim isExist As Boolean = False
                        For Each port As ConnectedPort In ports
                            If (port.Port = portinfo.Com.portName) Then
                                isExist = True
                                Exit For
                            End If
                        Next

                        If (isExist = False) Then
                            RemoveHandler portinfo.Com._ReceivedEvent, AddressOf Comport_ReceivedEvent
                            RemoveHandler portinfo.Com._ErrorEvent, AddressOf Comport_ErrorEvent
                            portinfo.Com.Close()
                            ComportManager_DisconnectedEvent(New ConnectionEventArgs(portinfo.Com, portinfo.Com.portName))
                            CurrentComports.RemoveAt(i)
                        End If

                    Next
                End If

            Else
                'remove com port
                For Each opencom As OpenedPort In CurrentComports
                    ' Only the first opened port with a matching name is closed.
                    If (opencom.Com.portName = param.PortName) Then

                        RemoveHandler opencom.Com._ReceivedEvent, AddressOf Comport_ReceivedEvent
                        RemoveHandler opencom.Com._ErrorEvent, AddressOf Comport_ErrorEvent
                        opencom.Com.Close()
                        CurrentComports.Remove(opencom)
                        ComportManager_DisconnectedEvent(New ConnectionEventArgs(opencom.Com, opencom.Com.portName))

                        ' The loop must stop right after Remove, because going on with a For Each
                        ' over an ArrayList that has changed throws.
                        Exit For
                    End If
                Next
            End If
        End SyncLock

        End Sub

    ''' <summary>
    ''' Enumerates every Win32_PnPEntity and keeps those in the Ports_GUID class whose Name holds a
    ''' COM token. When EnableUsb is set, the first HardwareID must also start with "USB" and
    ''' contain all three ID constants. For example, a Name of "USB Serial Device (COM5)" gives
    ''' "COM5". Only PORT_USB entries are produced here.
    ''' </summary>
    Private Function SearchScannerPorts() As ArrayList
        ' Takes the first "COM" followed by digits in the device name.
        Dim regex As New Regex("(COM\d+)")


        Dim ports As New ArrayList()

        Dim usbname As String


        Dim mgmtc As New ManagementClass("Win32_PnPEntity")
        Dim instances = mgmtc.GetInstances()

        For Each instance As ManagementObject In instances
            Dim classGuid As String = CStr(instance("ClassGuid"))
            If (classGuid IsNot Nothing) Then
                If (classGuid.Equals(Ports_GUID, StringComparison.InvariantCultureIgnoreCase)) Then
                    Dim hwID() As String = CType(instance("HardwareID"), String())

                    usbname = ""
                    Dim nametext As String = CStr(instance("Name"))
                    If (nametext IsNot Nothing) Then
                        Dim match As Match = regex.Match(nametext)
                        If (match.Success) Then
                            usbname = match.Value
                        End If
                    End If


                    ' Entries without a COM name or without hardware IDs are skipped.
                    If usbname <> "" And hwID IsNot Nothing Then
                        If ((EnableUsb And hwID(0).StartsWith("USB")) AndAlso (hwID(0).Contains(MivanixVID) And hwID(0).Contains(MivanixPID_2D) And hwID(0).Contains(OPH_5000Rev))) Then
                            ports.Add(New ConnectedPort(usbname, PortType.PORT_USB))
                        End If
                    End If
                End If
            End If
            ' Each WMI object is disposed right after it is checked, whether it matched or not.
            instance.Dispose()
        Next
        instances.Dispose()
        mgmtc.Dispose()

        Return ports
    End Function

    ''' <summary>
    ''' Generic delegate so that one args object can be passed through Control.Invoke.
    ''' </summary>
    Private Delegate Sub delegateEventInUiThread(Of T)(e As T)

    ''' <summary>
    ''' Data events are raised directly on the receiving thread until the next connect, disconnect,
    ''' error or non-data event turns UI-thread mode back on.
    ''' </summary>
    Public Sub RaiseReceivedEventInDataReceivedContext()
        _raiseReceivedEventInUIThread = False
    End Sub

    Private Sub ComportManager_ConnectedEvent(e As ConnectionEventArgs)
        _raiseReceivedEventInUIThread = True
        _UserForm.Invoke(New delegateEventInUiThread(Of ConnectionEventArgs)(AddressOf ConnectedEventInUiThread), e)
    End Sub
    Private Sub ConnectedEventInUiThread(e As ConnectionEventArgs)
        RaiseEvent ConnectedEvent(Me, e)

        If Form1.showLogWindow Then
            ' "hh" is a 12-hour clock with no AM/PM marker.
            Form3.TextBox1.Text &= Now.ToString("hh:mm:ss.fff : ") & e.Port.portName & " : Connected" & vbNewLine
        End If

    End Sub
    Private Sub ComportManager_DisconnectedEvent(e As ConnectionEventArgs)
        _raiseReceivedEventInUIThread = True
        _UserForm.Invoke(New delegateEventInUiThread(Of ConnectionEventArgs)(AddressOf DisconnectedEventInUiThread), e)
    End Sub
    Private Sub DisconnectedEventInUiThread(e As ConnectionEventArgs)
        RaiseEvent DisconnectedEvent(Me, e)

        If Form1.showLogWindow Then
            Form3.TextBox1.Text &= Now.ToString("hh:mm:ss.fff : ") & e.Port.portName & " : Disconnected" & vbNewLine
        End If

    End Sub
    Private Sub Comport_ReceivedEvent(ByVal e As ReceivedEventArgs)

        ' A non-data event returns the manager to UI-thread mode before it is dispatched, so this
        ' event and the data events after it go through Invoke.
        If e.EventType <> Comport.receivedEventType.DataEvent Then
            _raiseReceivedEventInUIThread = True
        End If


        If _raiseReceivedEventInUIThread Then
            _UserForm.Invoke(New delegateEventInUiThread(Of ReceivedEventArgs)(AddressOf ReceivedEventInUiThread), e)
        Else
            RaiseEvent ReceivedEvent(Me, e)
        End If
    End Sub

    Private Sub ReceivedEventInUiThread(e As ReceivedEventArgs)
        RaiseEvent ReceivedEvent(Me, e)
    End Sub
    Private Sub Comport_ErrorEvent(e As ControlEventArgs)
        ' An error also returns received events to UI-thread mode.
        _raiseReceivedEventInUIThread = True
        _UserForm.Invoke(New delegateEventInUiThread(Of ControlEventArgs)(AddressOf ErrorEventInUiThread), e)
    End Sub
    Private Sub ErrorEventInUiThread(e As ControlEventArgs)
        RaiseEvent ErrorEvent(Me, e)

        If Form1.showLogWindow Then
            Form3.TextBox1.Text &= e.Port.portName & ":Error" & vbNewLine
        End If

    End Sub
End Class

''' <summary>
''' Carries the Comport together with the port name passed at creation; every caller shown passes
''' the Comport's own portName.
''' </summary>
Public Class ConnectionEventArgs
    Inherits EventArgs
    Public PortName As String
    Public Port As Comport
    Public Sub New(ByVal _port As Comport, ByVal _portName As String)
        Port = _port
        PortName = _portName
    End Sub
End Class
