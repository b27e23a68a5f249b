Namespace Udp
    Public Class UdpSave
        ''' <summary>Saves the ledger and tells the other programs it changed.</summary>
        Public Shared Sub DoUdpSave(ledger As DAL.Models.Ledger)
            ledger.Save(True)
            SlEventsService.SharedSlEventsService.Send(SlEventTypes.Udp_LedgerSaved, ledger.LedgerID)
        End Sub
    End Class
End Namespace
