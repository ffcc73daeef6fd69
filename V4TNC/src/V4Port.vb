' V4Port gives an outside program a TCP host interface to the virtual TNC, using two IPWorks
' daemons: a control port for text commands and a data port, one number higher, for raw payload
' bytes. A control client connecting opens the data listener and lets a data client in; a control
' client leaving shuts the data side down again. Each control line goes through
' ParseInboundCommand, which reads or changes shared settings and state, calls into the
' V4Interface, and answers through SendCommand, ending with a "CMD" prompt. Bytes from the data
' client go to V4Interface.DataToSend, and SendData carries bytes back to that client. UI changes
' are not made here but queued as Status objects on queTNCStatus.
#Region " Imports "

Imports System
Imports System.IO
Imports System.IO.Ports
Imports System.ComponentModel
Imports nsoftware.IPWorks
Imports System.Net.Sockets
Imports System.Data.OleDb

#End Region

'================================================================================================================================================
Public Class V4Port

#Region " Modular Variables "

    ''' <summary>
    ''' Daemon for the command port; its replies go only to the connection held in
    ''' strTCPControlConnectionID.
    ''' </summary>
    WithEvents objTCPControl As New Ipdaemon
    ''' <summary>
    ''' Daemon for the payload port, which listens only while a control client is logged in.
    ''' </summary>
    WithEvents objTCPData As New Ipdaemon
    ''' <summary>
    ''' Empty means no control client, and SendCommand then sends nothing.
    ''' </summary>
    Dim strTCPControlConnectionID As String = ""
    ''' <summary>
    ''' Empty means no data client, and SendData then drops its bytes.
    ''' </summary>
    Dim strTCPDataConnectionID As String = ""
    Dim objVirtualTNC As V4Interface
    ''' <summary>
    ''' Gates data connection requests: set when a control client connects and cleared when it
    ''' leaves.
    ''' </summary>
    Dim blnLoginComplete As Boolean = False

#End Region

#Region " Constructor "

    ''' <summary>
    ''' Only the control daemon starts listening here; the data daemon is set up but its listening
    ''' is turned on in objTCPControl_OnConnected.
    ''' </summary>
    Public Sub New(ByVal objInterface As V4Interface)

        objVirtualTNC = objInterface
        ' A control port of 8500 puts the data port at 8501, so both ports must be free.
        objTCPControl.LocalPort = V4CB.TCPControlPort
        ' Only the control side gets a CR line ending, so control traffic is handled as text lines
        ' while the data side passes bytes as they come.
        objTCPControl.DefaultEOL = vbCr
        objTCPData.LocalPort = V4CB.TCPControlPort + 1
        objTCPControl.KeepAlive = True
        objTCPData.KeepAlive = True
        objTCPControl.Linger = True
        objTCPData.Linger = True
        objTCPControl.Listening = True

    End Sub

#End Region

#Region " TCP Control Events "

    ''' <summary>
    ''' A new control client takes over the session: any open data client is dropped, so the data
    ''' client must reconnect after the control client.
    ''' </summary>
    Private Sub objTCPControl_OnConnected(ByVal sender As Object, ByVal e As nsoftware.IPWorks.IpdaemonConnectedEventArgs) Handles objTCPControl.OnConnected

        If Not strTCPDataConnectionID = "" Then objTCPData.Disconnect(strTCPDataConnectionID)
        strTCPControlConnectionID = e.ConnectionId
        ' Set before the data daemon starts listening, so the first data connection request is
        ' accepted.
        blnLoginComplete = True
        objTCPData.Listening = True
        objTCPData.DoEvents()

        ' The first prompt tells the new client the TNC is ready for commands.
        SendCommand("CMD")
        Dim objStatus As New Status
        ' Green on lblTCP marks a control client as connected; the change is queued, not applied
        ' here.
        objStatus.BackColor = Color.LightGreen
        objStatus.ControlName = "lblTCP"
        queTNCStatus.Enqueue(objStatus)

    End Sub

    Private Sub objTCPControl_OnDataIn(ByVal sender As Object, ByVal e As nsoftware.IPWorks.IpdaemonDataInEventArgs) Handles objTCPControl.OnDataIn

        ' Stripping LF and trimming lets clients end lines with either CR or CR-LF.
        ParseInboundCommand(e.Text.Replace(vbLf, "").Trim)

    End Sub

    Private Sub objTCPControl_OnDisconnected(ByVal sender As Object, ByVal e As nsoftware.IPWorks.IpdaemonDisconnectedEventArgs) Handles objTCPControl.OnDisconnected

        ' An earlier control client leaving does not end the session of the current one.
        If e.ConnectionId <> strTCPControlConnectionID Then Exit Sub
        ' Clearing the ID stops SendCommand from writing to a closed connection.
        strTCPControlConnectionID = ""
        ' Linger is turned off first so the Shutdown that follows closes the data sockets at once
        ' instead of waiting for unsent data.
        objTCPData.Linger = False
        objTCPData.Shutdown()
        ' From here on, data connection requests are refused until a control client connects
        ' again.
        blnLoginComplete = False
        Dim objStatus As New Status
        objStatus.BackColor = Color.LightSalmon
        objStatus.ControlName = "lblTCP"
        queTNCStatus.Enqueue(objStatus)

    End Sub

    ''' <summary>
    ''' Errors are only logged; connection IDs and login state stay as they are.
    ''' </summary>
    Private Sub objTCPControl_OnError(ByVal sender As Object, ByVal e As nsoftware.IPWorks.IpdaemonErrorEventArgs) Handles objTCPControl.OnError
        V4Logs.Exception("[objTCPControl_OnError] Err: " & e.ErrorCode.ToString & "/" & e.Description)
    End Sub

