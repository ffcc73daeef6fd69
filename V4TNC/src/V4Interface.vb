' Declares the state of a Windows Forms form that works with DirectSound. The fields cover sound
' capture and playback devices and buffers, capture-position notifications signalled through an
' auto-reset event and a thread, bitmaps and graphics for constellation and spectrum displays, and
' counters, sums and timestamps. The form also imports the GDI BitBlt call. The only behaviour
' shown is Dispose, which releases the designer component container and then runs the base form's
' cleanup.
Imports Microsoft.DirectX.DirectSound
Imports System.Threading
Imports System.IO.Ports
Imports V4_TNC.V4Common

Imports System.Windows.Forms
Imports Microsoft.Win32.SafeHandles
Imports System.Security.Permissions
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports Microsoft.VisualBasic
Imports System.Threading.Thread
Imports Microsoft.VisualBasic.ControlChars

#Const Calibrate = 0


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class V4Interface
    Inherits System.Windows.Forms.Form

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Private bytWaveData() As Byte
    Private dttLastSoundCardCapture As Date
    Private dttStartWaveStreamPlay As Date
    Public dttStartPlaySoundStream As Date
    ''' <summary>
    ''' Until they are assigned, these Boolean fields start as False, and the Date fields nearby
    ''' start as Date.MinValue.
    ''' </summary>
    Private blnCaptureOK As Boolean
    Private blnFormClosing As Boolean
    Private blnUseFiles As Boolean
    Private blnEnableCaptureRestart As Boolean
    Private blnInWaitThread As Boolean
    Private blnLastVisible As Boolean
    Private blnClosing As Boolean
    Private blnSaveFullDuplex As Boolean
    Private blnSquelchClick As Boolean
    Private blnSquelchWheel As Boolean
    Private blnLatencyCalculated As Boolean
    Private blnPlayingTwoTone As Boolean
    Private blnWasSpectrum As Boolean

    ''' <summary>
    ''' If RaiseEvent is used on this event while it has no handlers attached, nothing happens and
    ''' no error is raised.
    ''' </summary>
    Public Event WMPlaySound As WMPlaySoundEventHandler

    Private bmpConstellation As Bitmap
    Private bmpSpectrum As Bitmap
    Private bmpNewSpectrum As Bitmap
    Private graConstellation As Graphics
    Private graFrequency As Graphics
    Private intCaptureBufferSize As Integer
    Private intNextCaptureOffset As Integer
    Private intNotifySize As Integer
    Private intOffset As Integer
    Private intOneMinuteThroughput As Integer
    Private intTCPport As Integer
    Private intWaveDataPtr As Integer
    Private intWaterfallRow As Integer
    Private intTextPointer As Integer
    Private intLoopCount As Integer
    Private intPTTOnCount As Integer
    Private intPTTOffCount As Integer
    Private intPollTickCount As Integer
    Private dttLastRCVFrameDisplay As Date
    Private blnRcvFrameBlanked As Boolean
    Private dblPTTOnLevelSum As Double
    Private dblPTTOffLevelSum As Double
    ''' <summary>
    ''' As a Const, this count is fixed at compile time and cannot change at run time.
    ''' </summary>
    Private Const intNUMBERRECORDNOTIFICATIONS As Integer = 32
    ''' <summary>
    ''' These lock objects are declared without New, so each one stays Nothing until it is assigned.
    ''' A SyncLock on Nothing throws at run time.
    ''' </summary>
    Private objProcessNewDataLock As Object
    Private objCodecLock As Object
    Private objVBViterbi As Viterbi
    Private objEncoder As V4EncodeDecode
    Private objRH As RegistrationHelper
    Private bufPlayback As SecondaryBuffer
    Private cllCaptureDevices As CaptureDevicesCollection
    Private cllPlaybackDevices As DevicesCollection
    Private devCaptureDevice As Capture
    Private devSelectedPlaybackDevice As Device
    Private objApplicationNotify As Notify
    Private objCapture As CaptureBuffer
    Private objCaptureDeviceGuid As Guid
    ''' <summary>
    ''' An AutoResetEvent releases one waiting thread for each Set and then resets itself, so each
    ''' signal wakes only one wait.
    ''' </summary>
    Private objNotificationEvent As AutoResetEvent
    Private objPlayback As SecondaryBuffer
    Private stcPositionNotify() As BufferPositionNotify
    Private stcSCFormat As WaveFormat
    Private strTextToSend As String
    Private strModePriorToTest As String
    Private thrNotify As Thread

    ''' <summary>
    ''' The handles passed here are GDI device contexts, and dwRop selects the raster operation. The
    ''' function returns False when the copy fails.
    ''' </summary>
    Public Declare Function BitBlt Lib "gdi32" ( _
      ByVal hDestDC As IntPtr, ByVal x As Integer, ByVal y As Integer, _
      ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hSrcDC As IntPtr, _
      ByVal xSrc As Integer, ByVal ySrc As Integer, _
      ByVal dwRop As Integer) As Boolean

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Try/Finally makes sure the base form's disposal still runs if disposing the
        ' container throws.
        Try
            ' The container is disposed only on an explicit Dispose call, where disposing is True.
            ' On the finalizer path, only the base class cleanup runs.
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub
End Class
