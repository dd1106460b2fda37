Imports CodeBetter.Json

' Hilfsklasse für die Abfrage der Kunden
' description: Für die Jobliste. Datei liegt als JSON vor.
Public Class PelveBexCustomers
    Inherits Global.System.Collections.Generic.List(Of PelveBexCustomer)
    ''' <summary>
    ''' href belongs to the list itself, not to any customer.
    ''' </summary>
    Public href As String

End Class
