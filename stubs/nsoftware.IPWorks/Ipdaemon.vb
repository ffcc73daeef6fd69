' STAND-IN: not the commercial nsoftware IP*Works! component. This is a small TCP server written
' from what V4 TNC calls: it listens on 127.0.0.1:LocalPort, keeps any number of connections, splits
' incoming text into lines on DefaultEOL (or passes raw chunks when DefaultEOL is empty), and raises
' its events on the thread that created it when that thread has a SynchronizationContext (a form's
' UI thread); otherwise on the connection's own thread.

''' <summary>
''' A TCP server component. Each accepted connection gets a ConnectionId ("1", "2", ...).
''' </summary>
Public Class Ipdaemon
    Inherits Component

    Public Event OnConnectionRequest(ByVal sender As Object, ByVal e As IpdaemonConnectionRequestEventArgs)
    Public Event OnConnected(ByVal sender As Object, ByVal e As IpdaemonConnectedEventArgs)
    Public Event OnDataIn(ByVal sender As Object, ByVal e As IpdaemonDataInEventArgs)
    Public Event OnDisconnected(ByVal sender As Object, ByVal e As IpdaemonDisconnectedEventArgs)
    Public Event OnError(ByVal sender As Object, ByVal e As IpdaemonErrorEventArgs)

    Public Property About As String = ""
    Public Property LocalPort As Integer
    ''' <summary>
    ''' Appended by SendLine, and the line separator for OnDataIn. Empty means raw chunks.
    ''' </summary>
    Public Property DefaultEOL As String = ""
    Public Property KeepAlive As Boolean
    ''' <summary>
    ''' True: closing a connection waits up to 5 seconds for unsent data.
    ''' </summary>
    Public Property Linger As Boolean = True

    Friend Shared ReadOnly Latin1 As Text.Encoding = Text.Encoding.GetEncoding(28591)

    Private ReadOnly objContext As SynchronizationContext = SynchronizationContext.Current
    Private ReadOnly dicConnections As New Dictionary(Of String, TcpClient)
    Private objListener As TcpListener
    Private intLastId As Integer

    Public Sub New()
    End Sub

    Public Sub New(ByVal container As IContainer)
        container.Add(Me)
    End Sub

    ''' <summary>
    ''' True starts accepting connections; False stops accepting and leaves open connections alone.
    ''' </summary>
    Public Property Listening As Boolean
        Get
            Return objListener IsNot Nothing
        End Get
        Set(ByVal value As Boolean)
            If value And objListener Is Nothing Then
                objListener = New TcpListener(IPAddress.Loopback, LocalPort)
                objListener.Start()
                Dim thrAccept As New Thread(AddressOf AcceptLoop)
                thrAccept.IsBackground = True
                thrAccept.Start(objListener)
            ElseIf Not value And objListener IsNot Nothing Then
                objListener.Stop()
                objListener = Nothing
            End If
        End Set
    End Property

    ''' <summary>
    ''' Events are raised as they happen, so there is nothing queued here to process.
    ''' </summary>
    Public Sub DoEvents()
    End Sub

    Public Sub SendLine(ByVal strConnectionId As String, ByVal strText As String)
        Send(strConnectionId, Latin1.GetBytes(strText & DefaultEOL))
    End Sub

    ''' <summary>
    ''' Writes the bytes as they are. An unknown ConnectionId throws KeyNotFoundException.
    ''' </summary>
    Public Sub Send(ByVal strConnectionId As String, ByVal bytData() As Byte)
        Dim objClient As TcpClient
        SyncLock dicConnections
            objClient = dicConnections(strConnectionId)
        End SyncLock
        SyncLock objClient
            objClient.GetStream().Write(bytData, 0, bytData.Length)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Closes one connection and raises OnDisconnected for it before returning.
    ''' </summary>
    Public Sub Disconnect(ByVal strConnectionId As String)
        Dim objClient As TcpClient = Nothing
        SyncLock dicConnections
            If dicConnections.TryGetValue(strConnectionId, objClient) Then dicConnections.Remove(strConnectionId)
        End SyncLock
        If objClient Is Nothing Then Exit Sub
        objClient.LingerState = New LingerOption(Linger, 5)
        objClient.Close()
        Raise(Sub() RaiseEvent OnDisconnected(Me, New IpdaemonDisconnectedEventArgs(strConnectionId)))
    End Sub

    ''' <summary>
    ''' Drops every connection.
    ''' </summary>
    Public Sub Shutdown()
        Dim strIds() As String
        SyncLock dicConnections
            strIds = New List(Of String)(dicConnections.Keys).ToArray
        End SyncLock
        For Each strId As String In strIds
            Disconnect(strId)
        Next
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            Listening = False
            Shutdown()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private Sub AcceptLoop(ByVal objState As Object)
        Dim objServer As TcpListener = CType(objState, TcpListener)
        Do
            Dim objClient As TcpClient
            Try
                objClient = objServer.AcceptTcpClient()
            Catch ex As Exception
                ' Stop() ends a blocked accept; anything else is reported.
                If objServer Is objListener Then Raise(Sub() RaiseEvent OnError(Me, New IpdaemonErrorEventArgs(ex)), True)
                Exit Sub
            End Try
            Dim objRequest As New IpdaemonConnectionRequestEventArgs
            Raise(Sub() RaiseEvent OnConnectionRequest(Me, objRequest))
            If Not objRequest.Accept Then
                objClient.Close()
            Else
                objClient.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, KeepAlive)
                Dim strId As String = Interlocked.Increment(intLastId).ToString
                SyncLock dicConnections
                    dicConnections.Add(strId, objClient)
                End SyncLock
                Raise(Sub() RaiseEvent OnConnected(Me, New IpdaemonConnectedEventArgs(strId)))
                Dim thrRead As New Thread(Sub() ReadLoop(strId, objClient))
                thrRead.IsBackground = True
                thrRead.Start()
            End If
        Loop
    End Sub

    Private Sub ReadLoop(ByVal strId As String, ByVal objClient As TcpClient)
        Dim bytBuffer(4095) As Byte
        Dim bytPending As New List(Of Byte)
        Dim intCount As Integer
        Try
            Dim objStream As NetworkStream = objClient.GetStream()
            Do
                intCount = objStream.Read(bytBuffer, 0, bytBuffer.Length)
                If intCount = 0 Then Exit Do
                For intI As Integer = 0 To intCount - 1
                    bytPending.Add(bytBuffer(intI))
                Next
                RaiseDataIn(strId, bytPending)
            Loop
        Catch ex As Exception
            ' A connection closed from this side ends the read quietly; other failures are reported.
            If IsOpen(strId) Then Raise(Sub() RaiseEvent OnError(Me, New IpdaemonErrorEventArgs(ex)), True)
        End Try
        Dim blnRemoved As Boolean
        SyncLock dicConnections
            blnRemoved = dicConnections.Remove(strId)
        End SyncLock
        If blnRemoved Then
            objClient.Close()
            Raise(Sub() RaiseEvent OnDisconnected(Me, New IpdaemonDisconnectedEventArgs(strId)))
        End If
    End Sub

    ''' <summary>
    ''' Raises one OnDataIn per complete line (without its DefaultEOL) and keeps the rest, or one for
    ''' everything received when DefaultEOL is empty.
    ''' </summary>
    Private Sub RaiseDataIn(ByVal strId As String, ByVal bytPending As List(Of Byte))
        Dim bytEOL() As Byte = Latin1.GetBytes(DefaultEOL)
        If bytEOL.Length = 0 Then
            Dim bytChunk() As Byte = bytPending.ToArray
            bytPending.Clear()
            Raise(Sub() RaiseEvent OnDataIn(Me, New IpdaemonDataInEventArgs(strId, bytChunk)))
            Exit Sub
        End If
        Dim intStart As Integer = 0
        For intI As Integer = 0 To bytPending.Count - bytEOL.Length
            Dim blnMatch As Boolean = intI >= intStart
            For intJ As Integer = 0 To bytEOL.Length - 1
                If Not blnMatch Then Exit For
                blnMatch = bytPending(intI + intJ) = bytEOL(intJ)
            Next
            If blnMatch Then
                Dim bytLine() As Byte = bytPending.GetRange(intStart, intI - intStart).ToArray
                Raise(Sub() RaiseEvent OnDataIn(Me, New IpdaemonDataInEventArgs(strId, bytLine)))
                intStart = intI + bytEOL.Length
            End If
        Next
        bytPending.RemoveRange(0, intStart)
    End Sub

    Private Function IsOpen(ByVal strId As String) As Boolean
        SyncLock dicConnections
            Return dicConnections.ContainsKey(strId)
        End SyncLock
    End Function

    ''' <summary>
    ''' An exception thrown by a handler, or by a closed window of the creating thread, is reported
    ''' through OnError; the connection stays open.
    ''' </summary>
    Private Sub Raise(ByVal actEvent As Action, Optional ByVal blnError As Boolean = False)
        Try
            If objContext Is Nothing Then
                actEvent()
            Else
                objContext.Send(Sub(objUnused As Object) actEvent(), Nothing)
            End If
        Catch ex As Exception
            If Not blnError Then Raise(Sub() RaiseEvent OnError(Me, New IpdaemonErrorEventArgs(ex)), True)
        End Try
    End Sub

