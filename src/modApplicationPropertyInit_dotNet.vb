' The application's properties that the connection reads. Nothing names a source for the flags yet,
' so they stay False.
Module modApplicationPropertyInit_dotNet
    Public objAP As clsApplicationProperty

    Public Sub InitApplicationPrep(ByVal pname As String)
        objAP = New clsApplicationProperty
    End Sub
End Module

Class clsApplicationProperty
    Public isMarketingPartner As Boolean
    Public IsDealerShipProgram As Boolean
End Class
