''' <summary>
''' Holds one patient's membership billing details, read from a data row, with the provider id
''' passed in rather than read from the row. GetErrors checks each field in turn and adds one
''' message for each rule it fails, so a fee of 0 with no bank account gives two messages; PcpId is
''' never checked. IsValid rebuilds that list on every call and is true only when the list is empty.
''' </summary>
Public Class Membership
    Public Property PatientId As Guid
    Public Property PcpId As Guid
    Public Property BankAccountId As Guid
    Public Property MembershipFee As Decimal
    Public Property MembershipFrequency As String
    Public Property MembershipNextPayDate As Date

    Public Sub New(drPcpOrPatient As DataRow, pcpId As Guid)
        PatientId = CleanGuid(drPcpOrPatient("PatientID"))
        Me.PcpId = pcpId
        BankAccountId = DAL.Clean.CleanGuid(drPcpOrPatient("BankAccountID"))
        MembershipFee = DAL.Clean.CleanNumber(drPcpOrPatient("MembershipFee"))
        MembershipFrequency = DAL.Clean.CleanString(drPcpOrPatient("MembershipFrequency"))
        MembershipNextPayDate = DAL.Clean.CleanDate(drPcpOrPatient("MembershipNextPayDate"))
    End Sub

    Public Function IsValid() As Boolean
        Return GetErrors.Count = 0
    End Function

    Public Function GetErrors() As List(Of String)
        Dim errors As New List(Of String)

        If PatientId = Guid.Empty Then errors.Add("Patient is not set")
        If BankAccountId = Guid.Empty Then errors.Add("Bank Account is not set")
        If MembershipFee <= 0 Then errors.Add($"Membership fee is {MembershipFee} :(")
        If String.IsNullOrWhiteSpace(MembershipFrequency) Then errors.Add("Membership Frequency is not set")
        If MembershipNextPayDate = Date.MinValue Then errors.Add("Membership NextPayDate is not set")

        Return errors
    End Function

End Class