End Class

Public Class IpdaemonConnectionRequestEventArgs
    Inherits EventArgs
    ''' <summary>
    ''' Set to False to refuse the connection.
    ''' </summary>
    Public Property Accept As Boolean = True
End Class

Public Class IpdaemonConnectedEventArgs
    Inherits EventArgs
    Public ReadOnly Property ConnectionId As String

    Public Sub New(ByVal strConnectionId As String)
        ConnectionId = strConnectionId
    End Sub
End Class

Public Class IpdaemonDisconnectedEventArgs
    Inherits IpdaemonConnectedEventArgs

    Public Sub New(ByVal strConnectionId As String)
        MyBase.New(strConnectionId)
    End Sub
End Class

Public Class IpdaemonDataInEventArgs
    Inherits IpdaemonConnectedEventArgs
    Public ReadOnly Property TextB As Byte()

    Public Sub New(ByVal strConnectionId As String, ByVal bytData() As Byte)
        MyBase.New(strConnectionId)
        TextB = bytData
    End Sub

    Public ReadOnly Property Text As String
        Get
            Return Ipdaemon.Latin1.GetString(TextB)
        End Get
    End Property
End Class

Public Class IpdaemonErrorEventArgs
    Inherits EventArgs
    Public ReadOnly Property ErrorCode As Integer
    Public ReadOnly Property Description As String

    Public Sub New(ByVal ex As Exception)
        Dim exCause As Exception = If(ex.InnerException, ex)
        Description = exCause.Message
        Dim exSocket As SocketException = TryCast(exCause, SocketException)
        If exSocket IsNot Nothing Then ErrorCode = exSocket.ErrorCode
    End Sub
End Class
