''' <summary>
''' Unlike PelveBexCustomer, this id is an Integer.
''' </summary>
Public Class PelveBexInfo
    Public id As Integer
End Class
