' Runs a TCP service that takes signed requests to replace DNS host records and applies them by
' launching dnscmd.exe. ConnListener accepts connections and hands each socket to a new
' ClientConn. The ClientConn sends a challenge, collects one length-prefixed request, checks its
' SHA-1 signature against CfgPWBA and that challenge, and parses it. It then drives dnscmd through
' a chain of process runs, each exit event starting the next, until a result code (plus optional
' text) is sent back and the connection closes. The receive, accept and process-exit handlers all
' take GlobalLockObj, so those handlers run one at a time.
Imports System.Net.Sockets
Imports System.Text
Imports System.IO
Imports System.Diagnostics
Imports System.Security.Cryptography
Imports System.Net

#Region "ClientConn"
''' <summary>
''' Holds the state for one connection. The receive buffer grows to the announced packet length,
''' UdData holds the parsed request, and ExecuteStage and ExecuteIpIdx track progress through the
''' dnscmd runs.
''' </summary>
Public Class ClientConn

  ''' <summary>
  ''' Parsed request. HostName is "@" when the request gives an empty host name, and RecType takes
  ''' the record type from HostAddresses(0) alone.
  ''' </summary>
  Private Class UpdateData
    Friend ZoneName As String
    Friend HostName As String
    Friend HostAddresses As New List(Of IPAddress)
    Friend TTL As Integer
  End Class

  Friend Sock As Socket
  ''' <summary>
  ''' Set by Shutdown; callbacks that fire afterwards see it and return without touching the socket
  ''' or process.
  ''' </summary>
  Friend ShuttingDown As Boolean = False
  ''' <summary>
  ''' Refreshed on every completed receive and every dnscmd exit.
  ''' </summary>
  Friend LastActivity As DateTime = DateTime.UtcNow
  ''' <summary>
  ''' Starts at 256 bytes and is enlarged with ReDim Preserve once the length header announces a
  ''' longer packet; RcvBufPos counts the bytes received so far.
  ''' </summary>
  Private RcvBuf(255) As Byte
  Private RcvBufPos As Integer = 0
  ''' <summary>
  ''' The 16 bytes filled by Module1.MyRandom.GetBytes are sent to the client and mixed into the
  ''' signature check, which ties a signed request to this connection.
  ''' </summary>
  Private Challenge(15) As Byte
  Private UdData As UpdateData
  Private WithEvents proc As Process
  ''' <summary>
  ''' Stage 0 deletes the CNAME, stage 1 deletes A/AAAA records, and stage 2 adds one record for
  ''' HostAddresses(ExecuteIpIdx).
  ''' </summary>
  Private ExecuteStage As Integer = 0
  Private ExecuteIpIdx As Integer = 0

  Sub New()
    Module1.MyRandom.GetBytes(Challenge)
  End Sub


#Region "Shutdown/Start"
  Friend Sub Start()

    'Send challenge
    Dim ChallengePacket(23) As Byte
    Encoding.ASCII.GetBytes("FENLERIO").CopyTo(ChallengePacket, 0)
    ' Byte 7 is set to 1 after the text copy, replacing the eighth ASCII character; bytes 8-23
    ' then carry the challenge.
    ChallengePacket(7) = 1
    Challenge.CopyTo(ChallengePacket, 8)
    Try
      ' The send is not awaited; only a failure to start it closes the connection.
      Sock.BeginSend(ChallengePacket, 0, 24, SocketFlags.None, Nothing, Nothing)
    Catch
      Shutdown()
      Exit Sub
    End Try

    'Begin receiving
    Try
      Sock.BeginReceive(RcvBuf, 0, RcvBuf.Length, SocketFlags.None, AddressOf Receive_Callback, Nothing)
    Catch
      Shutdown()
    End Try
  End Sub


  ''' <summary>
  ''' Repeated calls from error paths and the send-completion callback do nothing after the first,
  ''' because of the flag.
  ''' </summary>
  Friend Sub Shutdown()
    If ShuttingDown Then Exit Sub
    ShuttingDown = True
    Try
      Sock.Close()
    Catch
    End Try
    If proc IsNot Nothing Then proc.Dispose()
  End Sub

