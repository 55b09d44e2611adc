''' <summary>
''' Result of one solve: allocations, optimal and north-west costs, balanced totals, and flags for
''' dummy origin or destination.
''' </summary>
Public Class TransportSolution
    Public Property Allocation As Double(,)
    Public Property TotalCost As Double
    Public Property NorthWestCost As Double
    Public Property BalancedSupply As Double()
    Public Property BalancedDemand As Double()
    Public Property IsDummyOrigin As Boolean
    Public Property IsDummyDestination As Boolean
End Class