#End Region

#Region " TCP Data Events "

    ''' <summary>
    ''' Only one data client is kept: an earlier one is disconnected before the new ID is stored.
    ''' </summary>
    Private Sub objTCPData_OnConnected(ByVal sender As Object, ByVal e As nsoftware.IPWorks.IpdaemonConnectedEventArgs) Handles objTCPData.OnConnected

        If Not strTCPDataConnectionID = "" Then objTCPData.Disconnect(strTCPDataConnectionID)
        strTCPDataConnectionID = e.ConnectionId
        ' The prompt goes out on the control connection, since SendCommand writes only there.
        SendCommand("CMD")

    End Sub

    Private Sub objTCPData_OnConnectionRequest(ByVal sender As Object, ByVal e As nsoftware.IPWorks.IpdaemonConnectionRequestEventArgs) Handles objTCPData.OnConnectionRequest

        ' Data clients are refused unless a control client is connected.
        e.Accept = blnLoginComplete

    End Sub

    Private Sub objTCPData_OnDataIn(ByVal sender As Object, ByVal e As nsoftware.IPWorks.IpdaemonDataInEventArgs) Handles objTCPData.OnDataIn

        ' The raw bytes are passed on unchanged, with no line framing or text conversion.
        V4Interface.DataToSend(e.TextB)

    End Sub

    Private Sub objTCPData_OnDisconnected(ByVal sender As Object, ByVal e As nsoftware.IPWorks.IpdaemonDisconnectedEventArgs) Handles objTCPData.OnDisconnected

        ' Clearing the ID makes SendData drop later bytes instead of sending to a closed
        ' connection.
        strTCPDataConnectionID = ""

    End Sub

    Private Sub objTCPData_OnError(ByVal sender As Object, ByVal e As nsoftware.IPWorks.IpdaemonErrorEventArgs) Handles objTCPData.OnError
        V4Logs.Exception("[objTCPData_OnError] Err: " & e.ErrorCode.ToString & "/" & e.Description)
    End Sub

#End Region

#Region " Close TNC Port "

    ''' <summary>
    ''' Each daemon stops listening before it is shut down, so no new client can arrive in between,
    ''' and linger is off so Shutdown does not wait on pending data.
    ''' </summary>
    Public Sub Close()

        If Not IsNothing(objTCPControl) Then

            objTCPControl.Linger = False
            objTCPControl.Listening = False
            objTCPControl.Shutdown()
            objTCPControl.Dispose()

        End If

        If Not IsNothing(objTCPData) Then

            objTCPData.Linger = False
            objTCPData.Listening = False
            objTCPData.Shutdown()
            objTCPData.Dispose()

        End If

    End Sub

#End Region

#Region " TCP Command Processing "

    ''' <summary>
    ''' The whole line is uppercased and split at its first space into a verb and an operand; for
    ''' example " mycall  k1abc " gives verb "MYCALL" and operand "K1ABC". Most verbs with an empty
    ''' operand are queries and answer "VERB value", while a non-empty operand sets the value; bad
    ''' operands answer with "FAULT ..." and leave the setting unchanged.
    ''' </summary>
    Private Sub ParseInboundCommand(ByVal strTCPCommandIn As String)
        ' Handles receiving commands from the TCP client

        If V4CB.V4DebugLog = True Then V4Logs.WriteDebug("[ParseInboundCommand]: " & strTCPCommandIn)

        Dim strVerb As String
        Dim strOperand As String = ""
        Dim intLoc As Integer
        Dim strError As String = ""
        ' Uppercasing makes verbs and TRUE/FALSE case-insensitive, but it also means free-text
        ' operands such as device names and DISPLAY text are stored uppercased.
        Dim strCommand As String = strTCPCommandIn.Trim.ToUpper

        intLoc = strCommand.Trim.IndexOf(" ")
        If intLoc = -1 Then
            strVerb = strCommand
        Else
            strVerb = strCommand.Substring(0, intLoc)
            strOperand = strCommand.Substring(intLoc).Trim
        End If

        Select Case strVerb

            Case "ABORT"

                ' Only the shared flag is set; the client gets no reply other than the closing CMD
                ' prompt.
                blnAborting = True

            Case "ARQCONNECT"

                If V4Session.Connected Then
                    SendCommand("FAULT Already connected!")
                Else
                    ' The operand must be "CQ" or pass IsValidCallsign; an empty operand fails
                    ' both and gives a FAULT.
                    If strOperand = "CQ" Or IsValidCallsign(strOperand) = True Then
                        objVirtualTNC.ConnectRequest(strOperand)
                    Else
                        SendCommand("FAULT Illegal parameter (" & strCommand & ")")
                    End If
                End If

            Case "ARQEND"

                If V4Session.Connected = False Then
                    SendCommand("FAULT Not connected!")
                Else
                    objVirtualTNC.DisconnectRequest()
                End If

            Case "ARQSTATE"

                SendCommand(strVerb & " " & enmARQState.ToString)

            Case "AUTOID"

                If strOperand = "TRUE" Then
                    V4CB.AutoID = True
                ElseIf strOperand = "FALSE" Then
                    V4CB.AutoID = False
                ElseIf strOperand = "" Then
                    SendCommand(strVerb & " " & V4CB.AutoID.ToString)
                Else
                    SendCommand("FAULT Illegal parameter (" & strCommand & ")")
                End If

            Case "BUFFER"

                If Not strOperand = "" Then

                    ' Only zero is accepted, and it clears the outbound buffer.
                    If IsNumeric(strOperand) AndAlso CDbl(strOperand) = 0 Then

                        SyncLock objbytOBLock
                            bytOB = New Byte() {}
                        End SyncLock

                    Else
                        SendCommand("FAULT Invalid parameter (" & strCommand & ")")
                    End If

                Else
                    ' With no operand, replies with the number of outbound bytes still pending.
                    SendCommand(strVerb & " " & bytOB.Length.ToString)
                End If

            Case "BUSY"

                ' Reports True while intBusy is above zero, otherwise False.
                SendCommand(strVerb & " " & (intBusy > 0).ToString)

            Case "CAPTURE"

                If Not strOperand = "" Then
                    V4CB.CaptureDevice = strOperand.Trim
                Else
                    SendCommand(strVerb & " " & V4CB.CaptureDevice)
                End If

            Case "CAPTUREDEVICES"

                SendCommand(strVerb & " " & objVirtualTNC.CaptureDevices)

            Case "CAPTURESTATE"

                ' Keeps only the text after the first "." of the state's string form, so "A.B" is
                ' reported as "B"; with no dot IndexOf gives -1 and the whole text is kept.
                SendCommand("CAPTURESTATE " & enmRcvState.ToString.Substring(1 + enmRcvState.ToString.IndexOf(".")))

            Case "CLOSE"

                Dim objStatus As New Status
                objStatus.ControlName = "V4_TNC.CLOSE"
                queTNCStatus.Enqueue(objStatus)

                ' The CLOSE request is queued, and after a half-second pause one prompt is sent
                ' here; the Return then skips the shared prompt at the end, so only one CMD goes
                ' out.
                System.Threading.Thread.Sleep(500)
                SendCommand("CMD")
                Return

            Case "CODEC"

                ' Only TRUE or FALSE change the codec; any other operand, including a mistyped
                ' one, is answered as a query.
                If strOperand = "TRUE" Then
                    ' On failure the FAULT carries the text that StartCodec leaves in strError.
                    If objVirtualTNC.StartCodec(strError) = False Then SendCommand("FAULT " & strError)
                ElseIf strOperand = "FALSE" Then
                    If objVirtualTNC.StopCodec(strError) = False Then SendCommand("FAULT " & strError)
                Else
                    SendCommand(strVerb & " " & objVirtualTNC.Codec.ToString)
                End If

            Case "CWID"

                If Not strOperand = "" Then
                    ' Only the request flag is set; the operand's value itself is not used.
                    blnRequestCWID = True
                Else
                    SendCommand("FAULT Illegal parameter (" & strCommand & ")")
                End If

            Case "DEBUGLOG"

                If strOperand = "TRUE" Then
                    V4CB.V4DebugLog = True
                ElseIf strOperand = "FALSE" Then
                    V4CB.V4DebugLog = False
                ElseIf strOperand = "" Then
                    SendCommand(strVerb & " " & V4CB.V4DebugLog.ToString)
                Else
                    SendCommand("FAULT Illegal parameter (" & strCommand & ")")
                End If

            Case "DISPLAY"

                If Not strOperand = "" Then
                    Dim objStatus As New Status
                    objStatus.ControlName = "lblDisplay"
                    objStatus.Text = strOperand.Trim
                    queTNCStatus.Enqueue(objStatus)
                Else
                    ' The query reads the label's current text directly from the interface.
                    SendCommand(strVerb & " " & objVirtualTNC.lblDisplay.Text)
                End If

            Case "DRIVELEVEL"

                If Not strOperand = "" Then
                    ' CInt rounds to the nearest even integer at .5, so "54.5" stores 54 and
                    ' "55.5" stores 56.
                    If IsNumeric(strOperand) AndAlso (CDbl(strOperand) >= 0 And CDbl(strOperand) <= 100) Then
                        V4CB.DriveLevel = CInt(strOperand)
                    Else
                        SendCommand("FAULT Invalid parameter (" & strCommand & ")")
                    End If
                Else
                    SendCommand(strVerb & " " & V4CB.DriveLevel.ToString)
                End If

            Case "ENCODING"

                If Not strOperand = "" Then
                    ' Only 7 or 8 are accepted, and each sets its own symbol limit in intMaxSym47:
                    ' 126 for 7, 144 for 8.
                    If IsNumeric(strOperand) AndAlso (CDbl(strOperand) = 7 Or CDbl(strOperand) = 8) Then
                        V4CB.Encoding = CInt(strOperand)
                        If V4CB.Encoding = 7 Then
                            intMaxSym47 = 126
                        ElseIf V4CB.Encoding = 8 Then
                            intMaxSym47 = 144
                        End If
                    Else
                        SendCommand("FAULT Invalid parameter (" & strCommand & ")")
                    End If
                Else
                    SendCommand(strVerb & " " & V4CB.Encoding.ToString)
                End If

            Case "FECFULLDUPLEX"

                If strOperand = "TRUE" Then
                    V4CB.FECFullDuplex = True
                ElseIf strOperand = "FALSE" Then
                    V4CB.FECFullDuplex = False
                ElseIf strOperand = "" Then
                    SendCommand(strVerb & " " & V4CB.FECFullDuplex.ToString)
                Else
                    SendCommand("FAULT Illegal parameter (" & strCommand & ")")
                End If

            Case "MODE"

                ' MODE has no query form, so an empty operand gives a FAULT.
                If strOperand = "ARQ" Or strOperand = "FEC" Then
                    objVirtualTNC.ChangeV4Mode(strOperand)
                Else
                    SendCommand("FAULT illegal parameter (" & strCommand & ")")
                End If

            Case "MYCALL"

                If Not strOperand = "" Then
                    If IsValidCallsign(strOperand.ToUpper.Trim) = True Then

                        ' Check whether first time setting call. If so, write call to INI file
                        If V4CB.MyCall = "" Then
                            objINIFile.WriteString("V4 TNC Form", "MyCall", strOperand.ToUpper.Trim)
                        End If

                        V4CB.MyCall = strOperand.ToUpper.Trim

                        Dim RegH As New RegistrationHelper
                        ' Registration is checked again for each new call sign against the stored
                        ' key, but no FAULT is sent here if they do not match.
                        blnIsRegistered = RegH.IsValidRegistrationKey(V4CB.MyCall, V4CB.RegKey)
                    Else
                        SendCommand("FAULT Invalid Call sign (" & strCommand & ")")
                    End If
                Else
                    SendCommand(strVerb & " " & V4CB.MyCall)
                End If

            Case "PLAYBACK"

                If Not strOperand = "" Then
                    V4CB.PlaybackDevice = strOperand.Trim
                Else
                    SendCommand(strVerb & " " & V4CB.PlaybackDevice)
                End If

            Case "PLAYBACKDEVICES"

                SendCommand(strVerb & " " & objVirtualTNC.PlaybackDevices)

            Case "PLAYBACKSTATE"

                SendCommand("PLAYBACKSTATE " & enmXmtState.ToString.Substring(1 + enmXmtState.ToString.IndexOf(".")))

            Case "PROCESSID"

                Dim objProcess As Process = System.Diagnostics.Process.GetCurrentProcess()
                SendCommand("PROCESSID " & objProcess.Id.ToString)

            Case "REGKEY"

                If Not strOperand = "" Then
                    ' The key is stored even when it does not match, so REGKEY with no operand
                    ' then returns the rejected key.
                    V4CB.RegKey = strOperand.ToUpper.Trim
                    Dim objKeyGen As New RegistrationHelper
                    blnIsRegistered = objKeyGen.IsValidRegistrationKey(V4CB.MyCall, V4CB.RegKey)
                    If blnIsRegistered = False Then SendCommand("FAULT Registration Key does not match Call sign")
                Else
                    SendCommand(strVerb & " " & V4CB.RegKey)
                End If

            Case "SENDCW"

                ' CW is sent only while the outbound buffer is empty; an empty operand sends
                ' nothing and gives no FAULT.
                If Not strOperand = "" And bytOB.Length = 0 Then
                    objVirtualTNC.SendCW(strOperand.ToUpper.Trim)
                ElseIf Not strOperand = "" And bytOB.Length > 0 Then
                    SendCommand("FAULT not while Outbound pending")
                End If

            Case "SHOW"

                If strOperand = "TRUE" Then
                    V4CB.Visible = True
                ElseIf strOperand = "FALSE" Then
                    V4CB.Visible = False
                ElseIf strOperand = "" Then
                    SendCommand(strVerb & " " & V4CB.Visible.ToString)
                Else
                    SendCommand("FAULT illegal parameter (" & strCommand & ")")
                End If

            Case "SQUELCH"

                If Not strOperand = "" Then
                    ' The new level is not stored here but queued as a "Squelch" status, while the
                    ' query reads V4CB.Squelch.
                    If IsNumeric(strOperand) AndAlso (CDbl(strOperand) >= 1 And CDbl(strOperand) <= 10) Then

                        Dim objStatus As New Status
                        objStatus.ControlName = "Squelch"
                        objStatus.Value = CInt(strOperand)
                        queTNCStatus.Enqueue(objStatus)
                    Else
                        SendCommand("FAULT Invalid parameter (" & strCommand & ")")
                    End If
                Else
                    SendCommand(strVerb & " " & V4CB.Squelch.ToString)
                End If

            Case "TIMEOUT"

                If Not strOperand = "" Then
                    ' The timeout must be from 30 to 180; CInt then rounds any fraction.
                    If IsNumeric(strOperand) AndAlso (CDbl(strOperand) >= 30 And CDbl(strOperand) <= 180) Then
                        V4CB.ARQTimeout = CInt(strOperand)
                    Else
                        SendCommand("FAULT Invalid parameter (" & strCommand & ")")
                    End If
                Else
                    SendCommand(strVerb & " " & V4CB.ARQTimeout.ToString)
                End If

            Case "TUNING"
                ' Tuning level is in 10Hz increments
                If Not strOperand = "" Then
                    If IsNumeric(strOperand) AndAlso (CDbl(strOperand) >= 20 And CDbl(strOperand) <= 200) Then
                        ' The value is rounded to the nearest ten, with halves going to the even
                        ' tens digit: "125" gives 12.5, rounded to 12, so 120, while "135" gives
                        ' 140.
                        V4CB.Tuning = 10 * CInt(Math.Round(CInt(strOperand) / 10))
                    Else
                        SendCommand("FAULT Invalid parameter (" & strCommand & ")")
                    End If
                Else
                    SendCommand(strVerb & " " & V4CB.Tuning.ToString)
                End If

            Case "TWOTONETEST"

                ' No reply other than the closing CMD prompt.
                objVirtualTNC.TwoToneTest()

            Case "VERSION"

                SendCommand(strVerb & " " & strProductVersion)

            Case "VOX"

                If strOperand = "TRUE" Then
                    V4CB.VOX = True
                    ' With VOX the leader is extended and the minimum R-to-T delay is cut by
                    ' 21.333 per unit of extension; with an extension of 3 the delay drops by
                    ' CInt(63.999), so 64.
                    intLeaderLength = intBaseLeaderLength + intLeaderExtension
                    intMinRtoTDelay = CInt(intMinRtoTDelayNoVox - 21.333 * intLeaderExtension)
                ElseIf strOperand = "FALSE" Then
                    V4CB.VOX = False
                    ' Turning VOX off puts both values back to their non-VOX bases.
                    intLeaderLength = intBaseLeaderLength
                    intMinRtoTDelay = intMinRtoTDelayNoVox
                ElseIf strOperand = "" Then
                    SendCommand(strVerb & " " & V4CB.VOX.ToString)
                Else
                    SendCommand("FAULT illegal parameter (" & strCommand & ")")
                End If

            Case Else

                SendCommand("FAULT Command not recognized (" & strCommand & ")")

        End Select

        ' Every command but CLOSE ends here, so a FAULT reply is also followed by a prompt.
        SendCommand("CMD")

    End Sub

    ''' <summary>
    ''' Sends one line to the current control client, or nothing when none is connected; exceptions
    ''' are logged and not rethrown, so event handlers that call it keep running.
    ''' </summary>
    Public Sub SendCommand(ByVal strText As String)

        If Not strTCPControlConnectionID = "" Then
            Try

                objTCPControl.SendLine(strTCPControlConnectionID, strText)
                If V4CB.V4DebugLog = True Then
                    V4Logs.WriteDebug("[SendCommand] " & strText)
                End If

            Catch
                V4Logs.Exception("[V4Port.SendCommand] " & strText & "  Err:" & Err.Number.ToString & " " & Err.Description)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Like SendCommand, but the bytes go as they are to the data connection, and are dropped when
    ''' no data client is connected.
    ''' </summary>
    Public Sub SendData(ByVal bytData() As Byte)

        If Not strTCPDataConnectionID = "" Then
            Try

                objTCPData.Send(strTCPDataConnectionID, bytData)

            Catch
                ' A failed send is logged and the bytes are not resent.
                V4Logs.Exception("[V4Port.SendData] Err:" & Err.Number.ToString & " " & Err.Description)
            End Try
        End If

    End Sub

#End Region

End Class
'================================================================================================================================================
