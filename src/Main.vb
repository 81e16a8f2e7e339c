' Runs the plugin process. It reads server and instance from key=value command-line arguments,
' opens two HSCF clients to port 10400 on that server with one HSPI object, and connects both with
' retries. Once connected it stores the proxies in hs and callback, registers plugin by name with
' the host, and polls every 30 ms until the link drops or IsShuttingDown becomes true. It then
' shuts plugin IO down if the link was lost, disconnects both clients and ends the process.
Imports System
Imports System.Threading
Imports HomeSeerAPI


Module Main

    Public plugin As CurrentPlugin = New CurrentPlugin
    Public WithEvents client As HSCF.Communication.ScsServices.Client.IScsServiceClient(Of IHSApplication)
    Private WithEvents clientCallback As HSCF.Communication.ScsServices.Client.IScsServiceClient(Of IAppCallbackAPI)
    Dim host As IHSApplication
    Dim appAPI As HSPI

    Sub Main()
        Dim server As String
        server = "127.0.0.1"
        ' Keys are lower-cased before matching but values are not. An argument such as server=a=b
        ' keeps only "a", the text between the first and second '='. Unknown keys are ignored.
        For Each s As String In My.Application.CommandLineArgs
            Dim parts() As String = s.Split(New Char() {"="c})
            Select Case parts(0).ToLower
                Case "server"
                    server = parts(1)
                Case "instance"
                    Try
                        instance = parts(1)

                    Catch ex As Exception
                        ' An instance argument with no '=' has no parts(1), and the resulting
                        ' exception leaves instance empty.
                        instance = ""
                    End Try

            End Select
        Next
        appAPI = New HSPI
        Console.WriteLine("Connecting to server at " & server & "...")

        client = HSCF.Communication.ScsServices.Client.ScsServiceClientBuilder.CreateClient(Of IHSApplication)(New HSCF.Communication.Scs.Communication.EndPoints.Tcp.ScsTcpEndPoint(server, 10400), appAPI)
        ' Both clients take the same appAPI object as their client-side target.
        clientCallback = HSCF.Communication.ScsServices.Client.ScsServiceClientBuilder.CreateClient(Of IAppCallbackAPI)(New HSCF.Communication.Scs.Communication.EndPoints.Tcp.ScsTcpEndPoint(server, 10400), appAPI)

        Dim retries As Integer = 1
        ' A timeout raises retries and loops straight back with no pause, so there are at most
        ' five attempts (retries 1 to 5). After the fifth timeout, or on any other error, both
        ' clients are disposed and Main returns after 4 seconds.
        While retries < 6
            Try
                client.Connect()
                clientCallback.Connect()
                host = client.ServiceProxy
                ' Reading APIVersion goes through the proxy, so an unusable connection throws
                ' here, inside the retry Try, rather than later.
                Dim v = host.APIVersion
                callback = clientCallback.ServiceProxy
                Dim v2 = callback.APIVersion
                Exit While
            Catch ex As Exception
                Console.WriteLine("Cannot connect attempt " + retries.ToString + ": " + ex.Message)
                If ex.Message.ToLower.Contains("timeout occurred.") Then
                    retries = retries + 1
                    If retries < 6 Then
                        Continue While
                    End If
                End If
                If client IsNot Nothing Then
                    client.Dispose()
                    client = Nothing
                End If
                If clientCallback IsNot Nothing Then
                    clientCallback.Dispose()
                    clientCallback = Nothing
                End If
                SleepSeconds(4)

                Exit Sub
            End Try
        End While

        Try
            callback = callback ' force early error if not connected
            hs = host
            host.Connect(plugin.Name, "")
            Console.WriteLine("Connected, waiting to be initialized...")
            ' Client_Disconnected only logs, so this poll is what reacts to a lost link: it ends
            ' when the client leaves the Connected state or IsShuttingDown is set.
            Do
                Thread.Sleep(30)
            Loop While client.CommunicationState = HSCF.Communication.Scs.Communication.CommunicationStates.Connected And Not IsShuttingDown
            If Not IsShuttingDown Then
                plugin.ShutdownIO()
                Console.WriteLine("Connection lost, exiting")
            Else
                Console.WriteLine("Shutting down plugin")
            End If
            client.Disconnect()
            clientCallback.Disconnect()
            ' The End statement that follows stops the whole process right after this pause.
            SleepSeconds(2)
            End
        Catch ex As Exception
            Console.WriteLine("Cannot connect(2): " + ex.Message)
            SleepSeconds(2)
            End
        End Try

    End Sub
    Private Sub Client_Disconnected(ByVal sender As Object, ByVal e As EventArgs) Handles client.Disconnected
        Console.WriteLine("Disconnected from server - client")
    End Sub
    ''' <summary>
    ''' Blocks the calling thread for secs * 1000 ms, so 4 gives a 4000 ms pause.
    ''' </summary>
    Private Sub SleepSeconds(ByVal secs As Integer)
        Thread.Sleep(secs * 1000)
    End Sub


End Module