#End Region

#Region "Callback"
  ''' <summary>
  ''' Gathers bytes until the full packet announced by the 2-byte big-endian header is present, then
  ''' verifies, parses and starts the update. No receive is posted after that, so each connection
  ''' handles one request, and bytes beyond TotalLen are ignored.
  ''' </summary>
  Private Sub Receive_Callback(ByVal ia As IAsyncResult)

    SyncLock GlobalLockObj

      'Bail out early if shutting down
      If ShuttingDown Then Exit Sub

      'Update activity pulse
      LastActivity = DateTime.UtcNow

      'End receive
      Dim cb As Integer
      Try
        cb = Sock.EndReceive(ia)
      Catch
        Shutdown()
        Exit Sub
      End Try

      'Check for zero bytes received (socket closed)
      If cb = 0 Then
        ' EndReceive returning 0 means the peer closed its side.
        Shutdown()
        Exit Sub
      End If

      'Increase buffer position
      RcvBufPos += cb

      'If we have two bytes we can determine the total length
      Dim TotalLen As Integer
      If RcvBufPos >= 2 Then

        'Check length
        TotalLen = (CInt(RcvBuf(0)) << 8) + RcvBuf(1)
        ' The length counts the header itself; rejecting values below 32 also guarantees room for
        ' the 2 header bytes and the 20-byte signature that VerifySignature slices off.
        If TotalLen < 32 Then
          Shutdown()
          Exit Sub
        End If

        'Extend buffer if needed
        If RcvBuf.Length < TotalLen Then
          ' For packets over 256 bytes the buffer becomes exactly TotalLen long, so the follow-up
          ' receive asks only for the missing bytes.
          ReDim Preserve RcvBuf(TotalLen - 1)
        End If

        'If we have a complete packet we can continue parsing
        If RcvBufPos >= TotalLen Then

          'Verify signature
          If Not VerifySignature() Then
            If ConsoleMode Then Console.WriteLine("Received update message - Error: incorrect signature")
            ' Result codes are 0 success, 1 bad signature, 2 unparsable request and 3 dnscmd
            ' failure; each one ends the connection once sent.
            SendFinalResponse(1)
            Exit Sub
          End If

          'Parse structure
          If Not TryParseUpdateData() Then
            If ConsoleMode Then Console.WriteLine("Received update message - Error: Failed to parse")
            SendFinalResponse(2)
            Exit Sub
          End If

          'Debug
          If ConsoleMode Then
            Dim IpListStr As String = ""
            For I = 0 To UdData.HostAddresses.Count - 1
              IpListStr &= If(I > 0, ", ", "") & UdData.HostAddresses(I).ToString
            Next
            Console.WriteLine("Received update message: Zone=" & UdData.ZoneName & _
                              ", Hostname=" & UdData.HostName & _
                              ", TTL=" & UdData.TTL & _
                              ", IP addresses=" & IpListStr)
          End If

          'Execute update
          ExecuteUpdate()

          ' The receive is not re-armed; the connection now waits on dnscmd exit events and ends
          ' after SendFinalResponse.
          Exit Sub

        End If
      End If

      'Continue receiving
      Try
        ' Resumes at RcvBufPos so a packet split across reads is stitched together; if only one
        ' header byte has arrived, this runs with RcvBufPos = 1.
        Sock.BeginReceive(RcvBuf, RcvBufPos, RcvBuf.Length - RcvBufPos, SocketFlags.None, AddressOf Receive_Callback, Nothing)
      Catch
        Shutdown()
      End Try

    End SyncLock
  End Sub

#End Region

#Region "VerifySignature / TryParseUpdateData"
  ''' <summary>
  ''' The signature is SHA-1 over the payload (bytes 2 to TotalLen-21), then CfgPWBA, then the
  ''' 16-byte challenge, and it must equal the packet's last 20 bytes. For example, TotalLen = 40
  ''' gives an 18-byte payload at 2..19 and the signature at 20..39.
  ''' </summary>
  Private Function VerifySignature() As Boolean

    'Extract parts from buffer
    Dim TotalLen As Integer = (CInt(RcvBuf(0)) << 8) + RcvBuf(1)
    ' Upper bound TotalLen-23 gives TotalLen-22 elements: the packet minus header and signature.
    Dim ResponseData(TotalLen - 23) As Byte
    Array.Copy(RcvBuf, 2, ResponseData, 0, TotalLen - 22)
    Dim ResponseSig(19) As Byte
    Array.Copy(RcvBuf, TotalLen - 20, ResponseSig, 0, 20)

    '(Re)calculate signature
    Dim HashData(ResponseData.Length + CfgPWBA.Length + 15) As Byte
    Array.Copy(ResponseData, HashData, ResponseData.Length)
    Array.Copy(CfgPWBA, 0, HashData, ResponseData.Length, CfgPWBA.Length)
    Array.Copy(Challenge, 0, HashData, ResponseData.Length + CfgPWBA.Length, 16)
    Dim sha As SHA1 = SHA1.Create()
    Dim Check() As Byte = sha.ComputeHash(HashData)

    'Compare calculated signature against transmitted signature
    For I = 0 To 19
      If Check(I) <> ResponseSig(I) Then Return False
    Next

    'Yes!
    Return True

  End Function

  ''' <summary>
  ''' TotalLen here marks the payload end, before the signature. From byte 2 the payload holds the
  ''' zone length (1-255) and text, then the host length (0 means "@") and text. Next come a 4-byte
  ''' big-endian TTL, an address-size byte (4 for IPv4, anything else read as 16), an address count
  ''' of at least 1, and the addresses. Each read is bounds-checked and returns False rather than
  ''' running into the signature.
  ''' </summary>
  Private Function TryParseUpdateData() As Boolean
    Dim TotalLen As Integer = (CInt(RcvBuf(0)) << 8) + RcvBuf(1) - 20
    Dim Pos As Integer = 2
    UdData = New UpdateData

    'Read zone name
    If RcvBuf(Pos) < 1 OrElse Pos + 1 + RcvBuf(Pos) > TotalLen Then Return False
    UdData.ZoneName = Encoding.ASCII.GetString(RcvBuf, Pos + 1, RcvBuf(Pos))
    If Not IsSafeDnsName(UdData.ZoneName) Then Return False
    Pos += RcvBuf(Pos) + 1

    'Read hostname (@ for apex)
    If Pos + 1 + RcvBuf(Pos) > TotalLen Then Return False
    UdData.HostName = If(RcvBuf(Pos) = 0, "@", Encoding.ASCII.GetString(RcvBuf, Pos + 1, RcvBuf(Pos)))
    If Not IsSafeDnsName(UdData.HostName) Then Return False
    Pos += RcvBuf(Pos) + 1

    'Read TTL
    If Pos + 4 > TotalLen Then Return False
    ' Example: bytes 00 00 0E 10 give a TTL of 3600.
    UdData.TTL = (CInt(RcvBuf(Pos)) << 24) + (CInt(RcvBuf(Pos + 1)) << 16) + (CInt(RcvBuf(Pos + 2)) << 8) + RcvBuf(Pos + 3)
    Pos += 4

    'Read IP address length and number of addresses
    If Pos + 2 > TotalLen Then Return False
    ' Example: a size byte of 4 with count 2 consumes 8 address bytes, while a size byte of 6 is
    ' still read as 16-byte addresses.
    Dim IpLen As Integer = If(RcvBuf(Pos) = 4, 4, 16)
    Pos += 1
    Dim IpCount As Integer = RcvBuf(Pos)
    If IpCount < 1 Then Return False
    Pos += 1

    'Read addresses
    Dim IpBytes(IpLen - 1) As Byte
    For I = 1 To IpCount
      If Pos + IpLen > TotalLen Then Return False
      Array.Copy(RcvBuf, Pos, IpBytes, 0, IpLen)
      UdData.HostAddresses.Add(New IPAddress(IpBytes))
      Pos += IpLen
    Next

    'Return success
    Return True

  End Function

  ''' <summary>
  ''' The names are pasted into a space-separated dnscmd argument string. Any character outside
  ''' letters, digits and -._@* fails here, including spaces, and so do non-ASCII bytes, which ASCII
  ''' decoding turned into '?'.
  ''' </summary>
  Private Shared Function IsSafeDnsName(ByVal name As String) As Boolean
    'Only allow characters that can appear in a DNS name
    For Each ch As Char In name
      If Not (Char.IsLetterOrDigit(ch) OrElse "-._@*".IndexOf(ch) >= 0) Then Return False
    Next
    Return True
  End Function

