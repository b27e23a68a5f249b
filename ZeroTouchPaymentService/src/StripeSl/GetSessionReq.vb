Namespace Global.StripeSl
    Public Class GetSessionReq
        ''' <summary>
        ''' What the practice put in a checkout session's metadata when it made the checkout link: whose
        ''' card or ledgers it is for, and the short link (DataKey) that led to it. LedgerIds is a
        ''' comma-separated list; no ledgers means a card capture only.
        ''' </summary>
        Public Class MetadataClass
            Public Property PatientId As Guid
            Public Property BankAccountId As Guid
            Public Property LedgerIds As List(Of Guid)
            Public Property SaveForNextTime As Boolean
            Public Property RequestId As Guid
            Public Property Source As String
            Public Property DataKey As String

            Public Sub New(metadata As Dictionary(Of String, String))
                Dim value = Function(key As String) If(metadata IsNot Nothing AndAlso metadata.ContainsKey(key), metadata(key), Nothing)
                PatientId = Clean.CleanGuid(value("PatientId"))
                BankAccountId = Clean.CleanGuid(value("BankAccountId"))
                LedgerIds = Clean.CleanString(value("LedgerIds"), "").Split({","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(id) Clean.CleanGuid(id.Trim())).ToList()
                SaveForNextTime = Clean.CleanBoolean(value("SaveForNextTime"))
                RequestId = Clean.CleanGuid(value("RequestId"))
                Source = Clean.CleanString(value("Source"), "")
                DataKey = value("DataKey")
            End Sub
        End Class
    End Class
End Namespace
