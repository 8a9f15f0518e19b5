Option Explicit On
Option Strict On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class POIConnect
        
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
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Detector.POIConnect", GetType(POIConnect).Assembly)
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
        '''  Looks up a localized string similar to navigation device(s) found.
        '''</summary>
        Friend Shared ReadOnly Property DeviceFound() As String
            Get
                Return ResourceManager.GetString("DeviceFound", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to File not found:.
        '''</summary>
        Friend Shared ReadOnly Property FileNotFound() As String
            Get
                Return ResourceManager.GetString("FileNotFound", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to No device(s) detected. Please connect your device..
        '''</summary>
        Friend Shared ReadOnly Property NoDeviceDonnected() As String
            Get
                Return ResourceManager.GetString("NoDeviceDonnected", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to No device found.
        '''</summary>
        Friend Shared ReadOnly Property NoNavDeviceFound() As String
            Get
                Return ResourceManager.GetString("NoNavDeviceFound", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Searching for Active Sync devices:.
        '''</summary>
        Friend Shared ReadOnly Property SearchActiveSync() As String
            Get
                Return ResourceManager.GetString("SearchActiveSync", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to failed. The drive failed.
        '''</summary>
        Friend Shared ReadOnly Property SearchDriveFailed() As String
            Get
                Return ResourceManager.GetString("SearchDriveFailed", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to failed. The process is crashed.
        '''</summary>
        Friend Shared ReadOnly Property SearchingActiveSyncFailed() As String
            Get
                Return ResourceManager.GetString("SearchingActiveSyncFailed", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Searching drives:.
        '''</summary>
        Friend Shared ReadOnly Property SearchingDrive() As String
            Get
                Return ResourceManager.GetString("SearchingDrive", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to Skipped: This drive is not supported..
        '''</summary>
        Friend Shared ReadOnly Property SkippedDrive() As String
            Get
                Return ResourceManager.GetString("SkippedDrive", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
