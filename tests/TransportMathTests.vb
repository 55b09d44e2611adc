''' <summary>
''' Checks TransportMath.Solve directly, without the form. It compares the optimal allocation with
''' the north-west corner cost, covers balancing through a zero-cost dummy row or column, and checks
''' the ArgumentException message for each kind of bad input. Every input except the one under test
''' is kept valid, so each message can only come from that input.
''' </summary>
Public Class TransportMathTests

    <Fact>
    Public Sub Solve_ReroutesToBeatTheNorthWestCorner()
        ' The first shortest path fills O1-D1; the optimum needs that flow moved back along its
        ' reverse edge.
        Dim result = TransportMath.Solve(New Double(,) {{1, 2}, {1, 10}}, {10.0, 10.0}, {10.0, 10.0})

        ' North-west fills the diagonal for 1*10 + 10*10 = 110; the optimum pays 2*10 + 1*10 = 30.
        Assert.Equal(New Double(,) {{0, 10}, {10, 0}}, result.Allocation)
        Assert.Equal(30.0, result.TotalCost, 6)
        Assert.Equal(110.0, result.NorthWestCost, 6)
        Assert.False(result.IsDummyOrigin OrElse result.IsDummyDestination)
    End Sub

    <Fact>
    Public Sub Solve_BalancesWithAZeroCostDummy()
        ' Supply 30 against demand 20 adds a dummy destination of 10, which costs nothing, so the
        ' total is 20*4 = 80.
        Dim extraSupply = TransportMath.Solve(New Double(,) {{4}}, {30.0}, {20.0})
        Assert.True(extraSupply.IsDummyDestination)
        Assert.False(extraSupply.IsDummyOrigin)
        Assert.Equal({20.0, 10.0}, extraSupply.BalancedDemand)
        Assert.Equal(New Double(,) {{20, 10}}, extraSupply.Allocation)
        Assert.Equal(80.0, extraSupply.TotalCost, 6)

        ' Demand 20 against supply 10 adds a dummy origin of 10; the real origin serves the
        ' cheaper D1 for 2*10 = 20.
        Dim extraDemand = TransportMath.Solve(New Double(,) {{2, 3}}, {10.0}, {10.0, 10.0})
        Assert.True(extraDemand.IsDummyOrigin)
        Assert.False(extraDemand.IsDummyDestination)
        Assert.Equal({10.0, 10.0}, extraDemand.BalancedSupply)
        Assert.Equal(New Double(,) {{10, 0}, {0, 10}}, extraDemand.Allocation)
        Assert.Equal(20.0, extraDemand.TotalCost, 6)
    End Sub

    <Fact>
    Public Sub Solve_RejectsBadInput()
        Dim costs = New Double(,) {{1, 2}}
        Dim message = Function(solve As Action) Assert.Throws(Of ArgumentException)(solve).Message

        ' One supply against a two-column cost matrix is a size mismatch.
        Assert.Equal("Dimensioni non valide.", message(Sub() TransportMath.Solve(costs, {1.0}, {1.0})))
        ' Empty inputs count as bad dimensions too.
        Assert.Equal("Dimensioni non valide.", message(Sub() TransportMath.Solve(New Double(-1, -1) {}, {}, {})))
        Assert.Equal("Offerte non valide.", message(Sub() TransportMath.Solve(costs, {-1.0}, {0.0, 1.0})))
        Assert.Equal("Offerte non valide.", message(Sub() TransportMath.Solve(costs, {Double.PositiveInfinity}, {0.0, 1.0})))
        Assert.Equal("Domande non valide.", message(Sub() TransportMath.Solve(costs, {1.0}, {Double.NaN, 1.0})))
        Assert.Equal("Costi non validi.", message(Sub() TransportMath.Solve(New Double(,) {{1, Double.NaN}}, {1.0}, {1.0, 0.0})))
    End Sub
End Class
