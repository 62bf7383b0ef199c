Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Friend Class Resource1
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
        Friend Sub New()
            MyBase.New
        End Sub
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("CloneBridge.Resource1", GetType(Resource1).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to &lt;!DOCTYPE html&gt;
        '''&lt;html&gt;
        '''  &lt;head&gt;
        '''    &lt;meta charset=&quot;utf-8&quot;&gt;
        '''    &lt;meta http-equiv=&quot;X-UA-Compatible&quot; content=&quot;IE=edge&quot;&gt;
        '''    &lt;meta name=&quot;viewport&quot; content=&quot;width=device-width, minimum-scale=1.0, initial-scale=1.0, user-scalable=yes&quot;&gt;
        '''    &lt;title&gt;&lt;/title&gt;
        '''      &lt;script type=&quot;text/javascript&quot;&gt;
        '''        function showLicense(variableName) {
        '''            var x = document.getElementById(variableName);
        '''            if (x.style.display === &quot;none&quot;) {
        '''                x.style.display = &quot;block&quot;;
        '''            } else {
        '''            [rest of string was truncated]&quot;;.
        '''        </summary>
        Friend Shared ReadOnly Property FileLicenseHtml() As String
            Get
                Return ResourceManager.GetString("FileLicenseHtml", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Cloning failed.
        '''</summary>
        Friend Shared ReadOnly Property MsgCloningFailed() As String
            Get
                Return ResourceManager.GetString("MsgCloningFailed", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Cloning in progress...
        '''</summary>
        Friend Shared ReadOnly Property MsgCloningInProgress() As String
            Get
                Return ResourceManager.GetString("MsgCloningInProgress", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Cloning succeeded.
        '''</summary>
        Friend Shared ReadOnly Property MsgCloningSucceeded() As String
            Get
                Return ResourceManager.GetString("MsgCloningSucceeded", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to COM error with the master device.
        '''</summary>
        Friend Shared ReadOnly Property MsgComErrorWithMaster() As String
            Get
                Return ResourceManager.GetString("MsgComErrorWithMaster", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to COM error with the target device.
        '''</summary>
        Friend Shared ReadOnly Property MsgComErrorWithTarget() As String
            Get
                Return ResourceManager.GetString("MsgComErrorWithTarget", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Connect USB cable to the master device..
        '''</summary>
        Friend Shared ReadOnly Property MsgConnectUsbCable() As String
            Get
                Return ResourceManager.GetString("MsgConnectUsbCable", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Connect USB cable to the target device..
        '''</summary>
        Friend Shared ReadOnly Property MsgConnectUsbCableWithTargetDevice() As String
            Get
                Return ResourceManager.GetString("MsgConnectUsbCableWithTargetDevice", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Scan the QR code by the master device..
        '''</summary>
        Friend Shared ReadOnly Property MsgScanQRbyMasterDevice() As String
            Get
                Return ResourceManager.GetString("MsgScanQRbyMasterDevice", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Scan the QR code by the target device..
        '''</summary>
        Friend Shared ReadOnly Property MsgScanQRbyTargetDevice() As String
            Get
                Return ResourceManager.GetString("MsgScanQRbyTargetDevice", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Timeout error. Please try again..
        '''</summary>
        Friend Shared ReadOnly Property MsgTimeoutError() As String
            Get
                Return ResourceManager.GetString("MsgTimeoutError", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
