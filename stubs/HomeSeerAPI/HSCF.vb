' Stand-in for the host's HSCF assembly: a remote call over one TCP connection. A call on a proxy
' goes by interface and method name, with its arguments serialised by BinaryFormatter, to the object
' that the other end serves; calls from the other end come to the object served here. Each incoming
' call runs on its own thread, so a call can call back while its caller waits.
Imports System.IO
Imports System.Net.Sockets
Imports System.Reflection
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Threading
Imports HSCF.Communication.Scs.Communication
Imports HSCF.Communication.Scs.Communication.EndPoints.Tcp

Namespace HSCF.Communication.Scs.Communication
    Public Enum CommunicationStates
        Connected
        Disconnected
    End Enum
End Namespace

Namespace HSCF.Communication.Scs.Communication.EndPoints.Tcp
    Public Class ScsTcpEndPoint
        Public ReadOnly IpAddress As String
        Public ReadOnly TcpPort As Integer

        Public Sub New(ByVal ipAddress As String, ByVal port As Integer)
            Me.IpAddress = ipAddress
            TcpPort = port
        End Sub
    End Class
End Namespace

Namespace HSCF.Communication.ScsServices.Channel

    <Serializable()>
    Friend Class CallMessage
        Public Id As Integer
        Public TypeName As String
        Public MethodName As String
        Public Args As Object()
    End Class

    <Serializable()>
    Friend Class ReplyMessage
        Public Id As Integer
        Public Result As Object
        Public ErrorMessage As String
    End Class

    ''' <summary>
    ''' One TCP connection. It serves localObject to the other end and makes proxies that call the
    ''' object served there. Closed is raised once, when the connection ends from either side.
    ''' </summary>
    Public Class ServiceChannel
        <ThreadStatic()> Private Shared currentChannel As ServiceChannel

        Private ReadOnly tcp As TcpClient
        Private ReadOnly stream As NetworkStream
        Private ReadOnly localObject As Object
        Private ReadOnly pending As New Dictionary(Of Integer, PendingCall)
        Private ReadOnly proxies As New Dictionary(Of Type, Object)
        Private nextId As Integer
        Private serving As Integer
        Private open As Boolean = True

        Public Event Closed As EventHandler

        Private Class PendingCall
            Public ReadOnly Done As New ManualResetEvent(False)
            Public Reply As ReplyMessage
        End Class

        Public Sub New(ByVal tcp As TcpClient, ByVal localObject As Object)
            Me.tcp = tcp
            Me.localObject = localObject
            tcp.NoDelay = True
            stream = tcp.GetStream()
            Dim reader As New Thread(AddressOf ReadLoop)
            reader.IsBackground = True
            reader.Start()
        End Sub

        ''' <summary>
        ''' The channel that the call running on this thread came in on.
        ''' </summary>
        Public Shared ReadOnly Property Current As ServiceChannel
            Get
                Return currentChannel
            End Get
        End Property

        Public ReadOnly Property IsOpen As Boolean
            Get
                Return open
            End Get
        End Property

        Public Function GetProxy(Of T)() As T
            SyncLock proxies
                If Not proxies.ContainsKey(GetType(T)) Then
                    proxies(GetType(T)) = New CallProxy(GetType(T), Me).GetTransparentProxy()
                End If
                Return CType(proxies(GetType(T)), T)
            End SyncLock
        End Function

        Friend Function CallRemote(ByVal typeName As String, ByVal methodName As String, ByVal args As Object()) As Object
            Dim waiter As New PendingCall
            Dim message As New CallMessage With {.TypeName = typeName, .MethodName = methodName, .Args = args}
            SyncLock pending
                If Not open Then Throw New IOException("The connection is closed.")
                nextId += 1
                message.Id = nextId
                pending.Add(message.Id, waiter)
            End SyncLock
            Try
                Write(Pack(message))
            Catch
                SyncLock pending
                    pending.Remove(message.Id)
                End SyncLock
                Throw
            End Try
            waiter.Done.WaitOne()
            If waiter.Reply Is Nothing Then Throw New IOException("The connection was closed before " & methodName & " returned.")
            If waiter.Reply.ErrorMessage IsNot Nothing Then Throw New Exception(waiter.Reply.ErrorMessage)
            Return waiter.Reply.Result
        End Function

        Private Shared Function Pack(ByVal message As Object) As Byte()
            Using buffer As New MemoryStream
                Dim formatter As New BinaryFormatter
                formatter.Serialize(buffer, message)
                Return buffer.ToArray()
            End Using
        End Function

        Private Sub Write(ByVal bytes As Byte())
            SyncLock stream
                Try
                    Dim frame As Byte() = BitConverter.GetBytes(bytes.Length).Concat(bytes).ToArray()
                    stream.Write(frame, 0, frame.Length)
                Catch
                    Close()
                    Throw
                End Try
            End SyncLock
        End Sub

        Private Function ReadExactly(ByVal count As Integer) As Byte()
            Dim bytes(count - 1) As Byte
            Dim done As Integer = 0
            While done < count
                Dim n As Integer = stream.Read(bytes, done, count - done)
                If n = 0 Then Throw New EndOfStreamException()
                done += n
            End While
            Return bytes
        End Function

        Private Sub ReadLoop()
            Try
                Do
                    Dim length As Integer = BitConverter.ToInt32(ReadExactly(4), 0)
                    Dim message As Object
                    Using buffer As New MemoryStream(ReadExactly(length))
                        message = New BinaryFormatter().Deserialize(buffer)
                    End Using
                    Dim reply As ReplyMessage = TryCast(message, ReplyMessage)
                    If reply IsNot Nothing Then
                        Dim waiter As PendingCall = Nothing
                        SyncLock pending
                            If pending.TryGetValue(reply.Id, waiter) Then pending.Remove(reply.Id)
                        End SyncLock
                        If waiter IsNot Nothing Then
                            waiter.Reply = reply
                            waiter.Done.Set()
                        End If
                    Else
                        Dim incoming As CallMessage = DirectCast(message, CallMessage)
                        Dim worker As New Thread(Sub() Serve(incoming))
                        worker.IsBackground = True
                        worker.Start()
                    End If
                Loop
            Catch ex As Exception
            End Try
            Close()
        End Sub

        Private Sub Serve(ByVal incoming As CallMessage)
            currentChannel = Me
            Interlocked.Increment(serving)
            Dim reply As New ReplyMessage With {.Id = incoming.Id}
            Try
                Dim served As Type = localObject.GetType()
                Dim declaring As Type = If(served.GetInterface(incoming.TypeName), served)
                Dim method As MethodInfo = declaring.GetMethods().First(Function(m) m.Name = incoming.MethodName AndAlso m.GetParameters().Length = incoming.Args.Length)
                reply.Result = method.Invoke(localObject, incoming.Args)
            Catch ex As TargetInvocationException
                reply.ErrorMessage = ex.InnerException.Message
            Catch ex As Exception
                reply.ErrorMessage = ex.Message
            End Try
            Dim bytes As Byte()
            Try
                bytes = Pack(reply)
            Catch ex As Exception
                bytes = Pack(New ReplyMessage With {.Id = incoming.Id, .ErrorMessage = ex.Message})
            End Try
            Try
                Write(bytes)
            Catch ex As Exception
            End Try
            Interlocked.Decrement(serving)
        End Sub

        ''' <summary>
        ''' Closes the connection once the calls that came in on it have answered, or after five
        ''' seconds.
        ''' </summary>
        Public Sub Disconnect()
            SpinWait.SpinUntil(Function() serving = 0, 5000)
            Close()
        End Sub

        Public Sub Close()
            Dim waiting As List(Of PendingCall)
            SyncLock pending
                If Not open Then Return
                open = False
                waiting = pending.Values.ToList()
                pending.Clear()
            End SyncLock
            tcp.Close()
            For Each waiter As PendingCall In waiting
                waiter.Done.Set()
            Next
            RaiseEvent Closed(Me, EventArgs.Empty)
        End Sub
    End Class

    ''' <summary>
    ''' Turns each call on the transparent proxy into a call over the channel.
    ''' </summary>
    Friend Class CallProxy
        Inherits RealProxy

        Private ReadOnly channel As ServiceChannel

        Public Sub New(ByVal served As Type, ByVal channel As ServiceChannel)
            MyBase.New(served)
            Me.channel = channel
        End Sub

        Public Overrides Function Invoke(ByVal msg As IMessage) As IMessage
            Dim callMessage As IMethodCallMessage = DirectCast(msg, IMethodCallMessage)
            Try
                Dim result As Object = channel.CallRemote(callMessage.MethodBase.DeclaringType.FullName, callMessage.MethodName, callMessage.Args)
                Return New ReturnMessage(result, Nothing, 0, callMessage.LogicalCallContext, callMessage)
            Catch ex As Exception
                Return New ReturnMessage(ex, callMessage)
            End Try
        End Function
    End Class

