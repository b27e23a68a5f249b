' Tests of eWayTokenAPI: the WCF client against the eWAY stand-in that scripts/services.sh starts
' (merchant 87654321 / clinic@standin / StandIn1), and IxmenexEntities on the database.
Public Class EwayTests
    Private Shared ReadOnly Header As New eWAYHeader With {.eWAYCustomerID = "87654321", .Username = "clinic@standin", .Password = "StandIn1"}

    ''' <summary>
    ''' Creates a customer with the given reference and card, expiring in December of the given
    ''' year, and returns the service's customer ID as a Long. The default year of 2099 keeps the
    ''' card from counting as expired; the other address and contact fields are fixed or left empty.
    ''' </summary>
    Private Shared Function NewCustomer(client As managedCreditCardPaymentTestSoapClient, ref As String, card As String, Optional year As Integer = 2099) As Long
        Return CLng(client.CreateCustomer(Header, "Mr", "John", "Smith", "1 Main St", "Carlton", "VIC", "", "3053", "au", "john@example.com", "", "", "", ref, "", "", "", card, "John Smith", 12, year))
    End Function

    <Fact>
    Public Sub CustomerIsCreatedQueriedAndUpdated()
        Dim client As New managedCreditCardPaymentTestSoapClient()
        ' "T" plus 32 hex digits gives each run its own reference, so QueryCustomerByReference
        ' below finds only this customer even when the service keeps customers from earlier runs.
        Dim ref = "T" & Guid.NewGuid.ToString("N")
        Dim id = NewCustomer(client, ref, "4444333322221111")
        Dim c = client.QueryCustomer(Header, id)
        Assert.Equal(ref, c.CustomerRef)
        Assert.Equal("Smith", c.CustomerLastName)
        ' Every field is rewritten, including a new card and an expiry of June 2098. The reference
        ' is kept, so the lookup by reference below still reaches this customer.
        Assert.True(client.UpdateCustomer(Header, id, "Mrs", "Jane", "Doe", "2 High St", "Fitzroy", "VIC", "", "3065", "au", "jane@example.com", "", "", "", ref, "", "", "", "5105105105105100", "Jane Doe", 6, 2098))
        c = client.QueryCustomerByReference(Header, ref)
        Assert.Equal("Doe", c.CustomerLastName)
        Assert.Equal("Jane Doe", c.CCName)
        Assert.Equal(2098, c.CCExpiryYear)
    End Sub

    <Fact>
    Public Sub TokenPaymentsAreApprovedAndListed()
        Dim client As New managedCreditCardPaymentTestSoapClient()
        Dim id = NewCustomer(client, "T" & Guid.NewGuid.ToString("N"), "4444333322221111")
        ' Amounts go to the service in cents. ewayTrxnStatus and ewayReturnAmount come back as
        ' strings, so they are compared with "True" and "1500" and not with a Boolean and a
        ' number.
        Dim r = client.ProcessPayment(Header, id, 1500, "INV1", "visit")
        Assert.Equal("True", r.ewayTrxnStatus)
        Assert.Equal("1500", r.ewayReturnAmount)
        Assert.Equal("True", client.ProcessPaymentWithCVN(Header, id, 2000, "INV2", "visit", "123").ewayTrxnStatus)
        Assert.Equal("True", client.ProcessPaymentWithBeagle(Header, id, 2500, "INV3", "visit", "123", "127.0.0.1", "AU").ewayTrxnStatus)
        Dim list = client.QueryPayment(Header, id)
        ' The list must come back in the order the payments were made: 1500, 2000, 2500. Each has
        ' Result 1, and the first carries the transaction number that ProcessPayment returned.
        Assert.Equal({1500, 2000, 2500}, list.Select(Function(t) t.TotalAmount))
        Assert.All(list, Sub(t) Assert.Equal(1, t.Result))
        Assert.Equal(r.ewayTrxnNumber, list(0).ewayTrxnNumber)
    End Sub

    <Fact>
    Public Sub EntitiesAreSavedAndReadBackThroughANewContext()
        ' Keys are set on the client side, so each row can be found again by key in a later
        ' context without reading anything back from this one.
        Dim parent As New eWayTokenAPI.Parent With {.ParentID = Guid.NewGuid, .FamilyName = "Nguyen", .StatementsByEmail = True, .HICAPSClick_Counter = 2}
        ' The values test the column mappings: a Single, a Decimal, 200 (which needs an unsigned
        ' byte), a byte array holding 255, and DOB left unset so it must read back as null.
        Dim patient As New eWayTokenAPI.Patient With {.PatientID = Guid.NewGuid, .ParentID = parent.ParentID, .FirstName = "Lan", .LastName = "Nguyen",
            .DateCreated = New Date(2024, 5, 1), .ReminderCallForAppointmentDate = New Date(2024, 6, 1), .PercentDiscount = 12.5F, .ProviderBalance = 10.25D,
            .OffProgramSchedulePayNoOfInstallments = 200, .Fingerprint = {1, 2, 255}, .KeepWithPreferredDC = True}
        Dim account As New eWayTokenAPI.BankAccount With {.BankAccountID = Guid.NewGuid, .AccountName = "Clinic", .AccountType = "Stripe", .StripeApikey = "sk_1"}
        ' This context only inserts. Disposing it means every read below comes from the database
        ' and not from entities this context is tracking.
        Using db As New eWayTokenAPI.IxmenexEntities()
            db.Parents.Add(parent)
            db.Patients.Add(patient)
            db.BankAccounts.Add(account)
            db.SaveChanges()
        End Using
        Using db As New eWayTokenAPI.IxmenexEntities()
            ' Single throws if no patient or more than one patient has this parent ID, so the
            ' query also checks that exactly one row was saved.
            Dim p = db.Patients.Single(Function(x) x.ParentID = parent.ParentID)
            Assert.Equal("Lan", p.FirstName)
            Assert.Equal(12.5F, p.PercentDiscount)
            Assert.Equal(10.25D, p.ProviderBalance)
            ' 200 comes back as a Byte, which shows the column keeps values above 127 without a
            ' sign change.
            Assert.Equal(CByte(200), p.OffProgramSchedulePayNoOfInstallments)
            Assert.Equal(New Byte() {1, 2, 255}, p.Fingerprint)
            Assert.True(p.KeepWithPreferredDC)
            Assert.Null(p.DOB)
            Assert.Equal(2, db.Parents.Find(parent.ParentID).HICAPSClick_Counter)
            ' Both entities are tracked by this context, one loaded by Single and one by Find, so
            ' SaveChanges writes the two changes without any explicit update call.
            p.Email = "lan@example.com"
            db.BankAccounts.Find(account.BankAccountID).StripeApikey = "sk_2"
            db.SaveChanges()
        End Using
        ' A third, fresh context shows that both updates reached the database.
        Using db As New eWayTokenAPI.IxmenexEntities()
            Assert.Equal("lan@example.com", db.Patients.Find(patient.PatientID).Email)
            Assert.Equal("sk_2", db.BankAccounts.Find(account.BankAccountID).StripeApikey)
        End Using
    End Sub
End Class
