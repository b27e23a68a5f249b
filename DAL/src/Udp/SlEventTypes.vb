Namespace Udp
    ''' <summary>
    ''' Sent as the first part of each datagram and read back by name, so senders and listeners must
    ''' share these names.
    ''' </summary>
    Public Enum SlEventTypes
        ProcessCardPayments
        Udp_CardUpdated
        Udp_LedgerUpdated
        Udp_LedgerSaved
    End Enum

    Public Class SlEventArgs
        Public Property Command As SlEventTypes
        Public Property Id As Guid
        Public Property Parameters As NameValueCollection
    End Class

    ''' <summary>
    ''' Runs on the listener's background thread.
    ''' </summary>
    Public Delegate Sub SlEventReceivedHandler(command As SlEventArgs)
End Namespace
