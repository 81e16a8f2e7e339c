' Talks to a fan unit over UDP port 4000 and keeps its last known state in public fields.
' StatusReq sends the fixed request through SndRec. If the reply starts with "master", it walks
' the reply's tag-value records and writes each value into the ECOFanClass object it was given,
' which it also returns. SendUDP wraps a command between a fixed prefix and two end bytes and
' sends it without waiting for a reply. Every call opens and closes its own UdpClient, so the
' calls share no socket state.
Imports System.Net.Sockets
Imports System
Imports HomeSeerAPI
Imports System.Net

Public Class ECOFanClass

    ''' <summary>
    ''' The fields below hold values as StatusReq decodes them from a reply; a field whose tag is
    ''' absent from a reply keeps its earlier value.
    ''' </summary>
    Public RootId As Integer
    Public ECOFanip As String
    ''' <summary>
    ''' Set to 1 after StatusReq gets a non-empty reply whose first byte is not zero, and to 0
    ''' otherwise.
    ''' </summary>
    Public Connected As Integer
    Public Power As Integer
    Public Speed As Integer
    Public ManSpeed As Integer
    Public HumSensor As Integer
    Public Humidity As Integer
    Public Mode As Integer
    Public EcoMode As Integer
    Public HumTresh As Integer
    Public AlarmStat As Integer
    Public RelaySensorStat As Integer
    Public PNTimerCountdown As Integer
    Public CurrentNightTimer As Integer
    Public CurrentPartyTimer As Integer
    Public CurrentDeactTimer As Integer
    Public FilterEOLMessage As Integer
    Public HumSensorStat As Integer
    Public RelaySensor As Integer
    Public BoostMode As Integer
    Public b10vSensor As Integer
    Public i10vSensorActTresh As Integer
    Public b10vSensorStat As Integer
    ''' <summary>
    ''' Filled by tag &amp;H1B with that byte's value as decimal text.
    ''' </summary>
    Public SlaveDivSearch As String
    ''' <summary>
    ''' Filled by tag &amp;H1C with four reply bytes joined by dots.
    ''' </summary>
    Public SeachResponseIp As String
    Public CloudServerCntrl As Integer
    Public i10vSensorCurrentStat As Integer

    Public enheter(0, 26) As Integer


    Sub New()

    End Sub

    ''' <summary>
    ''' Sends a fixed status request to UDP port 4000 and returns the first datagram received. An
    ''' exception is logged, and it or no reply within two seconds gives an empty array.
    ''' </summary>
    Public Function SndRec(cmdBytes As Byte(), ipadresse As String)
        Dim sock As New UdpClient()
        Dim RecvBytes As Byte()
        Dim destPoint As IPEndPoint
        Dim ipAddr As IPAddress
        ' initialize UDP socket with a target ip and port
        sock.ExclusiveAddressUse = False
        sock.Client.SetSocketOption(SocketOptionLevel.Socket,
                        SocketOptionName.ReuseAddress, True)

        ' Starts as an empty array, so a timeout or an exception returns zero bytes and StatusReq
        ' can test Length = 0.
        ReDim RecvBytes(-1)
        Try
            ' Parse throws on text that is not an IP address, and the Catch turns that into an
            ' empty result.
            ipAddr = IPAddress.Parse(ipadresse)
            destPoint = New IPEndPoint(ipAddr, 4000)
            ' Connecting fixes the remote end, so Send needs no endpoint and the socket only
            ' accepts datagrams from that address and port.
            sock.Connect(ipadresse, 4000)

            Dim send As Byte() = New Byte() {&H6D, &H6F, &H62, &H69, &H6C, &H65, &H1, &H0, &HD, &HA}
            ' Send the byte array
            sock.Send(send, send.Length)

            ' Receive the reply, if one is waiting within two seconds
            If sock.Client.Poll(2000000, SelectMode.SelectRead) Then RecvBytes = sock.Receive(destPoint)
        Catch ex As Exception
            Console.WriteLine(ex.ToString())
        Finally
            ' Closing in Finally releases the socket on the reply, timeout and exception paths
            ' alike.
            sock.Close()
        End Try
        Return RecvBytes
    End Function

    ''' <summary>
    ''' Builds prefix + cmdBytes + end bytes and sends it once to port 4000 without reading a reply.
    ''' For cmdBytes {&amp;H1, &amp;H0} the packet is 6 + 2 + 2 = 10 bytes, the same bytes SndRec
    ''' sends. Returns the count sent, or 0 when Send throws. A bad address or a Nothing cmdBytes
    ''' throws to the caller, because those steps sit outside the Try.
    ''' </summary>
    Public Function SendUDP(ByVal cmdBytes As Byte(), ipadresse As String)

        Dim sock As New UdpClient()
        Dim ipAddr As IPAddress
        ipAddr = IPAddress.Parse(ipadresse)
        Dim iBytesSent As Integer
        Dim moBil As [Byte]() = _
        New [Byte]() {&H6D, &H6F, &H62, &H69, &H6C, &H65}   '"mobile" command in binary
        Dim endBytes As [Byte]() = _
            New [Byte]() {&HD, &HA}
        Dim destPoint As IPEndPoint = New IPEndPoint(ipAddr, 4000)
        ' Each resize keeps the existing bytes and adds room at the end; targetIndex marks where
        ' the appended part starts.
        Dim targetIndex As Integer = moBil.Length
        Array.Resize(Of [Byte])(moBil, moBil.Length + cmdBytes.Length)
        cmdBytes.CopyTo(moBil, targetIndex)
        targetIndex = moBil.Length
        Array.Resize(Of [Byte])(moBil, moBil.Length + endBytes.Length)
        endBytes.CopyTo(moBil, targetIndex)


        Try
            iBytesSent = sock.Send(moBil, moBil.Length, destPoint)
        Catch ex As Exception
            Console.WriteLine(ex.ToString())
        End Try
        sock.Close()
        Return iBytesSent
    End Function

    ''' <summary>
    ''' Returns startBytes followed by cmdArray, so {1, 2} and {3} give {1, 2, 3}. Array.Resize puts
    ''' a new array in the ByVal parameter, so the caller's startBytes array is left as it was.
    ''' </summary>
    Public Function AddByteCmd(ByVal startBytes As [Byte](), ByVal cmdArray As [Byte]()) As [Byte]()
        Dim targetIndex As Integer = startBytes.Length
        Array.Resize(Of [Byte])(startBytes, startBytes.Length + cmdArray.Length)
        cmdArray.CopyTo(startBytes, targetIndex)
        targetIndex = startBytes.Length
        Return startBytes
    End Function

    ''' <summary>
    ''' Sends the status request, decodes the reply into ECOFan1 and returns that same object; Me is
    ''' not changed unless ECOFan1 is Me. Without a reply it only sets Connected to 0. A reply that
    ''' does not start with "master" sets Connected to 1 and changes no other field.
    ''' </summary>
    Public Function StatusReq(RootDevId As Integer, ipadresse As String, ECOFan1 As ECOFanClass)
        Dim ASCII As System.Text.Encoding = System.Text.Encoding.GetEncoding("us-ascii", _
                                                     New System.Text.EncoderExceptionFallback(), _
                                                     New System.Text.DecoderExceptionFallback())
        Dim sock As New UdpClient()
        Dim RecvBytes As Byte()
        Dim statusS As String
        RecvBytes = SndRec(New [Byte]() {&H6D, &H6F, &H62, &H69, &H6C, &H65, &H1, &H0, &HD, &HA}, ipadresse)
        Try
            ' OrElse short-circuits, so RecvBytes(0) is never read on an empty array.
            If RecvBytes.Length = 0 OrElse RecvBytes(0) = 0 Then
                ECOFan1.Connected = 0
                Return ECOFan1
            Else
                ECOFan1.Connected = 1
            End If

            ' The text is used only for the prefix test. Values are read from the raw bytes, so
            ' bytes above 127 that decode to '?' do not matter.
            statusS = System.Text.Encoding.ASCII.GetString(RecvBytes)

            If Left(statusS, 6) = "master" Then
                statusS = Right(statusS, statusS.Length - 6)
                Dim statusaval As Integer
                ' Index 6 is the first byte after the prefix. The bound is the last index that has
                ' a byte after it, so a 40-byte reply gives i from 6 to 38. Each record is a tag
                ' followed by value bytes. The skip inside a case, plus the increment below it, plus
                ' Next, moves to the next tag. A tag not listed here is taken to have one value byte.
                For i As Integer = 6 To RecvBytes.Length - 2
                    Select Case RecvBytes(i)
                        Case Is = &H3
                            ' Val on a byte gives its plain value, 0 to 255.
                            statusaval = Val(RecvBytes(i + 1))
                            ECOFan1.Power = statusaval
                        Case Is = &H4
                            statusaval = Val(RecvBytes(i + 1))
                            ECOFan1.Speed = statusaval
                        Case Is = &H5
                            statusaval = Val(RecvBytes(i + 1))
                            ECOFan1.ManSpeed = statusaval
                        Case Is = &H6
                            statusaval = Val(RecvBytes(i + 1))
                            ECOFan1.EcoMode = statusaval
                        Case Is = &H8
                            statusaval = Val(RecvBytes(i + 1))
                            ECOFan1.Humidity = statusaval
                        Case Is = &HB
                            statusaval = Val(RecvBytes(i + 1))
                            ECOFan1.HumTresh = statusaval
                            Console.WriteLine("Fuktgrense : " & Str(statusaval))
                        Case Is = &H15
                            statusaval = Val(RecvBytes(i + 1))
                        Case Is = &H9
                            statusaval = Val(RecvBytes(i + 1))
                            ECOFan1.Mode = statusaval
                        Case Is = &HC
                            statusaval = Val(RecvBytes(i + 1))
                            ECOFan1.AlarmStat = statusaval
                        Case Is = &HD
                            statusaval = Val(RecvBytes(i + 1))
                            ECOFan1.RelaySensorStat = statusaval
                        Case Is = &HE
                            ' For each of tags &HE to &H11, the three bytes after the tag are
                            ' added, not combined by place value: 1, 2, 3 give 6. With the skip of
                            ' 3, the next tag is read at i + 5, so the record is taken as the tag
                            ' plus four bytes.
                            statusaval = Val(RecvBytes(i + 1)) + Val(RecvBytes(i + 2)) + Val(RecvBytes(i + 3))
                            i = i + 3
                            ECOFan1.PNTimerCountdown = statusaval
                        Case Is = &HF
                            statusaval = Val(RecvBytes(i + 1)) + Val(RecvBytes(i + 2)) + Val(RecvBytes(i + 3))
                            i = i + 3
                            ECOFan1.CurrentNightTimer = statusaval
                        Case Is = &H10
                            statusaval = Val(RecvBytes(i + 1)) + Val(RecvBytes(i + 2)) + Val(RecvBytes(i + 3))
                            i = i + 3
                            ECOFan1.CurrentPartyTimer = statusaval
                        Case Is = &H11
                            statusaval = Val(RecvBytes(i + 1)) + Val(RecvBytes(i + 2)) + Val(RecvBytes(i + 3))
                            i = i + 3
                            ECOFan1.CurrentDeactTimer = statusaval
                        Case Is = &H12
                            statusaval = Val(RecvBytes(i + 1))
                            ECOFan1.FilterEOLMessage = statusaval
                        Case Is = &H14
                            statusaval = Val(RecvBytes(i + 1))
                            ECOFan1.BoostMode = statusaval
                        Case Is = &H16
                            statusaval = Val(RecvBytes(i + 1))
                            ECOFan1.RelaySensor = statusaval
                        Case Is = &H17
                            statusaval = Val(RecvBytes(i + 1))
                            ECOFan1.b10vSensor = statusaval
                        Case Is = &H19
                            statusaval = Val(RecvBytes(i + 1))
                            ECOFan1.i10vSensorActTresh = statusaval
                        Case Is = &H1A
                            statusaval = Val(RecvBytes(i + 1))
                            ECOFan1.b10vSensorStat = statusaval
                        Case Is = &H1B
                            statusaval = Val(RecvBytes(i + 1))
                            ' The number is stored as text because SlaveDivSearch is a String.
                            ECOFan1.SlaveDivSearch = statusaval
                        Case Is = &H1C
                            Dim ipPart1, ipPart2, ipPart3, ipPart4 As Integer
                            ipPart1 = Val(RecvBytes(i + 1))
                            ipPart2 = Val(RecvBytes(i + 2))
                            ipPart3 = Val(RecvBytes(i + 3))
                            ipPart4 = Val(RecvBytes(i + 4))
                            ' After the skip of 4, the next tag is read at i + 6, just past the
                            ' four address bytes.
                            ECOFan1.SeachResponseIp = CStr(ipPart1) + "." + CStr(ipPart2) + "." + CStr(ipPart3) + "." + CStr(ipPart4)
                            i = i + 4
                        Case Is = &H1F
                            statusaval = Val(RecvBytes(i + 1))
                            ' This skip and the one for &H25 put the next tag at i + 3, two bytes
                            ' after the tag, of which only the first is read.
                            i = i + 1
                        Case Is = &H25
                            statusaval = Val(RecvBytes(i + 1))
                            ECOFan1.i10vSensorCurrentStat = statusaval
                            i = i + 1
                    End Select
                    i = i + 1
                Next
            End If
        Catch ex As Exception
            ' A record near the end of the reply can index past it, and that exception lands here.
            ' Fields set before it keep their new values, and Connected stays 1.
            Console.WriteLine(ex.ToString())
        Finally
            sock.Close()
        End Try

        ' Also reached after a logged exception, so the caller gets ECOFan1 back rather than an
        ' error.
        Return ECOFan1
    End Function
End Class
