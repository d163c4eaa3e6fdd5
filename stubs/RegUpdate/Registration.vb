' Stand-in for the licence library: it has no licence server and always refuses, whatever is asked.
Namespace RegUpdate.Registration

    Public Class Registration

        ''' <summary>
        ''' Always False: no product, machine, date or key is ever registered here.
        ''' </summary>
        Public Shared Function TORTERIO_isregistered(ByVal ProductName As String, ByVal ProductCode As String, ByVal VersionMajor As String,
                                                     ByVal BuildDate As String, ByVal ShowDialog As Boolean, ByVal Silent As Boolean,
                                                     ByVal LicenceKey As String, ByVal OfflineOnly As Boolean) As Boolean
            Return False
        End Function

    End Class

End Namespace
