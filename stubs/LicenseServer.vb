' Stand-in for the licence server, which is outside code and cannot be reached here. It refuses
' every request for a seat, and it is compiled into WeldeLio.dll. Nothing may pass it.
Public Class LicenseServer
    Public Function RequestSeat(product As String, ByRef reason As String) As Boolean
        reason = "No licence server is available for " & product & "."
        Return False
    End Function

    Public Sub ReleaseSeat(product As String)
    End Sub
End Class