#End Region

#Region "ExecuteUpdate"
  ''' <summary>
  ''' Starts the dnscmd run for the current stage. Completion comes back asynchronously through
  ''' proc_Exited and ExecuteDone, which call here again for the next step.
  ''' </summary>
  Private Sub ExecuteUpdate()
    Select Case ExecuteStage
      Case 0 'Delete existing CNAME-record
        ExecuteDnsCmd("/recorddelete " & UdData.ZoneName & " " & UdData.HostName & " CNAME /f")
      Case 1 'Delete existing A/AAAA-records
        ExecuteDnsCmd("/recorddelete " & UdData.ZoneName & " " & UdData.HostName & " " & RecType() & " /f")
      Case 2 'Add new A/AAAA-record
        ExecuteDnsCmd("/recordadd " & UdData.ZoneName & " " & UdData.HostName & " " & UdData.TTL & " " & RecType() & " " & UdData.HostAddresses(ExecuteIpIdx).ToString())
    End Select
  End Sub
#End Region

#Region "ExecuteDone"
  ''' <summary>
  ''' Success in stages 0 and 1 moves to the next stage; success in stage 2 moves to the next
  ''' address and stays in stage 2, so the deletes run once per request. Example with two addresses:
  ''' CNAME delete, A delete, add address 0, add address 1, then result 0. Any failure stops the
  ''' chain with result 3 and a message naming the failed step.
  ''' </summary>
  Private Sub ExecuteDone(ByVal success As Boolean, Optional ByVal errMsg As String = Nothing)
    If success Then
      If ExecuteStage < 2 Then
        'Still in progress: continue
        ExecuteStage += 1
        ExecuteUpdate()
      Else
        'Added one IP address completely: check if more
        ExecuteIpIdx += 1
        If ExecuteIpIdx < UdData.HostAddresses.Count Then
          'Add next address
          ExecuteUpdate()
        Else
          'All done!
          SendFinalResponse(0)
        End If
      End If
    Else
      'Operation failed
      Select Case ExecuteStage
        Case 0
          errMsg = "Failed to remove existing CNAME-records: " & errMsg
        Case 1
          errMsg = "Failed to remove existing " & RecType() & "-records: " & errMsg
        Case 2
          errMsg = "Failed to add " & RecType() & "-record for " & UdData.HostAddresses(ExecuteIpIdx).ToString() & ": " & errMsg
      End Select
      SendFinalResponse(3, errMsg)
    End If
  End Sub
