''' <summary>
''' Solves a transportation problem by minimum-cost flow. Solve validates the inputs, then pads the
''' smaller side with a zero-cost dummy origin or destination so that supply and demand are equal.
''' It computes a north-west-corner cost for comparison, builds a source–origins–destinations–sink
''' network of Edge objects through AddEdge, and pushes flow along successive cheapest paths. The
''' final allocation is read back from the paired reverse edges, and the result is returned as a
''' TransportSolution together with the balanced supply and demand.
''' </summary>
Public Module TransportMath
    ''' <summary>
    ''' Residual arc. Capacity is what can still be pushed, and ReverseIndex is the position of the
    ''' twin arc in the Destination node's list.
    ''' </summary>
    Private Class Edge
        Public Destination As Integer
        Public ReverseIndex As Integer
        Public Capacity As Double
        Public Cost As Double

        Public Sub New(destination As Integer, reverseIndex As Integer, capacity As Double, cost As Double)
            Me.Destination = destination
            Me.ReverseIndex = reverseIndex
            Me.Capacity = capacity
            Me.Cost = cost
        End Sub
    End Class

    ''' <summary>
    ''' Both counts are taken before either Add, so each ReverseIndex points at the slot its twin is
    ''' about to take. The reverse arc starts with zero capacity and negated cost, so sending flow
    ''' back refunds its cost. This pairing assumes u differs from v.
    ''' </summary>
    Private Sub AddEdge(graph As List(Of Edge)(), u As Integer, v As Integer, cap As Double, cost As Double)
        Dim forward = New Edge(v, graph(v).Count, cap, cost)
        Dim reverse = New Edge(u, graph(u).Count, 0, -cost)
        graph(u).Add(forward)
        graph(v).Add(reverse)
    End Sub

    Public Function Solve(costs As Double(,), supply As Double(), demand As Double()) As TransportSolution
        Dim originCount As Integer = supply.Length
        Dim destinationCount As Integer = demand.Length
        If originCount = 0 OrElse destinationCount = 0 OrElse costs.GetLength(0) <> originCount OrElse costs.GetLength(1) <> destinationCount Then
            Throw New ArgumentException("Dimensioni non valide.")
        End If

        Dim balancedSupply As New List(Of Double)(supply)
        Dim balancedDemand As New List(Of Double)(demand)

        For Each value In balancedSupply
            If Double.IsNaN(value) OrElse Double.IsInfinity(value) OrElse value < 0 Then Throw New ArgumentException("Offerte non valide.")
        Next

        For Each value In balancedDemand
            If Double.IsNaN(value) OrElse Double.IsInfinity(value) OrElse value < 0 Then Throw New ArgumentException("Domande non valide.")
        Next

        For Each cost As Double In costs
            If Double.IsNaN(cost) OrElse Double.IsInfinity(cost) Then Throw New ArgumentException("Costi non validi.")
        Next

        Dim totalSupply As Double = Enumerable.Sum(balancedSupply)
        Dim totalDemand As Double = Enumerable.Sum(balancedDemand)
        ' The 1e-8 tolerance keeps rounding noise from creating a dummy. For example, supply {30,
        ' 20} against demand {25, 15} gives a surplus of 10, so a dummy destination with demand 10
        ' is appended.
        Dim dummyOrigin = totalDemand > totalSupply + 0.00000001
        Dim dummyDestination = totalSupply > totalDemand + 0.00000001
        If dummyOrigin Then balancedSupply.Add(totalDemand - totalSupply)
        If dummyDestination Then balancedDemand.Add(totalSupply - totalDemand)

        Dim balancedM As Integer = balancedSupply.Count
        Dim balancedN As Integer = balancedDemand.Count

        ' Any dummy row or column keeps the array's default cost of zero.
        Dim balancedCosts As Double(,) = New Double(balancedM - 1, balancedN - 1) {}
        For i As Integer = 0 To originCount - 1
            For j As Integer = 0 To destinationCount - 1
                balancedCosts(i, j) = costs(i, j)
            Next
        Next

        Dim remainingSupply As Double() = balancedSupply.ToArray()
        Dim remainingDemand As Double() = balancedDemand.ToArray()
        Dim northWestCost As Double = 0
        Dim originIndex As Integer = 0
        Dim destinationIndex As Integer = 0
        ' North-west corner rule: fill cell (i, j) with the smaller residual, then advance
        ' whichever side ran out, or both if both did. With supply {30, 20} and demand {25, 15,
        ' 10}, the fills are 25, 5, 10 and 10.
        While originIndex < balancedM AndAlso destinationIndex < balancedN
            Dim selected As Double = Math.Min(remainingSupply(originIndex), remainingDemand(destinationIndex))
            northWestCost += selected * balancedCosts(originIndex, destinationIndex)
            remainingSupply(originIndex) -= selected
            remainingDemand(destinationIndex) -= selected
            If remainingSupply(originIndex) <= 0.00000001 Then originIndex += 1
            If destinationIndex < balancedN AndAlso remainingDemand(destinationIndex) <= 0.00000001 Then destinationIndex += 1
        End While

        ' Nodes 0..balancedM-1 are origins, the next balancedN nodes are destinations, and the
        ' last two are source and sink.
        Dim source As Integer = balancedM + balancedN
        Dim sink As Integer = source + 1
        Dim nodeCount As Integer = sink + 1
        Dim graph(nodeCount - 1) As List(Of Edge)
        For i As Integer = 0 To nodeCount - 1
            graph(i) = New List(Of Edge)()
        Next
        For i As Integer = 0 To balancedM - 1
            AddEdge(graph, source, i, balancedSupply(i), 0)
        Next

        Dim forwardEdges(balancedM - 1, balancedN - 1) As Edge
        ' Middle arcs get the full balanced total as capacity, so only the supply and demand arcs
        ' ever limit flow.
        Dim maxFlow As Double = Math.Max(totalSupply, totalDemand)
        For i As Integer = 0 To balancedM - 1
            For j As Integer = 0 To balancedN - 1
                AddEdge(graph, i, balancedM + j, maxFlow, balancedCosts(i, j))
                ' The forward arc just added is the last one in origin i's list; it is kept so its
                ' flow can be read at the end.
                forwardEdges(i, j) = graph(i)(graph(i).Count - 1)
            Next
        Next
        For j As Integer = 0 To balancedN - 1
            AddEdge(graph, balancedM + j, sink, balancedDemand(j), 0)
        Next

        ' If every supply and demand is zero, this loop never runs and the allocation stays all
        ' zeros.
        Dim remaining = maxFlow
        Dim totalCost As Double = 0
        Dim iterationCount As Integer = 0
        While remaining > 0.00000001
            iterationCount += 1
            If iterationCount > 100000 Then Throw New InvalidOperationException("Troppe iterazioni.")

            Dim distance() As Double = New Double(nodeCount - 1) {}
            Dim previousNode() As Integer = New Integer(nodeCount - 1) {}
            Dim previousEdge() As Integer = New Integer(nodeCount - 1) {}
            For i As Integer = 0 To nodeCount - 1
                distance(i) = Double.PositiveInfinity
                previousNode(i) = -1
            Next

            distance(source) = 0
            ' Bellman-Ford is used because reverse arcs carry negative costs. A pass with no
            ' improvement ends the search early.
            For iteration As Integer = 1 To nodeCount - 1
                Dim updated = False
                For node As Integer = 0 To nodeCount - 1
                    If Double.IsPositiveInfinity(distance(node)) Then Continue For
                    For edgeIndex As Integer = 0 To graph(node).Count - 1
                        Dim edge = graph(node)(edgeIndex)
                        If edge.Capacity <= 0.00000001 Then Continue For
                        Dim candidate = distance(node) + edge.Cost
                        If candidate < distance(edge.Destination) - 0.00000001 Then
                            distance(edge.Destination) = candidate
                            previousNode(edge.Destination) = node
                            previousEdge(edge.Destination) = edgeIndex
                            updated = True
                        End If
                    Next
                Next
                If Not updated Then Exit For
            Next

            ' An unreached sink means the remaining flow cannot be routed.
            If previousNode(sink) < 0 Then Throw New InvalidOperationException("Nessun percorso di trasporto ammissibile.")

            ' The path's bottleneck capacity, capped by the flow still to send.
            Dim pathFlow = remaining
            Dim walker = sink
            While walker <> source
                Dim prev = previousNode(walker)
                Dim edge = graph(prev)(previousEdge(walker))
                pathFlow = Math.Min(pathFlow, edge.Capacity)
                walker = prev
            End While

            walker = sink
            While walker <> source
                Dim prev = previousNode(walker)
                Dim edge = graph(prev)(previousEdge(walker))
                edge.Capacity -= pathFlow
                ' The twin lives in walker's list because walker is this edge's Destination.
                graph(walker)(edge.ReverseIndex).Capacity += pathFlow
                ' Negative reverse costs here subtract the cost of flow being rerouted.
                totalCost += pathFlow * edge.Cost
                walker = prev
            End While
            remaining -= pathFlow
        End While

        Dim allocation(balancedM - 1, balancedN - 1) As Double
        For i As Integer = 0 To balancedM - 1
            For j As Integer = 0 To balancedN - 1
                Dim edge = forwardEdges(i, j)
                ' A reverse arc starts at zero and gains exactly what its forward arc carries, so
                ' its capacity equals the net flow from i to j.
                allocation(i, j) = graph(balancedM + j)(edge.ReverseIndex).Capacity
            Next
        Next

        Return New TransportSolution() With {
            .Allocation = allocation,
            .TotalCost = totalCost,
            .NorthWestCost = northWestCost,
            .BalancedSupply = balancedSupply.ToArray(),
            .BalancedDemand = balancedDemand.ToArray(),
            .IsDummyOrigin = dummyOrigin,
            .IsDummyDestination = dummyDestination
        }
    End Function
End Module
