Namespace Output
    ''' <summary>
    ''' The stored JSON delivery definition: the destinations a run is sent to, in order.
    ''' </summary>
    Public Class DeliveryDefinition
        Public Property Destinations As List(Of DeliveryDestinationDefinition)
    End Class
End Namespace
