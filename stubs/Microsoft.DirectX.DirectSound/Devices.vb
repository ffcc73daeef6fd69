' STAND-IN: not Managed DirectX. A virtual sound card for V4 TNC and V4 Chat, with only the members
' they call. Each side has a primary driver and one named device; every one of them plays into, and
' captures from, the same "air" (see Air.vb).

Public Enum CooperativeLevel
    Priority = 2
End Enum

<Flags>
Public Enum BufferDescriptionFlags
    ControlVolume = &H80
    GlobalFocus = &H8000
End Enum

Public Enum BufferPlayFlags
    [Default] = 0
End Enum

Public Enum LockFlag
    None = 0
End Enum

Public Enum WaveFormatTag As Short
    Pcm = 1
End Enum

Public Structure DeviceInformation
    Public Description As String
    Public DriverGuid As Guid

    Friend Sub New(ByVal strDescription As String, ByVal objGuid As Guid)
        Description = strDescription
        DriverGuid = objGuid
    End Sub
End Structure

''' <summary>
''' The playback devices.
''' </summary>
Public Class DevicesCollection
    Implements IEnumerable

    Private ReadOnly lstDevices As New List(Of DeviceInformation)

    Public Sub New()
        Me.New("Primary Sound Driver", "Virtual Air Playback", New Guid("0d5b3c2e-7a41-4c8e-9f10-3e6a4b2c11a1"))
    End Sub

    Friend Sub New(ByVal strPrimary As String, ByVal strNamed As String, ByVal objNamedGuid As Guid)
        lstDevices.Add(New DeviceInformation(strPrimary, Guid.Empty))
        lstDevices.Add(New DeviceInformation(strNamed, objNamedGuid))
    End Sub

    Public ReadOnly Property Count As Integer
        Get
            Return lstDevices.Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal intIndex As Integer) As DeviceInformation
        Get
            Return lstDevices(intIndex)
        End Get
    End Property

    ''' <summary>
    ''' Every For Each starts at the first device, so there is no position to rewind.
    ''' </summary>
    Public Sub Reset()
    End Sub

    Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return lstDevices.GetEnumerator
    End Function
End Class

''' <summary>
''' The capture devices.
''' </summary>
Public Class CaptureDevicesCollection
    Inherits DevicesCollection

    Public Sub New()
        MyBase.New("Primary Sound Capture Driver", "Virtual Air Capture", New Guid("0d5b3c2e-7a41-4c8e-9f10-3e6a4b2c11c1"))
    End Sub
End Class

''' <summary>
''' A playback device. Every device plays into the same air, so it holds no state.
''' </summary>
Public Class Device
    Implements IDisposable

    Public Sub New()
    End Sub

    Public Sub New(ByVal objDriverGuid As Guid)
    End Sub

    ''' <summary>
    ''' The air is shared by every process, so there is nothing to cooperate over.
    ''' </summary>
    Public Sub SetCooperativeLevel(ByVal objOwner As IntPtr, ByVal enmLevel As CooperativeLevel)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

''' <summary>
''' A capture device. Every device hears the same air, so it holds no state.
''' </summary>
Public Class Capture
    Implements IDisposable

    Public Sub New(ByVal objDriverGuid As Guid)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class
