' Stand-in for DirectShowLib's DsDevice: the audio renderers of this machine. There is no Windows
' device list: the names come from the setting DSHOW_AUDIO_RENDERERS (an environment variable,
' names separated by ";"), else the two defaults of Windows' list, "Default DirectSound Device"
' and "Default WaveOut Device". A device's path is the category's moniker prefix and its name;
' binding its moniker gives a renderer filter.
Imports System.Runtime.InteropServices.ComTypes

Public Class DsDevice
    Public ReadOnly Property Name As String
    Public ReadOnly Property DevicePath As String
    Public ReadOnly Property Mon As DeviceMoniker

    Private Sub New(ByVal Name As String)
        Me.Name = Name
        DevicePath = "@device:cm:{" & FilterCategory.AudioRendererCategory.ToString().ToUpper() & "}\" & Name
        Mon = New DeviceMoniker(DevicePath)
    End Sub

    Public Shared Function GetDevicesOfCat(ByVal FilterCategory As Guid) As DsDevice()
        If FilterCategory <> DirectShowLib.FilterCategory.AudioRendererCategory Then Return {}
        Dim Names As String = Environment.GetEnvironmentVariable("DSHOW_AUDIO_RENDERERS")
        If String.IsNullOrEmpty(Names) Then Names = "Default DirectSound Device;Default WaveOut Device"
        Return Names.Split(";"c).Select(Function(Device) New DsDevice(Device.Trim())).ToArray()
    End Function

    Public Class DeviceMoniker
        Private ReadOnly DevicePath As String

        Friend Sub New(ByVal DevicePath As String)
            Me.DevicePath = DevicePath
        End Sub

        ''' <summary>
        ''' Creates the device's renderer filter when asked for an IBaseFilter.
        ''' </summary>
        Public Sub BindToObject(ByVal pbc As IBindCtx, ByVal pmkToLeft As IMoniker, ByRef riidResult As Guid, ByRef ppvResult As Object)
            ppvResult = If(riidResult = GetType(IBaseFilter).GUID, New AudioRenderer(DevicePath), Nothing)
        End Sub
    End Class

    Private Class AudioRenderer
        Implements IBaseFilter
        Public ReadOnly DevicePath As String

        Public Sub New(ByVal DevicePath As String)
            Me.DevicePath = DevicePath
        End Sub
    End Class
End Class
