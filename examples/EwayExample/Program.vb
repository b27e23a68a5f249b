''' <summary>
''' EwayExample.exe CARDNUMBER AMOUNT_IN_CENTS: makes an eWAY managed customer for the card, charges
''' it, lists the customer's payments, then saves a patient holding the customer id as its eWayToken
''' and reads it back through IxmenexEntities.
''' </summary>
Module Program
    Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.WriteLine("usage: EwayExample.exe CARDNUMBER AMOUNT_IN_CENTS")
            Return 2
        End If
        Dim s = ConfigurationManager.AppSettings
        Dim header As New eWAYHeader With {.eWAYCustomerID = s("EwayCustomerID"), .Username = s("EwayUsername"), .Password = s("EwayPassword")}
        Dim client As New managedCreditCardPaymentTestSoapClient()
        ' Ticks make the reference, and the invoice reference built from it, differ on each run.
        Dim ref = "EX" & DateTime.Now.Ticks
        ' The card number is the first argument. The expiry is month 12 of next year, so it is in
        ' the future whenever this runs. The result is converted to Long and used as the customer
        ' id by the later calls.
        Dim id = CLng(client.CreateCustomer(header, "Ms", "Jane", "Citizen", "1 Main St", "Carlton", "VIC", "", "3053", "au", "jane@example.com", "", "", "", ref, "", "", "", args(0), "Jane Citizen", 12, DateTime.Now.Year + 1))
        Console.WriteLine($"managed customer {id} ({ref})")
        ' The amount comes from the second argument in cents. CInt throws if that text is not a
        ' number.
        Dim r = client.ProcessPayment(header, id, CInt(args(1)), "INV-" & ref, "example charge")
        Console.WriteLine($"payment {r.ewayTrxnNumber}: approved={r.ewayTrxnStatus} {r.ewayTrxnError} auth={r.ewayAuthCode}")
        For Each t In client.QueryPayment(header, id)
            Console.WriteLine($"  {t.TransactionDate:yyyy-MM-dd HH:mm} {t.ewayTrxnNumber} {t.TotalAmount} result={t.Result} {t.ResponseText}")
        Next
        client.Close()
        Using db As New IxmenexEntities()
            ' The customer id is stored as text in eWayToken; the read-back below looks the
            ' patient up by the same text.
            db.Patients.Add(New Patient With {.PatientID = Guid.NewGuid, .ParentID = Guid.NewGuid, .FirstName = "Jane", .LastName = "Citizen", .DateCreated = Now, .ReminderCallForAppointmentDate = Now, .eWayToken = CStr(id)})
            db.SaveChanges()
        End Using
        ' A second context is used, so the patient is queried from the database and not taken from
        ' the first context's tracked entity.
        Using db As New IxmenexEntities()
            ' Single throws if no patient, or more than one, holds this token.
            Dim p = db.Patients.Single(Function(x) x.eWayToken = CStr(id))
            Console.WriteLine($"patient {p.PatientID}: {p.FirstName} {p.LastName}, eWAY token {p.eWayToken}")
        End Using
        Return 0
    End Function
End Module
