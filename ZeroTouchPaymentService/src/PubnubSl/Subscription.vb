Namespace Global.PubnubSl
    ''' <summary>
    ''' StopAll, when the service stops, ends every subscription started before it.
    ''' </summary>
    Public Module Subscriptions
        Friend Generation As Integer

        Public Sub StopAll()
            Threading.Interlocked.Increment(Generation)
        End Sub
    End Module

    ''' <summary>
    ''' Receives the messages published on T's channel (named after T) from then on, by long-polling
    ''' the PubNub subscribe address (appSettings "PubNubAddress") on a background thread that ends
    ''' with the service.
    ''' </summary>
    Public Class Subscription(Of T)
        Public Event MessageReceived(message As T)

        Public Sub Init()
            Dim url = $"{ConfigurationManager.AppSettings("PubNubAddress").TrimEnd("/"c)}/subscribe/{GetType(T).Name}"
            ' The first answer holds no messages, only the channel's timetoken now. When PubNub can't be
            ' reached the thread starts from 0, everything the channel will have kept.
            Dim timetoken As Long = 0
            Try
                timetoken = Poll(url)("t")
            Catch ex As Net.WebException
            End Try
            ' The long poll holds a connection all the time: one more for this address, so other calls don't wait on it.
            Net.ServicePointManager.FindServicePoint(New Uri(url)).ConnectionLimit += 1
            Dim generation = Subscriptions.Generation
            Dim listener As New Threading.Thread(Sub() Listen(url, timetoken, generation)) With {.IsBackground = True}
            listener.Start()
        End Sub

        Private Sub Listen(url As String, timetoken As Long, generation As Integer)
            Do While generation = Subscriptions.Generation
                Try
                    Dim answer = Poll($"{url}?t={timetoken}")
                    If generation <> Subscriptions.Generation Then Return
                    timetoken = answer("t")
                    For Each message In answer("m")
                        RaiseEvent MessageReceived(message.ToObject(Of T)())
                    Next
                Catch ex As Exception
                    ' Aborted with the rest of the program: nothing to log.
                    If TypeOf If(ex.InnerException, ex) Is Threading.ThreadAbortException Then Return
                    ZeroTouchPaymentService.ztpEventLog.WriteToFileLog("PubnubSl.Subscription", ex, {url})
                    Threading.Thread.Sleep(1000)
                End Try
            Loop
        End Sub

        Private Shared Function Poll(url As String) As Newtonsoft.Json.Linq.JObject
            Using client As New Net.WebClient With {.Encoding = Text.Encoding.UTF8}
                Return Newtonsoft.Json.Linq.JObject.Parse(client.DownloadString(url))
            End Using
        End Function
    End Class
End Namespace
