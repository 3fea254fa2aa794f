' Stand-in for the licence server, which cannot be reached here: it refuses every seat.
Public Class LicenseServer
    Public Function RequestSeat(product As String, ByRef reason As String) As Boolean
        reason = "No licence server is available for " & product & "."
        Return False
    End Function

    Public Sub ReleaseSeat(product As String)
    End Sub
End Class
