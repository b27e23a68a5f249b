''' <summary>
''' Records a write-off against a patient's care program by saving three linked rows in order: a
''' ledger marked fully paid, a payment of the same amount, and a junction joining them. The
''' junction is saved last because it needs the IDs produced by the two earlier saves. The three
''' saved objects remain available through the properties.
''' </summary>
Public Class WriteOff
    Public Property Ledger As DAL.Models.Ledger

    Public Property LedgerPaymentLink As DAL.Models.LedgerPaymentJunction

    Public Property Payment As DAL.Models.Payment

    Public Sub New(patientId As Guid, pcpId As Guid, amount As Decimal, writeOffDate As Date, Optional doctorId As Guid = Nothing, Optional bankAccountId As Guid = Nothing)

        ' The parent is looked up once and stamped on both the ledger and the payment.
        Dim parentId As Guid = DAL.DatabaseUtils.ExecuteScalarAsGuid(String.Format("Select ParentID FROM Patients WHERE PatientID = '{0}'", patientId))

        '' Insert Ledger
        Ledger = New DAL.Models.Ledger
        With Ledger
            .PaidAmount = amount
            .Paid = True
            .LedgerDate = writeOffDate
            .PatientID = patientId
            .PatientsCareProgramID = pcpId
            .DoctorID = doctorId
            .UserID = DAL.Properties.CurrentUserId
            .ProductID = DAL.Models.Product.GetSystemProduct(DAL.Models.Product.SystemProducts.WriteOff).ProductID
            .ParentID = parentId
            .Save(True)
        End With

        '' Insert Payment
        Payment = New DAL.Models.Payment
        With Payment
            .Amount = amount
            .Date = writeOffDate
            .ParentID = parentId
            .PaymentMethodID = DAL.PaymentMethod.GetOneByMethodName(DAL.PaymentMethod.Methods.WriteOff).PaymentMethodID
            ' When the caller omits bankAccountId, it arrives as Guid.Empty.
            .BankAccountID = bankAccountId
            .Save(True)
        End With

        '' Insert Junction
        LedgerPaymentLink = New DAL.Models.LedgerPaymentJunction
        With LedgerPaymentLink
            .LedgerID = Ledger.LedgerID
            .PaymentID = Payment.PaymentID
            .PaidAmount = amount
            ' Numbers come from the WriteOff prefix series, separate from the Payment series used
            ' when prepaid credit is allocated.
            .PaymentNo = DAL.Models.SystemSettings.GetNextPaymentNo(DAL.Models.SystemSettings.PaymentPrefixes.WriteOff)
            .Save(True)
        End With
    End Sub
End Class