End Namespace

Namespace HSCF.Communication.ScsServices.Client

    Public Interface IScsServiceClient(Of T)
        Inherits IDisposable
        Event Disconnected As EventHandler
        Sub Connect()
        Sub Disconnect()
        ReadOnly Property ServiceProxy As T
        ReadOnly Property CommunicationState As CommunicationStates
    End Interface

    Public Class ScsServiceClientBuilder
        Public Shared Function CreateClient(Of T)(ByVal endPoint As ScsTcpEndPoint, ByVal clientObject As Object) As IScsServiceClient(Of T)
            Return New ScsServiceClient(Of T)(endPoint, clientObject)
        End Function
    End Class

    ''' <summary>
    ''' A connection to a server that serves T; clientObject answers the calls that the server makes.
    ''' </summary>
    Friend Class ScsServiceClient(Of T)
        Implements IScsServiceClient(Of T)

        Private ReadOnly endPoint As ScsTcpEndPoint
        Private ReadOnly clientObject As Object
        Private channel As Channel.ServiceChannel

        Public Event Disconnected As EventHandler Implements IScsServiceClient(Of T).Disconnected

        Public Sub New(ByVal endPoint As ScsTcpEndPoint, ByVal clientObject As Object)
            Me.endPoint = endPoint
            Me.clientObject = clientObject
        End Sub

        ''' <summary>
        ''' A refused connection fails at once; one that gets no answer fails after five seconds.
        ''' </summary>
        Public Sub Connect() Implements IScsServiceClient(Of T).Connect
            Dim tcp As New TcpClient()
            Try
                If Not tcp.ConnectAsync(endPoint.IpAddress, endPoint.TcpPort).Wait(5000) Then
                    Throw New TimeoutException("No answer from " & endPoint.IpAddress & ": timeout occurred.")
                End If
            Catch ex As AggregateException
                tcp.Close()
                Throw ex.InnerException
            Catch
                tcp.Close()
                Throw
            End Try
            channel = New Channel.ServiceChannel(tcp, clientObject)
            AddHandler channel.Closed, Sub(sender, e) RaiseEvent Disconnected(Me, EventArgs.Empty)
        End Sub

        Public Sub Disconnect() Implements IScsServiceClient(Of T).Disconnect
            If channel IsNot Nothing Then channel.Disconnect()
        End Sub

        Public ReadOnly Property ServiceProxy As T Implements IScsServiceClient(Of T).ServiceProxy
            Get
                Return channel.GetProxy(Of T)()
            End Get
        End Property

        Public ReadOnly Property CommunicationState As CommunicationStates Implements IScsServiceClient(Of T).CommunicationState
            Get
                If channel IsNot Nothing AndAlso channel.IsOpen Then Return CommunicationStates.Connected
                Return CommunicationStates.Disconnected
            End Get
        End Property

        Public Sub Dispose() Implements IDisposable.Dispose
            Disconnect()
        End Sub
    End Class

End Namespace
