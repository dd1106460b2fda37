' Plain data classes for workshop tasks, their jobcards, vehicles and a workshop's contact
' details, with public fields and no behaviour. A task and its jobcard each hold their own
' customer and vehicle fields, so these may appear at both levels.
Imports System.Collections.Generic
Imports CodeBetter.Json
Imports System

''' <summary>
''' A named subclass of List(Of PelveBexTask), so a task collection has its own type instead of a
''' generic list.
''' </summary>
Public Class PelveBexTasks
    Inherits List(Of PelveBexTask)
End Class

Public Class PelveBexTask
    Public id As String
    Public state As String
    Public user As String
    Public taskInfo As String
    Public customer As PelveBexCustomer
    Public vehicle As PelveBexVehicle
    Public jobcard As PelveBexJobcard
    Public linkToFinish As String
    Public linkToCancel As String
End Class

Public Class PelveBexJobcard
    Public id As String
    Public state As String
    Public customer As PelveBexCustomer
    Public vehicle As PelveBexVehicle
    ''' <summary>
    ''' DateTime is a value type, so an unassigned created holds DateTime.MinValue rather than
    ''' Nothing.
    ''' </summary>
    Public created As DateTime
    ''' <summary>
    ''' Integer fields default to 0 when unset, so an order number of 0 may mean no value.
    ''' </summary>
    Public orderNr As Integer
    Public mileage As Integer
    Public linkToFinish As String
    Public linkToClose As String
End Class

Public Class PelveBexVehicles
    Inherits List(Of PelveBexVehicle)
End Class

Public Class PelveBexVehicle
    Public id As String
    Public modeltype As String
    Public make As String
    Public model As String
    ''' <summary>
    ''' Array fields stay Nothing until assigned, so check them before iterating.
    ''' </summary>
    Public tecdocKeys() As String
    Public rbKeys() As String
    Public licensePlate As String
    Public vin As String
    Public created As DateTime
End Class

''' <summary>
''' No field here refers to tasks, jobcards or vehicles.
''' </summary>
Public Class PelveBexWorkshop
    Public company As String
    Public addition As String
    Public address As String
    Public postalCode As String
    Public city As String
    Public state As String
    Public phone As String
    Public phoneMobile As String
    Public fax As String
    Public email As String
    Public internetAdress As String
    Public taxNumber As String
End Class
