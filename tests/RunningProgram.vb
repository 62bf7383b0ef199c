Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs Form1 as the program does, on a UI thread of its own with a message loop, and reads what
''' it shows.
''' </summary>
Friend Class RunningProgram
    Implements IDisposable

    Public Form As Form1
    Private ReadOnly uiThread As Thread
    Private ReadOnly shown As New ManualResetEventSlim

    Public Sub New()
        uiThread = New Thread(Sub()
                                  Form = New Form1()
                                  AddHandler Form.Shown, Sub() shown.Set()
                                  Application.Run(Form)
                              End Sub)
        uiThread.SetApartmentState(ApartmentState.STA)
        uiThread.IsBackground = True
        uiThread.Start()
    End Sub

    ''' <summary>
    ''' Starts the program; a licence agreement that opens first is accepted as a user would.
    ''' </summary>
    Public Shared Function Start() As RunningProgram
        Dim program As New RunningProgram()
        Dim licence = program.WaitShownOrLicence()
        If licence IsNot Nothing Then
            OnUi(licence, Sub()
                              licence.RB_Agree.Checked = True
                              licence.BT_Continue.PerformClick()
                          End Sub)
            WaitUntil(Function() program.shown.IsSet)
        End If
        Return program
    End Function

    ''' <summary>
    ''' Nothing once the main window shows, or the licence agreement that opened first.
    ''' </summary>
    Public Function WaitShownOrLicence() As Form2
        WaitUntil(Function() shown.IsSet OrElse OpenForm(Of Form2)() IsNot Nothing)
        Return OpenForm(Of Form2)()
    End Function

    Public Function Closed() As Boolean
        Return uiThread.Join(5000)
    End Function

    Public Shared Function OpenForm(Of T As Form)() As T
        Return Application.OpenForms.OfType(Of T)().FirstOrDefault()
    End Function

    Public Shared Sub OnUi(control As Control, action As Action)
        control.Invoke(action)
    End Sub

    Public Shared Sub Click(control As Control)
        OnUi(control, Sub() GetType(Control).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(control, New Object() {EventArgs.Empty}))
    End Sub

    Public Shared Sub WaitUntil(condition As Func(Of Boolean), Optional seconds As Integer = 10)
        Dim deadline = DateTime.Now.AddSeconds(seconds)
        Do Until condition()
            Assert.True(DateTime.Now < deadline, "timed out")
            Thread.Sleep(50)
        Loop
    End Sub

    ''' <summary>
    ''' What a scanner's camera reads from the QR code in the picture box.
    ''' </summary>
    Public Shared Function ReadQR(box As PictureBox) As String
        Dim image = TryCast(box.Image, Bitmap)
        If image Is Nothing OrElse Not box.Visible Then Return ""
        Dim reader As New ZXing.BarcodeReader()
        reader.Options.PureBarcode = True
        Return If(reader.Decode(image)?.Text, "")
    End Function

    ''' <summary>
    ''' The text of the error dialog once it is open.
    ''' </summary>
    Public Shared Function ErrorDialogText() As String
        Dim dialog As Form = Nothing
        WaitUntil(Function()
                      dialog = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Text = "CloneBridge Error")
                      Return dialog IsNot Nothing
                  End Function)
        Dim text = CStr(dialog.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(dialog))
        OnUi(dialog, Sub() dialog.Close())
        Return text
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If uiThread.IsAlive Then OnUi(Form, Sub() Form.Close())
        Assert.True(Closed())
    End Sub
End Class

''' <summary>
''' A ScannerDevice plugged in for a test, keeping what it prints.
''' </summary>
Friend Class Scanner
    Inherits ScannerDevice
    Implements IDisposable

    Private ReadOnly lines As New List(Of String)

    Public Sub New(portName As String, Optional hardwareID As String = Nothing)
        MyBase.New(portName, hardwareID:=hardwareID)
        AddHandler Printed, Sub(line)
                                SyncLock lines
                                    lines.Add(line)
                                End SyncLock
                            End Sub
        Plug()
    End Sub

    Public Function Count(line As String) As Integer
        SyncLock lines
            Return lines.Where(Function(l) l = line).Count()
        End SyncLock
    End Function

    Public Sub WaitFor(line As String, Optional times As Integer = 1)
        RunningProgram.WaitUntil(Function() Count(line) >= times)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Unplug()
    End Sub
End Class