#End Region

#Region "SendFinalResponse / RecType"
  ''' <summary>
  ''' The reply is a 2-byte big-endian total length (header included), the result byte, then the
  ''' message in UTF-8; an empty message yields 00 03 result. The send-completion callback calls
  ''' Shutdown, so this reply is the last thing sent.
  ''' </summary>
  Private Sub SendFinalResponse(ByVal result As Byte, Optional ByVal errMsg As String = "")

    If ConsoleMode Then
      Console.WriteLine("Sending response: " & If(result = 0, "OK", "Error " & result & If(errMsg.Length > 0, " - " & errMsg, "")))
    End If

    'Construct outgoing buffer
    Dim MsgBytes() As Byte = Encoding.UTF8.GetBytes(errMsg)
    ' Upper bound Length+2 gives Length+3 bytes.
    Dim SendBytes(MsgBytes.Length + 2) As Byte
    SendBytes(0) = SendBytes.Length >> 8
    SendBytes(1) = SendBytes.Length And &HFF
    SendBytes(2) = result
    If MsgBytes.Length > 0 Then
      Array.Copy(MsgBytes, 0, SendBytes, 3, MsgBytes.Length)
    End If

    'Begin send
    Try
      Sock.BeginSend(SendBytes, 0, SendBytes.Length, SocketFlags.None, Sub(ia2 As IAsyncResult) Shutdown(), Nothing)
    Catch
      Shutdown()
    End Try

  End Sub

  Private Function RecType() As String
    ' Any family other than IPv4 gives AAAA.
    Return If(UdData.HostAddresses(0).AddressFamily <> _
              System.Net.Sockets.AddressFamily.InterNetwork, "AAAA", "A")
  End Function
#End Region

#Region "ExecuteDnsCmd"
  ''' <summary>
  ''' Disposes the previous Process for this connection and starts dnscmd.exe directly, without a
  ''' shell or window. Stdout is redirected so proc_Exited can read an error text, and
  ''' EnableRaisingEvents lets Exited fire. A start failure is reported at once as a failure of the
  ''' current stage.
  ''' </summary>
  Private Sub ExecuteDnsCmd(ByVal params As String)

    'Run DNSCmd.exe to execute update (we're using Process because the
    'managed way of doing this is simply too slow)...
    If ConsoleMode Then
      Console.WriteLine("Executing: dnscmd.exe " & params)
    End If
    If proc IsNot Nothing Then proc.Dispose()
    proc = New Process
    proc.StartInfo.UseShellExecute = False
    proc.StartInfo.ErrorDialog = False
    proc.StartInfo.CreateNoWindow = True
    proc.StartInfo.FileName = "dnscmd.exe"
    If Environment.OSVersion.Version.Major < 6 Then
      proc.StartInfo.WorkingDirectory = My.Application.Info.DirectoryPath
    End If
    proc.StartInfo.Arguments = params
    proc.StartInfo.RedirectStandardOutput = True
    proc.EnableRaisingEvents = True
    Try
      proc.Start()
    Catch ex As Exception
      ExecuteDone(False, "Failed to start dnscmd.exe: " & ex.Message)
      Exit Sub
    End Try

    'Success! (Now we wait for the Exited-event...)
  End Sub

  ''' <summary>
  ''' Takes GlobalLockObj like the socket callbacks. Exit code 0 advances the chain; otherwise the
  ''' first meaningful stdout line is condensed into the error message.
  ''' </summary>
  Private Sub proc_Exited(ByVal sender As Object, ByVal e As EventArgs) Handles proc.Exited
    Dim idx As Integer

    SyncLock GlobalLockObj

      'Bail out early if shutting down
      If ShuttingDown Then Exit Sub

      'Update activity pulse
      LastActivity = DateTime.UtcNow

      'If success, continue
      If proc.ExitCode = 0 Then
        ExecuteDone(True)
        Exit Sub
      End If

      'Extract first line of error message
      Dim errMsg As String = proc.StandardOutput.ReadToEnd()
      While errMsg.Length > 0 AndAlso vbCrLf.IndexOf(errMsg(0)) >= 0
        errMsg = errMsg.Substring(1)
      End While
      idx = errMsg.IndexOf(vbCr)
      If idx >= 0 Then errMsg = errMsg.Substring(0, idx)
      idx = errMsg.IndexOf(vbLf)
      If idx >= 0 Then errMsg = errMsg.Substring(0, idx)
      errMsg = errMsg.Trim()
      While errMsg.IndexOf("  ") >= 0
        errMsg = errMsg.Replace("  ", " ")
      End While
      If errMsg.Length > 64 Then
        errMsg = errMsg.Substring(0, 61) & "..."
      End If

      'Remove weird characters
      Dim sb As New Text.StringBuilder(errMsg.Length)
      ' Characters outside printable ASCII (codes 32-126) become '?'.
      For I = 0 To errMsg.Length - 1
        idx = AscW(errMsg(I))
        sb.Append(If(idx < 32 OrElse idx > 126, "?"c, errMsg(I)))
      Next

      'Mark as complete with error code and error message
      ExecuteDone(False, "dnscmd.exe returned exit code " & proc.ExitCode & If(sb.Length > 0, " / " & sb.ToString, ""))

    End SyncLock
  End Sub
#End Region

End Class
#End Region

#Region "ConnListener"
''' <summary>
''' Owns the listening socket and creates a ClientConn for each accepted connection; a failed start
''' or re-accept shuts it down and sets MyListener to Nothing.
''' </summary>
Public Class ConnListener
  Private sock As Socket
  Private ShuttingDown As Boolean = False
  ''' <summary>
  ''' Shared, so repeated failing Start calls, even on new listener instances, log the error once
  ''' until a start succeeds.
  ''' </summary>
  Private Shared ListenError As Boolean = False

  Friend Sub Start()
    Try

      'Create socket, bind and listen
      sock = New Socket(CfgListenIP.AddressFamily, SocketType.Stream, ProtocolType.Tcp)
      sock.Bind(New IPEndPoint(CfgListenIP, CfgListenPort))
      ' The backlog allows 5 pending connections.
      sock.Listen(5)

      'Begin accept
      sock.BeginAccept(AddressOf Accept_Callback, Nothing)

    Catch ex As Exception

      If Not ListenError Then
        If ConsoleMode Then
          Console.WriteLine("Error starting listening socket: " & ex.Message)
        Else
          EventLog.WriteEntry("fenlerio", "Error starting listening socket: " & ex.Message, EventLogEntryType.Error)
        End If
        ListenError = True
      End If
      Shutdown()
      MyListener = Nothing
      Exit Sub

    End Try

    'Done
    ListenError = False
    If ConsoleMode Then
      Console.WriteLine("Listening for connections on " & CfgListenIP.ToString() & " port " & CfgListenPort.ToString())
    End If
  End Sub

  Friend Sub Shutdown()
    ShuttingDown = True
    Try
      sock.Close()
    Catch
    End Try
  End Sub

  ''' <summary>
  ''' EndAccept errors are only logged and accepting continues; only a failure to post the next
  ''' BeginAccept stops the listener.
  ''' </summary>
  Private Sub Accept_Callback(ByVal ia As IAsyncResult)
    SyncLock GlobalLockObj
      If ShuttingDown Then
        Exit Sub
      End If

      Dim NewSock As Socket = Nothing
      Try
        NewSock = sock.EndAccept(ia)
      Catch ex As Exception
        If ConsoleMode Then
          Console.WriteLine("Error accepting connection: " & ex.Message)
        Else
          EventLog.WriteEntry("fenlerio", "Error accepting connection: " & ex.Message, EventLogEntryType.Warning)
        End If
      End Try

      If NewSock IsNot Nothing Then
        If (ConsoleMode) Then
          Console.WriteLine("Accepted connection from " & DirectCast(NewSock.RemoteEndPoint, IPEndPoint).Address.ToString())
        End If

        'Create new ClientConn and start it
        Dim conn As New ClientConn
        conn.Sock = NewSock
        ' Start runs before the connection is added to ClientConns, and the connection is added
        ' even if Start already shut it down.
        conn.Start()

        'Record it
        ClientConns.Add(conn)
      End If

      'Listen again
      Try
        sock.BeginAccept(AddressOf Accept_Callback, Nothing)
      Catch ex2 As Exception
        If ConsoleMode Then
          Console.WriteLine("Error on BeginAccept: " & ex2.Message)
        Else
          EventLog.WriteEntry("fenlerio", "Error on BeginAccept: " & ex2.Message, EventLogEntryType.Error)
        End If
        Shutdown()
        MyListener = Nothing
      End Try
    End SyncLock
  End Sub
End Class
#End Region
