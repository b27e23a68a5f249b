Namespace Udp
    ''' <summary>
    ''' Tells the programs on this machine of changes, and hears theirs: one datagram per event, sent to
    ''' 127.0.0.1 on the port of appSettings "UdpPort" (8410 when unset). Sending needs no listener;
    ''' the first handler added starts this process's listener, Close stops it.
    ''' </summary>
    Public Class SlEventsService
        ''' <summary>
        ''' Created on first use by SharedSlEventsService and then kept for the process.
        ''' </summary>
        Private Shared _shared As SlEventsService
        Private ReadOnly _port As Integer
        Private _listener As UdpClient
        ''' <summary>
        ''' A multicast delegate that is combined and removed under a lock on this instance.
        ''' </summary>
        Private _handlers As SlEventReceivedHandler

        Public Shared ReadOnly Property SharedSlEventsService As SlEventsService
            Get
                ' The lock on the type means that two threads asking at once still get one
                ' instance.
                SyncLock GetType(SlEventsService)
                    ' The setting's text becomes the Integer port; when the setting is unset, 8410
                    ' is used.
                    If _shared Is Nothing Then _shared = New SlEventsService(If(ConfigurationManager.AppSettings("UdpPort"), "8410"))
                    Return _shared
                End SyncLock
            End Get
        End Property

        Public Sub New(port As Integer)
            _port = port
        End Sub

        Public Custom Event SlEventReceived As SlEventReceivedHandler
            AddHandler(value As SlEventReceivedHandler)
                SyncLock Me
                    ' The handler is kept even when the port is taken, so it stays registered
                    ' while receiving nothing.
                    _handlers = [Delegate].Combine(_handlers, value)
                    Try
                        ' Only the first handler, or the first one after Close, starts a listener;
                        ' if binding fails, _listener stays Nothing and the next AddHandler tries
                        ' again.
                        If _listener Is Nothing Then Listen()
                    Catch ex As SocketException
                        ' Another process on this machine owns the port; this process can still
                        ' send.
                        Trace.TraceWarning($"SlEventsService: port {_port} already has a listener: {ex.Message}")
                    End Try
                End SyncLock
            End AddHandler
            RemoveHandler(value As SlEventReceivedHandler)
                SyncLock Me
                    _handlers = [Delegate].Remove(_handlers, value)
                End SyncLock
            End RemoveHandler
            RaiseEvent(command As SlEventArgs)
                ' Handlers run in the order they were added.
                _handlers?.Invoke(command)
            End RaiseEvent
        End Event

        Private Sub Listen()
            ' Binding to loopback means that only programs on this machine can reach the listener.
            _listener = New UdpClient(New IPEndPoint(IPAddress.Loopback, _port))
            ' The thread keeps this local copy because Close sets _listener to Nothing.
            Dim client = _listener
            Dim t As New Threading.Thread(
                Sub()
                    ' Close makes the blocked Receive throw, which ends the loop and the thread.
                    Try
                        Do
                            Dim from As IPEndPoint = Nothing
                            ' Text that Parse rejects gives Nothing and is skipped.
                            Dim e = Parse(Encoding.UTF8.GetString(client.Receive(from)))
                            If e IsNot Nothing Then RaiseEvent SlEventReceived(e)
                        Loop
                    Catch ex As Exception When TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
                    End Try
                End Sub) With {.IsBackground = True}
            ' As a background thread it never keeps the process alive.
            t.Start()
        End Sub

        ''' <summary>Sends "command|id|name=value&amp;..." with each part escaped.</summary>
        Public Sub Send(command As SlEventTypes, Optional id As Guid = Nothing, Optional parameters As NameValueCollection = Nothing)
            ' Escaping keeps any |, & or = inside a key or value from splitting the message; a
            ' Nothing value is sent as empty.
            Dim pairs = If(parameters Is Nothing, New String() {}, parameters.AllKeys.Select(Function(k) Uri.EscapeDataString(k) & "=" & Uri.EscapeDataString(If(parameters(k), ""))).ToArray())
            ' For example, Udp_LedgerSaved with {"a" = "x y"} becomes
            ' "Udp_LedgerSaved|<id>|a=x%20y".
            Dim bytes = Encoding.UTF8.GetBytes($"{command}|{id}|{String.Join("&", pairs)}")
            ' A new unbound client for each send, so sending needs no listener.
            Using client As New UdpClient()
                client.Send(bytes, bytes.Length, New IPEndPoint(IPAddress.Loopback, _port))
            End Using
        End Sub

        Private Shared Function Parse(text As String) As SlEventArgs
            Dim parts = text.Split("|"c)
            Dim command As SlEventTypes
            ' Text without exactly three parts, or with an unknown command, is dropped.
            If parts.Length <> 3 OrElse Not [Enum].TryParse(parts(0), command) Then Return Nothing
            Dim e As New SlEventArgs With {.Command = command, .Id = DAL.Clean.CleanGuid(parts(1)), .Parameters = New NameValueCollection}
            ' An empty parameter part leaves the collection empty.
            For Each pair In parts(2).Split({"&"c}, StringSplitOptions.RemoveEmptyEntries)
                Dim kv = pair.Split("="c)
                e.Parameters.Add(Uri.UnescapeDataString(kv(0)), Uri.UnescapeDataString(kv(1)))
            Next
            Return e
        End Function

        ''' <summary>Stops this process's listener; sending still works.</summary>
        Public Sub Close()
            SyncLock Me
                ' A later AddHandler starts a new listener.
                _listener?.Close()
                _listener = Nothing
            End SyncLock
        End Sub
    End Class
End Namespace
