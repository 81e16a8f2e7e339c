' Stand-in for a ventilation fan unit: it keeps one fan's state, answers status requests and applies
' commands on UDP port 4000, in the framing that the plug-in's ECOFanClass sends and reads.
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Module Fan
    ''' <summary>
    ''' The records of a status reply, in the order sent: tag, the ECOFanClass field it reports and
    ''' the number of value bytes after the tag.
    ''' </summary>
    Private ReadOnly Records As Tuple(Of Byte, String, Integer)() = {
        Tuple.Create(CByte(&H3), "Power", 1), Tuple.Create(CByte(&H4), "Speed", 1),
        Tuple.Create(CByte(&H5), "ManSpeed", 1), Tuple.Create(CByte(&H6), "EcoMode", 1),
        Tuple.Create(CByte(&H8), "Humidity", 1), Tuple.Create(CByte(&H9), "Mode", 1),
        Tuple.Create(CByte(&HB), "HumTresh", 1), Tuple.Create(CByte(&HC), "AlarmStat", 1),
        Tuple.Create(CByte(&HD), "RelaySensorStat", 1), Tuple.Create(CByte(&HE), "PNTimerCountdown", 4),
        Tuple.Create(CByte(&HF), "CurrentNightTimer", 4), Tuple.Create(CByte(&H10), "CurrentPartyTimer", 4),
        Tuple.Create(CByte(&H11), "CurrentDeactTimer", 4), Tuple.Create(CByte(&H12), "FilterEOLMessage", 1),
        Tuple.Create(CByte(&H14), "BoostMode", 1), Tuple.Create(CByte(&H15), "HumSensor", 1),
        Tuple.Create(CByte(&H16), "RelaySensor", 1), Tuple.Create(CByte(&H17), "b10vSensor", 1),
        Tuple.Create(CByte(&H19), "i10vSensorActTresh", 1), Tuple.Create(CByte(&H1A), "b10vSensorStat", 1),
        Tuple.Create(CByte(&H1B), "SlaveDivSearch", 1), Tuple.Create(CByte(&H1C), "SeachResponseIp", 5),
        Tuple.Create(CByte(&H1F), "CloudServerCntrl", 2), Tuple.Create(CByte(&H25), "i10vSensorCurrentStat", 2)}

    ''' <summary>
    ''' Commands that set one field to the value byte.
    ''' </summary>
    Private ReadOnly Setters As New Dictionary(Of Byte, String) From {
        {&H4, "Speed"}, {&H6, "EcoMode"}, {&H9, "Mode"}, {&HB, "HumTresh"},
        {&H15, "HumSensor"}, {&H16, "RelaySensor"}, {&H17, "b10vSensor"}, {&H1F, "CloudServerCntrl"}}

    Private ReadOnly State As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
    Private address As IPAddress = IPAddress.Loopback

    Sub Main(ByVal args As String())
        For Each record In Records
            State(record.Item2) = 0
        Next
        For Each arg As String In args
            Dim parts As String() = arg.Split("="c)
            If parts.Length = 1 Then
                address = IPAddress.Parse(arg)
            ElseIf State.ContainsKey(parts(0)) AndAlso parts(0) <> "SeachResponseIp" Then
                State(parts(0)) = CInt(parts(1))
            Else
                Console.WriteLine("usage: ECOFan.exe [ADDRESS] [FIELD=VALUE]..., FIELD one of " & String.Join(", ", State.Keys.Where(Function(k) k <> "SeachResponseIp")))
                Return
            End If
        Next

        Dim udp As New UdpClient(New IPEndPoint(address, 4000))
        Console.WriteLine("Fan stand-in at " & address.ToString & ":4000")
        Do
            Dim sender As New IPEndPoint(IPAddress.Any, 0)
            Dim reply As Byte() = Handle(udp.Receive(sender))
            If reply IsNot Nothing Then udp.Send(reply, reply.Length, sender)
        Loop
    End Sub

    ''' <summary>
    ''' A datagram is "mobile", pairs of bytes, then CR LF. The pair 1,0 asks for the status, which
    ''' is the answer; the other pairs are commands, applied in order.
    ''' </summary>
    Private Function Handle(ByVal datagram As Byte()) As Byte()
        Dim framed As Boolean = datagram.Length >= 8 AndAlso datagram.Length Mod 2 = 0 AndAlso
            Encoding.ASCII.GetString(datagram, 0, 6) = "mobile" AndAlso
            datagram(datagram.Length - 2) = 13 AndAlso datagram(datagram.Length - 1) = 10
        If Not framed Then
            Console.WriteLine("Ignored, not framed as mobile, pairs, CR LF: " & BitConverter.ToString(datagram))
            Return Nothing
        End If

        Dim reply As Byte() = Nothing
        For i As Integer = 6 To datagram.Length - 4 Step 2
            Dim command As Byte = datagram(i)
            Dim value As Byte = datagram(i + 1)
            If command = 1 AndAlso value = 0 Then
                reply = StatusReply()
                Console.WriteLine("Status request answered")
            ElseIf command = 3 Then
                State("Power") = If(State("Power") = 0, 1, 0)
                Console.WriteLine("Power toggled to " & State("Power"))
            ElseIf command = 5 Then
                State("ManSpeed") = value
                State("Speed") = 4
                Console.WriteLine("ManSpeed set to " & value & ", Speed to 4")
            ElseIf command = &H1E Then
                State("FilterEOLMessage") = 0
                Console.WriteLine("FilterEOLMessage cleared")
            ElseIf Setters.ContainsKey(command) Then
                State(Setters(command)) = value
                Console.WriteLine(Setters(command) & " set to " & value)
            Else
                Console.WriteLine("Unknown command " & command & "," & value)
            End If
        Next
        Return reply
    End Function

    ''' <summary>
    ''' "master", then the records. A timer's value is spread over the first three of its four bytes,
    ''' which StatusReq adds.
    ''' </summary>
    Private Function StatusReply() As Byte()
        Dim reply As New List(Of Byte)(Encoding.ASCII.GetBytes("master"))
        For Each record In Records
            Dim value As Integer = State(record.Item2)
            reply.Add(record.Item1)
            Select Case record.Item3
                Case 4
                    For part As Integer = 0 To 2
                        reply.Add(CByte(Math.Max(0, Math.Min(255, value - 255 * part))))
                    Next
                    reply.Add(0)
                Case 5
                    reply.AddRange(address.GetAddressBytes())
                    reply.Add(0)
                Case Else
                    reply.Add(CByte(value And 255))
                    If record.Item3 = 2 Then reply.Add(0)
            End Select
        Next
        Return reply.ToArray()
    End Function
End Module
