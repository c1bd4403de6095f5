''' <summary>
''' Holds an ordered list of graph nodes and derives two values from it on every read. Length sums
''' the straight-line distances between consecutive nodes on their BiasX/BiasZ plane. Taxiways lists
''' the taxiway names of the edges that link consecutive nodes. Nothing is cached, so editing Nodes
''' changes both values at once.
''' </summary>
Public Class BeyondATCTaxiRoute

    Public Property Nodes As New List(Of BeyondATCTaxiGraph.TaxiNode)
    ''' <summary>
    ''' Gesamtlänge der Route in Metern.
    ''' </summary>
    Public ReadOnly Property Length As Double
        Get
            Dim lintResult As Double = 0.0R

            For i As Integer = 1 To Nodes.Count - 1

                Dim lintDeltaX As Double = Nodes(i - 1).BiasX - Nodes(i).BiasX
                Dim lintDeltaZ As Double = Nodes(i - 1).BiasZ - Nodes(i).BiasZ
                lintResult += Math.Sqrt(lintDeltaX * lintDeltaX + lintDeltaZ * lintDeltaZ)

            Next

            Return lintResult

        End Get
    End Property

    Public ReadOnly Property Taxiways As List(Of String)
        Get
            Dim lstrResult As New List(Of String)

            For i = 0 To Me.Nodes.Count - 2

                Dim node1 = Me.Nodes(i)
                Dim node2 = Me.Nodes(i + 1)

                Dim edge = node1.Edges.FirstOrDefault(Function(e) e.ToNode Is node2)

                If edge IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(edge.Taxiway) Then

                    ' Merges consecutive edges on the same taxiway into one entry, so edges A, A,
                    ' B, A give A, B, A. A node pair with no linking edge, or with an unnamed
                    ' edge, adds nothing.
                    If lstrResult.Count = 0 OrElse lstrResult.Last <> edge.Taxiway Then
                        lstrResult.Add(edge.Taxiway)
                    End If

                End If

            Next

            Return lstrResult

        End Get
    End Property

End Class
