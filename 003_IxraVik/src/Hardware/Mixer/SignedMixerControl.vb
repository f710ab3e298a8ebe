' Wraps a mixer control whose details are one signed integer, reading and writing it through the
' mixer interop calls and exposing it either as a raw value or as a percentage of the control's
' bounds. The constructor copies the control, handle, handle type and channel count into the base
' fields, then loads the details once. GetDetails unmarshals the signed structure from the details
' buffer into signedDetails. The Value setter marshals that cached structure into a fresh
' unmanaged buffer for mixerSetControlDetails.
Imports System.Runtime.InteropServices

Namespace Hardware.Mixer
Public Class SignedMixerControl
    Inherits MixerControl

    Private signedDetails As MixerInterop.MIXERCONTROLDETAILS_SIGNED

    ''' <summary>
    ''' The base fields must be set before GetControlDetails runs, since the details call reads the
    ''' control, handle and handle type from them.
    ''' </summary>
    Friend Sub New(ByVal mixerControl As MixerInterop.MIXERCONTROL, ByVal mixerHandle As IntPtr, ByVal mixerHandleType As MixerFlags, ByVal nChannels As Integer)
        MyBase.mixerControl = mixerControl
        MyBase.mixerHandle = mixerHandle
        MyBase.mixerHandleType = mixerHandleType
        MyBase.nChannels = nChannels
        MyBase.mixerControlDetails = New MixerInterop.MIXERCONTROLDETAILS
        GetControlDetails()
    End Sub

    ''' <summary>
    ''' Reads from mixerControlDetails.paDetails rather than from its pDetails argument.
    ''' </summary>
    Protected Overrides Sub GetDetails(ByVal pDetails As IntPtr)
        signedDetails = DirectCast(Marshal.PtrToStructure(mixerControlDetails.paDetails, _
        GetType(MixerInterop.MIXERCONTROLDETAILS_SIGNED)), MixerInterop.MIXERCONTROLDETAILS_SIGNED)
    End Sub

    Public Property Value() As Integer
        Get
            ' The value is refreshed from the device on every read before the cached lValue is
            ' returned.
            GetControlDetails()
            Return Me.signedDetails.lValue
        End Get
        Set(ByVal newValue As Integer)
            Me.signedDetails.lValue = newValue
            ' A new buffer sized to the signed structure is allocated on each set and released in
            ' the Finally below.
            mixerControlDetails.paDetails = Marshal.AllocHGlobal(Marshal.SizeOf(Me.signedDetails))
            Marshal.StructureToPtr(Me.signedDetails, mixerControlDetails.paDetails, False)
            ' The buffer is freed also when the set fails and MmException.Try throws.
            Try
                MmException.[Try](MixerInterop.mixerSetControlDetails(mixerHandle, _
                  mixerControlDetails, MixerFlags.Mixer Or mixerHandleType), _
                  "mixerSetControlDetails")
            Finally
                Marshal.FreeHGlobal(mixerControlDetails.paDetails)
            End Try
        End Set
    End Property

    Public ReadOnly Property MinValue() As Integer
        Get
            Return Me.mixerControl.Bounds.minimum
        End Get
    End Property

    Public ReadOnly Property MaxValue() As Integer
        Get
            Return Me.mixerControl.Bounds.maximum
        End Get
    End Property

    Public Property Percent() As Double
        Get
            ' With bounds -100 to 100 and Value 50, this gives 100 * 150 / 200 = 75.
            Return (100.0 * (Value - MinValue)) / _
              (MaxValue - MinValue)
        End Get
        Set(ByVal newPercent As Double)
            ' 75 percent on bounds -100 to 100 gives -100 + 0.75 * 200 = 50; CInt rounds halves to
            ' even, so 12.5 becomes 12.
            Me.Value = CInt((MinValue + _
              (newPercent / 100.0) * (MaxValue - MinValue)))
        End Set
    End Property

    Public Overrides Function ToString() As String
        Return String.Format("{0} {1}%", _
          MyBase.ToString(), Percent)
    End Function

End Class

End Namespace
