' Wraps a TcpClient as a blocking request/reply client that connects with a timeout, sends text
' and reads back framed packets. Connect starts an asynchronous connect and waits on an
' AutoResetEvent that ConnectCompletedWithTimeout signals, and the two share m_bTimeout so that a
' late callback does not signal. SendAndGetReply calls Send and then GetPacket. GetPacket polls
' Available, pulls one byte at a time through Receive and feeds each byte into a cGetPacketResult
' until that object finds a complete packet framed by start and end markers. Send, Receive,
' Connect and Close raise events carrying TcpServerEx.TCPServerEventArgs.
Imports System.Net.Sockets
Imports System.Threading

Namespace LanleRen
Public Class TCPClientEx
    Implements IDisposable


    Private m_objTCPClient As System.Net.Sockets.TcpClient = Nothing
    Public Event OnSendData(ByVal sender As Object, ByVal e As TcpServerEx.TCPServerEventArgs)
    Public Event OnRecieveData(ByVal sender As Object, ByVal e As TcpServerEx.TCPServerEventArgs)
    Public Event OnDisconnect(ByVal sender As Object, ByVal e As TcpServerEx.TCPServerEventArgs)
    Public Event OnConnect(ByVal sender As Object, ByVal e As TcpServerEx.TCPServerEventArgs)

    ''' <summary>
    ''' Receive timeout in milliseconds, the unit TcpClient.ReceiveTimeout uses. Both constructors
    ''' push this 30 ms default to the client, and the ReceiveTimeOut property keeps the two values
    ''' in step.
    ''' </summary>
    Private m_iReceiveTimeout As Integer = 30


    Public Sub New()
        m_objTCPClient = New System.Net.Sockets.TcpClient
        m_objTCPClient.ReceiveTimeout = m_iReceiveTimeout
    End Sub

    ''' <summary>
    ''' Wraps a client that was created elsewhere instead of making a new one. PortNo stays 0 for
    ''' such an instance because only Connect stores a port.
    ''' </summary>
    Public Sub New(ByVal objClient As System.Net.Sockets.TcpClient)
        m_objTCPClient = objClient
        m_objTCPClient.ReceiveTimeout = m_iReceiveTimeout
    End Sub

    ''' <summary>
    ''' Outcome of Connect. m_bError is True on any failure, and m_szError then holds the reason
    ''' text.
    ''' </summary>
    Public Class ConnectResult
        Public m_bError As Boolean
        Public m_szError As String
    End Class

    ''' <summary>
    ''' Connect creates this for a single attempt and closes and clears it before returning, so it
    ''' exists only while a connect is being waited on.
    ''' </summary>
    Private m_objWaitHandle As AutoResetEvent
    Private m_iConnectTimeoutSeconds As Integer = 5

    ''' <summary>
    ''' Connect sets this when its wait expires. The completion callback checks it and skips
    ''' signalling the handle.
    ''' </summary>
    Private m_bTimeout As Boolean

    ''' <summary>
    ''' Completion callback for BeginConnect, run on a pool thread; AsyncState carries the socket
    ''' that Connect passed in. EndConnect errors, such as a refused connection, are swallowed here,
    ''' and Connect learns the outcome afterwards from Client.Connected instead.
    ''' </summary>
    Protected Sub ConnectCompletedWithTimeout(ByVal iResult As IAsyncResult)

        Dim bConnected As Boolean = False
        Try
            Dim objSocket As Socket
            objSocket = CType(iResult.AsyncState, Socket)
            If Not objSocket Is Nothing Then
                Try
                    objSocket.EndConnect(iResult)
                Catch ex As Exception
                    'ignore this
                End Try

                Try
                    bConnected = objSocket.Connected
                Catch ex As Exception
                    'connected will throw an error if we've closed the socket
                End Try

            End If
        Catch ex As Exception

        End Try

        ' After a timeout Connect may already have closed or cleared the handle. The flag skips
        ' Set in that case, and the Try absorbs the race where the handle goes away between the
        ' check and the call.
        If Not m_bTimeout Then
            Try
                m_objWaitHandle.Set()
            Catch ex As Exception

            End Try
        End If

    End Sub


    ''' <summary>
    ''' Never throws for connection problems: a bad address, a BeginConnect error, a timeout or a
    ''' refusal all come back through the ConnectResult. szIPAddress must be a literal address,
    ''' because it goes straight to IPAddress.Parse and no name lookup is done.
    ''' </summary>
    Public Function Connect(ByVal szIPAddress As String, ByVal iPort As Integer) As ConnectResult

        Dim objAsync As IAsyncResult = Nothing
        Dim objEndPoint As System.Net.IPEndPoint = Nothing
        Dim objResult As New ConnectResult ' assume coming in result is no good

        m_bTimeout = False
        m_lPortNo = iPort

        'low start connect process with 5 second timeout
        'create a hanlde that we can timeout on on...
        If (m_objWaitHandle Is Nothing) Then
            m_objWaitHandle = New System.Threading.AutoResetEvent(False)
        End If

        If (Not m_objTCPClient.Client Is Nothing) Then

            Try
                objEndPoint = New System.Net.IPEndPoint(System.Net.IPAddress.Parse(szIPAddress), iPort)
            Catch ex As Exception
                objEndPoint = Nothing
                objResult.m_bError = True
                objResult.m_szError = "Failed To Parse IP: " + ex.Message
            End Try

            If objEndPoint Is Nothing Then

            Else
                Try
                    ' The socket is passed as the state so the callback can call EndConnect on it.
                    ' The callback signals m_objWaitHandle when the attempt finishes, whether it
                    ' succeeded or not.
                    objAsync = m_objTCPClient.Client.BeginConnect(objEndPoint, AddressOf ConnectCompletedWithTimeout, m_objTCPClient.Client)
                Catch ex As Exception
                    ' failed to initiate connect
                    objResult.m_bError = True
                    objResult.m_szError = "BeginConnect Error: " + ex.Message
                End Try
                If (objAsync Is Nothing) Then

                Else
                    'has checked good on initiating connect - let's wait for the WaitHandle to indicate that its completed
                    Try
                        'we will wait for either a timeout on a connect, or completion of the connect...
                        objResult.m_bError = Not m_objWaitHandle.WaitOne(m_iConnectTimeoutSeconds * 1000, False)
                    Catch ex As Exception
                        'this failed - we have no real way to know if connected or not in this case (officially) -
                        'I should probably close the socket here and let the caller the app try again...
                        objResult.m_bError = True
                        objResult.m_szError = "WaitOne Error: " + ex.Message
                    End Try

                    ' WaitOne returns False when the 5000 ms wait (m_iConnectTimeoutSeconds *
                    ' 1000) expires, which lands here. m_bTimeout then tells a later callback not
                    ' to signal.
                    If (objResult.m_bError = True) Then
                        objResult.m_szError = "TimeOut Waiting For Connecton"
                        m_bTimeout = True
                    Else
                        'no error
                        System.Threading.Thread.Sleep(20) 'allow our async to complete
                    End If
                End If
            End If
        Else
            ' A closed client has no socket to connect with.
            objResult.m_bError = True
            objResult.m_szError = "Client Closed"
        End If

        ' The handle belongs to one attempt. It is closed here on every path, so the next Connect
        ' creates a fresh one.
        If Not m_objWaitHandle Is Nothing Then
            Try
                m_objWaitHandle.Close()
            Catch ex As Exception
                objResult.m_szError = "CloseHandle Error: " + ex.Message
            End Try

            m_objWaitHandle = Nothing
        End If

        If objResult.m_bError Then
            'we can't do much here - we've already timed out - and our endconnect call probably put our socket
            'into the connected state - we should probably close the socket - as it didn't really complete
            'as far as the server is concerned - but we can't call a blocking close since we might block for ages

        Else
            ' connect successful -
            If Not m_objTCPClient Is Nothing Then
                If Not m_objTCPClient.Client Is Nothing Then
                    Try
                        ' Completion alone does not mean success, so the socket state decides
                        ' between raising OnConnect and reporting a refusal.
                        If m_objTCPClient.Client.Connected Then
                             RaiseEvent OnConnect(Me, New TcpServerEx.TCPServerEventArgs(Thread.CurrentThread.ManagedThreadId, _
                                            Me.IPAddress, "Connected", False, Nothing, m_objTCPClient.Client.Connected, Me.PortNo))

                        Else
                            ' The callback also completes for a refused connection.
                            objResult.m_bError = True
                            objResult.m_szError = "Connection Refused"
                        End If
                    Catch ex As Exception

                    End Try

                End If
            End If
        End If

        Return objResult

    End Function


    Private m_lPortNo As Long = 0


    ''' <summary>
    ''' Holds the port given to the last Connect call; it is not read from the socket.
    ''' </summary>
    Public ReadOnly Property PortNo() As Long
        Get
            Return m_lPortNo
        End Get
    End Property

    Public ReadOnly Property IPAddress() As String
        Get
            Dim szIPAddress As String = "0.0.0.0"
            If Not m_objTCPClient Is Nothing Then
                If Not m_objTCPClient.Client Is Nothing Then
                    Try
                        szIPAddress = m_objTCPClient.Client.RemoteEndPoint.ToString()
                    Catch ex As Exception

                    End Try
                End If
            End If

            Return szIPAddress

        End Get
    End Property

    ''' <summary>
    ''' Blocks until one of three things happens: a whole packet framed by iStartMarker and
    ''' iEndMarker has arrived, the connection drops, or no byte shows up before the timer is due.
    ''' Bytes are read one at a time, so anything after the end marker stays in the socket for the
    ''' next call. Errors come back in the result's m_bError and m_szError, and TimeOut is set when
    ''' the wait ran out.
    ''' </summary>
    Public Function GetPacket(ByVal iTimeOutSecs As Integer, ByVal iStartMarker As Byte, ByVal iEndMarker As Byte) As cGetPacketResult
        Dim objResult As New cGetPacketResult(iStartMarker, iEndMarker)

        Dim lTotalBytesRead As Long = 0
        ' One-element buffer, so each Receive reads a single byte.
        Dim arrBytes(0) As Byte
        Dim nBytes As Integer
        Dim objWait As New WaitTimer(0)


        While (True)
            If Me.Connected = False Then
                objResult.m_bError = True : objResult.m_szError = "Disconnected"
                Return objResult
            End If

            ' The timer is given iTimeOutSecs again before each byte is awaited.
            objWait.TimeOutSeconds = iTimeOutSecs
            arrBytes.Initialize()
            nBytes = -1
            ' Short socket timeout so the single-byte Receive below cannot block long. The setter
            ' only touches the socket when the value changes.
            Me.ReceiveTimeOut = 10 '10 milliseconds timeout

            ' Polls Available every 10 ms instead of blocking in Receive, and checks the
            ' connection between polls so that a drop ends the wait early.
            While (nBytes < 1 AndAlso Not objWait.TimerNowDue)
                nBytes = Me.Available

                If nBytes < 1 Then 'nothing in buffer
                    If Me.Connected() = False Then
                        objResult.m_bError = True : objResult.m_szError = "Disconnected"
                        Return objResult
                    End If
                    Threading.Thread.Sleep(10)
                Else
                    'there is something id the buffer hopefully the end of the packet - we will err out if is not
                    Exit While 'detected receive data
                End If
            End While

            ' Reached only when the timer came due with nothing buffered.
            If nBytes < 1 Then
                objResult.m_bError = True : objResult.m_szError = "TimeOut" : objResult.TimeOut = True
                Return objResult
            End If

            Try
                ' Receive returns -1 on its own errors. With 0 or -1 nothing is added, and the
                ' outer loop checks the connection and waits again.
                nBytes = Me.Receive(arrBytes)
            Catch ex As Exception
                nBytes = -1 'no bytes
                objResult.m_bError = True : objResult.m_szError = "TimeOut"
                Exit While
            End Try

            If nBytes > 0 Then
                lTotalBytesRead += nBytes
                objResult.AddData(arrBytes, nBytes)
                ' PacketComplete is checked again after every byte. Once the start marker position
                ' is found it is kept, so later checks only search for the end marker.
                If objResult.PacketComplete Then
                    Exit While
                End If
            End If

        End While




        Return objResult

    End Function


    ''' <summary>
    ''' Accumulates received bytes and extracts the payload that lies between the start and end
    ''' markers. After a check that finds both markers, Data holds that payload as a string, and
    ''' ReplyString and ReplyDouble split it into fields. A marker value of 0 means that marker is
    ''' not searched for.
    ''' </summary>
    Public Class cGetPacketResult
        Public m_bError As Boolean
        Public m_szError As String = String.Empty
        Private m_szData As String = String.Empty

        Private m_bTimeout As Boolean

        Public Property TimeOut() As Boolean
            Get
                Return m_bTimeout
            End Get

            Set(ByVal Value As Boolean)
                m_bTimeout = Value
            End Set
        End Property

        Sub New(ByVal iStartMarker As Byte, ByVal iEndMarker As Byte)
            m_iStartMarker = iStartMarker
            m_iEndMarker = iEndMarker
        End Sub

        Private m_arrBytes() As Byte
        Private m_iStartMarker As Byte
        Private m_iEndMarker As Byte

        ''' <summary>
        ''' Positions within m_arrBytes, -1 until found. They persist across PacketComplete calls.
        ''' </summary>
        Private m_iStartMarkerPos As Integer = -1
        Private m_iEndMarkerPos As Integer = -1

        ''' <summary>
        ''' Fields are numbered from 1 and separated by the InstanceBase.EOT character. A field
        ''' number out of range, including 0, gives an empty string.
        ''' </summary>
        Default Public ReadOnly Property ReplyString(ByVal iField As Integer) As String
            Get

                Dim szReply As String = String.Empty

                Dim szSplit() As String
                szSplit = Me.Data.Split(Chr(InstanceBase.EOT))
                Try
                    szReply = szSplit(iField - 1)
                Catch ex As Exception
                    szReply = String.Empty
                End Try
                Return szReply
            End Get
        End Property
        ''' <summary>
        ''' Converts the field with CDbl, which follows the current culture. An empty or non-numeric
        ''' field gives 0, so a real 0 cannot be told apart from a missing value.
        ''' </summary>
        Public ReadOnly Property ReplyDouble(ByVal iField As Integer) As Double
            Get
                Dim szReply As String
                Dim dReply As Double = 0
                szReply = Me.ReplyString(iField)
                Try
                    dReply = CDbl(szReply)
                Catch ex As Exception
                    dReply = 0
                End Try

                Return dReply

            End Get
        End Property

        Public ReadOnly Property Data() As String
            Get
                If (m_szData) Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szData
                End If
            End Get
        End Property

        ''' <summary>
        ''' lBytesToAdd limits how many bytes of arrBytes are appended, so a partly filled buffer
        ''' can be passed in.
        ''' </summary>
        Public Sub AddData(ByVal arrBytes() As Byte, ByVal lBytesToAdd As Integer)
            AddToArray(arrBytes, m_arrBytes, lBytesToAdd)
        End Sub

        ''' <summary>
        ''' A getter with side effects: it clears and recomputes m_szData and updates the cached
        ''' marker positions. Data is therefore only meaningful after this property has been read.
        ''' </summary>
        Public ReadOnly Property PacketComplete() As Boolean
            Get
                m_szData = String.Empty
                If (m_arrBytes Is Nothing) OrElse (m_arrBytes.Length <= 0) Then
                    'not complete - there's no data
                Else
                    'check the start marker values
                    If m_iStartMarker > 0 Then
                        If (m_iStartMarkerPos = -1) Then
                            For i As Integer = 0 To m_arrBytes.Length - 1
                                If (m_arrBytes(i) = m_iStartMarker) Then
                                    m_iStartMarkerPos = i
                                    Exit For
                                End If
                            Next

                        End If
                    Else
                        m_iStartMarkerPos = 0
                    End If

                    If m_iEndMarker > 0 Then
                        If m_iEndMarkerPos <> -1 AndAlso m_iEndMarkerPos <= m_iStartMarkerPos Then
                            'an end marker ahead of the start marker does not close this packet
                            m_iEndMarkerPos = -1
                        End If
                        If m_iEndMarkerPos = -1 Then
                            ' If no start marker has been found, the position is still -1 and this
                            ' search begins at index 0.
                            For i As Integer = m_iStartMarkerPos + 1 To m_arrBytes.Length - 1
                                If (m_arrBytes(i) = m_iEndMarker) Then
                                    m_iEndMarkerPos = i
                                    Exit For
                                End If
                            Next
                        End If
                    Else
                        m_iEndMarkerPos = 0
                    End If

                    If m_iEndMarker > 0 Then
                        If m_iEndMarkerPos <= 0 Then

                        Else
                            'we have both a start an end
                            Dim arrPacket() As Byte
                            ' The payload lies strictly between the markers. Example: start at 2
                            ' and end at 7 gives 7 - 1 - 3 = 3, ReDim makes indices 0 to 3, and
                            ' four bytes (indices 3 to 6) are copied. Adjacent markers at 2 and 3
                            ' give -1, an empty array and an empty string.
                            Dim iPacketLen As Integer = m_iEndMarkerPos - 1 - (m_iStartMarkerPos + 1)
                            ReDim arrPacket(iPacketLen)
                            Array.Copy(m_arrBytes, m_iStartMarkerPos + 1, arrPacket, 0, iPacketLen + 1)
                            m_szData = Utilities.ConvertByteArrayToString(arrPacket)

                            Return True
                        End If
                    Else
                        m_szData = Utilities.ConvertByteArrayToString(m_arrBytes)

                    End If
                End If
                Return False
            End Get
        End Property

        ''' <summary>
        ''' Grows arrMain with ReDim Preserve and copies the new bytes to its old end. Example: with
        ''' 5 bytes held and 1 added, ReDim sets the upper bound to 5 (six bytes) and the copy goes
        ''' to offset 5. When arrMain is Nothing the offset stays 0.
        ''' </summary>
        Private Sub AddToArray(ByVal arrToAdd() As Byte, ByRef arrMain() As Byte, ByVal lBytesToAdd As Long)
            Dim lbytesInMain As Long
            If Not arrMain Is Nothing Then
                lbytesInMain = arrMain.Length
                ReDim Preserve arrMain(lbytesInMain + lBytesToAdd - 1)
            Else
                ReDim arrMain(lBytesToAdd - 1)
            End If
            Array.Copy(arrToAdd, 0, arrMain, lbytesInMain, lBytesToAdd)
        End Sub

    End Class

    ''' <summary>
    ''' Goes beyond Socket.Connected, which only reflects the last operation. Poll with SelectRead
    ''' for 1000 microseconds also reports readable when the peer has closed. If no bytes are
    ''' available at the same time, that readability means the connection is gone. Any exception
    ''' counts as disconnected.
    ''' </summary>
    Public Overloads Function ConnectedWithPoll() As Boolean
        'this sample code returns how to accurately detect when the socket is closed
        Dim bConnected As Boolean = False
        Try
            If m_objTCPClient IsNot Nothing Then
                If m_objTCPClient.Client IsNot Nothing Then
                    If m_objTCPClient.Client.Connected Then
                        Dim bPoll As Boolean = m_objTCPClient.Client.Poll(1000, SelectMode.SelectRead)
                        Dim bNoneAvailable As Boolean = (m_objTCPClient.Client.Available = 0)
                        If bPoll = True AndAlso bNoneAvailable = True Then
                            bConnected = False
                        Else
                            bConnected = True
                        End If
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch
            Return False
        End Try
        If Not bConnected Then
            ' we've disconnected
            Thread.Sleep(0)
        End If
        Return bConnected ' Connected returns true if the socket was connected at the last operation...
    End Function

    ''' <summary>
    ''' Cheap check used by GetPacket. It reports the socket state as of the last send or receive,
    ''' so a silent close by the peer is not seen until an operation fails.
    ''' </summary>
    Public ReadOnly Property Connected() As Boolean
        Get
            Dim bConnected As Boolean = False
            Try
                If Not m_objTCPClient Is Nothing Then
                    If Not m_objTCPClient.Client Is Nothing Then
                        bConnected = m_objTCPClient.Client.Connected
                    End If
                End If
            Catch ex As Exception
                bConnected = False
            End Try

            Return bConnected
        End Get
    End Property

    Private Function ConvertStringToByteArray(ByVal stringToConvert As String) As Byte()
        ' Uses Encoding.Default, the same encoding Receive decodes with, so sent and received text
        ' are converted the same way on one machine.
        Return (System.Text.Encoding.Default.GetBytes(stringToConvert))
    End Function


    ''' <summary>
    ''' Returns the byte count reported by Socket.Send, or -1 when there is no socket or sending
    ''' throws. OnSendData is raised before the attempt, and again with the error flag set if it
    ''' fails.
    ''' </summary>
    Public Function Send(ByVal szData As String) As Integer
        Dim arrByte() As Byte
        Dim nBytesSent As Integer

        arrByte = ConvertStringToByteArray(szData)

        RaiseEvent OnSendData(Me, New TcpServerEx.TCPServerEventArgs(Thread.CurrentThread.ManagedThreadId, _
    IPAddress, "Sending: " + szData, False, Nothing, True, PortNo))

        Try
            If Not m_objTCPClient.Client Is Nothing Then
                nBytesSent = m_objTCPClient.Client.Send(arrByte, 0, arrByte.Length, System.Net.Sockets.SocketFlags.None)
            Else
                nBytesSent = -1
                RaiseEvent OnSendData(Me, New TcpServerEx.TCPServerEventArgs(Thread.CurrentThread.ManagedThreadId, _
               IPAddress, "Failed To Send: " + szData + " Not Connected", True, Nothing, True, PortNo))

            End If
        Catch ex As Exception
            nBytesSent = -1
            RaiseEvent OnSendData(Me, New TcpServerEx.TCPServerEventArgs(Thread.CurrentThread.ManagedThreadId, _
               IPAddress, "Failed To Send: " + szData + " Ex: " + ex.Message, True, Nothing, True, PortNo))

        End Try


        Return nBytesSent

    End Function
    ''' <summary>
    ''' The Send result is not checked, so after a failed send GetPacket is what reports the
    ''' disconnect or timeout.
    ''' </summary>
    Public Function SendAndGetReply(ByVal szData As String, ByVal iTimeout As Integer, ByVal iStartMarker As Byte, ByVal iEndMarker As Byte) As cGetPacketResult
        'send some data...
        Call Send(szData)

        Return GetPacket(iTimeout, iStartMarker, iEndMarker)

    End Function

    Public Overloads Property ReceiveTimeOut() As Integer
        Get
            Return m_iReceiveTimeout
        End Get

        Set(ByVal Value As Integer)
            ' Pushes the value to the socket only when it changes, which keeps GetPacket's
            ' repeated assignment of 10 cheap.
            If (m_iReceiveTimeout <> Value) Then
                m_iReceiveTimeout = Value
                If Not m_objTCPClient Is Nothing Then
                    Try
                        m_objTCPClient.ReceiveTimeout = m_iReceiveTimeout
                    Catch ex As Exception

                    End Try
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Fills bytes from index 0 up to the full array length and returns the count. The result is 0
    ''' when the peer has closed gracefully, or -1 on any exception, including a receive timeout.
    ''' OnRecieveData gets the whole array, not just the bytes read.
    ''' </summary>
    Public Function Receive(ByRef bytes() As Byte) As Integer

        Dim nBytesRead As Integer

        Try
            nBytesRead = m_objTCPClient.Client.Receive(bytes, 0, bytes.Length, System.Net.Sockets.SocketFlags.None)
        Catch ex As Exception
            nBytesRead = -1
        End Try

        If nBytesRead > 0 Then

            Dim szTemp As String
            szTemp = System.Text.Encoding.Default.GetString(bytes, 0, nBytesRead)
            RaiseEvent OnRecieveData(Me, New TcpServerEx.TCPServerEventArgs(Thread.CurrentThread.ManagedThreadId, _
           IPAddress, "Recv: " + szTemp, False, bytes, True, PortNo))

        End If

        Return nBytesRead

    End Function

    ''' <summary>
    ''' Returns 0 both when nothing is buffered and when the socket is missing or fails, so callers
    ''' need Connected to tell these cases apart.
    ''' </summary>
    Public Overloads ReadOnly Property Available() As Integer
        Get
            Dim nAvailable As Integer = 0
            If (Not Me.m_objTCPClient Is Nothing) Then
                If Not m_objTCPClient.Client Is Nothing Then
                    Try
                        nAvailable = m_objTCPClient.Client.Available
                    Catch ex As Exception
                        nAvailable = 0
                    End Try
                End If
            End If

            Return nAvailable

        End Get
    End Property

    Public Sub Close()
        Dim bConnected As Boolean = False
        If Not m_objTCPClient Is Nothing Then
            ' Captured before closing so that OnDisconnect reports whether a connection existed.
            ' The event is raised even when there was no client.
            bConnected = m_objTCPClient.Connected
            Try

                m_objTCPClient.Close()
            Catch ex As Exception

            End Try
        End If
        RaiseEvent OnDisconnect(Me, New TcpServerEx.TCPServerEventArgs(Thread.CurrentThread.ManagedThreadId, _
                       IPAddress, "Disconnected", False, Nothing, bConnected, PortNo))

    End Sub

    ''' <summary>
    ''' Closes the wait handle and the client only when called from Dispose(). disposedValue makes
    ''' repeat calls do nothing.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then

                If Not m_objWaitHandle Is Nothing Then
                    Try
                        m_objWaitHandle.Close()
                    Catch ex As Exception

                    End Try
                    m_objWaitHandle = Nothing
                End If

                If Not m_objTCPClient Is Nothing Then
                    Try
                        Me.m_objTCPClient.Close()
                    Catch ex As Exception

                    End Try
                    Me.m_objTCPClient = Nothing
                End If
            End If

        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(ByVal disposing As Boolean).
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub

    Private disposedValue As Boolean = False        ' To detect redundant calls


#End Region
End Class
End Namespace
