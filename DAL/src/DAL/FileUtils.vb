Namespace DAL
    Public Class FileUtils
        ''' <summary>True when version a is later than version b.</summary>
        Public Shared Function VersionGreater(a As Version, b As Version) As Boolean
            Return a.CompareTo(b) > 0
        End Function
    End Class
End Namespace
