' Shows a patient's balance in a care programme, writes an amount off and shows the balance again.
' Usage: AccountsExample.exe patientId pcpId amount (database: App.config "Sldb").
Module Program
    Sub Main(args As String())
        If args.Length <> 3 Then
            Console.WriteLine("usage: AccountsExample.exe patientId pcpId amount")
            Environment.Exit(2)
        End If
        Dim patientId = Guid.Parse(args(0)), pcpId = Guid.Parse(args(1))
        Show("before", patientId, pcpId)
        Dim w As New Accounts.WriteOff(patientId, pcpId, Decimal.Parse(args(2), Globalization.CultureInfo.InvariantCulture), Today)
        Console.WriteLine($"written off {w.Payment.Amount} as payment {w.LedgerPaymentLink.PaymentNo}")
        Show("after", patientId, pcpId)
    End Sub

    Private Sub Show(title As String, patientId As Guid, pcpId As Guid)
        Dim b As New Accounts.Balance(patientId, pcpId)
        Console.WriteLine($"{title}: billed {b.Billed}, paid {b.Paid + b.PaidByPpc}, payable {b.Payable}, pre-paid credit {b.PpCreditAvailable}")
        b.SubItems.ForEach(Sub(s) Console.WriteLine($"  {s.LedgerDate:yyyy-MM-dd} {s.ProductType,-8} billed {s.Billed,8} paid {s.Paid + s.PaidByPpc,8} balance {s.RunningBalance,8}"))
    End Sub
End Module
