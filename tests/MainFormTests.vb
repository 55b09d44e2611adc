''' <summary>
''' Opens MainForm as Program does and uses it through its controls, as a user would. The grids
''' come in the order the form adds them: costs, supply, demand, then the plan.
''' </summary>
Public Class MainFormTests

    ''' <summary>
    ''' Plan cells of the example, row by row: origin 1 sends 10 and 10 to the first two
    ''' destinations, origin 2 sends 15 and 15 to the last two. With the example costs 4,8,8 and
    ''' 6,4,3 this gives 40+80+60+45 = 225.
    ''' </summary>
    Private Shared ReadOnly examplePlan As String() = {"10", "10", "0", "0", "15", "15"}

    ''' <summary>
    ''' Depth-first search that adds each child before its own descendants, in Controls order, and
    ''' leaves out the parent itself; indexes such as grids(3) depend on this order.
    ''' </summary>
    Private Shared Function Find(Of T As Control)(parent As Control) As List(Of T)
        Dim found As New List(Of T)()
        For Each child As Control In parent.Controls
            If TypeOf child Is T Then found.Add(DirectCast(child, T))
            found.AddRange(Find(Of T)(child))
        Next
        Return found
    End Function

    Private Shared Sub Click(form As Form, text As String)
        ' Single throws unless exactly one button carries that text.
        Find(Of Button)(form).Single(Function(b) b.Text = text).PerformClick()
    End Sub

    Private Shared Function Cells(grid As DataGridView) As String()
        ' Flattens the grid row by row, left to right, so a 2x3 grid yields six values.
        Return grid.Rows.Cast(Of DataGridViewRow)().SelectMany(Function(r) r.Cells.Cast(Of DataGridViewCell)()).Select(Function(c) CStr(c.Value)).ToArray()
    End Function

    Private Shared Function Cost(value As Double) As String
        ' Uses the current culture's N2 format, so a match needs the form to print costs the same
        ' way.
        Return value.ToString("N2")
    End Function

    ''' <summary>
    ''' Notes each form that is open whenever a message is dispatched, from the splash's paint on.
    ''' </summary>
    Private Class OpenFormsWatcher
        Implements IMessageFilter

        ''' <summary>
        ''' Keeps the first-seen order without duplicates, so First() names the earliest form ever
        ''' open.
        ''' </summary>
        Public ReadOnly Seen As New List(Of String)()

        Public Function PreFilterMessage(ByRef m As Message) As Boolean Implements IMessageFilter.PreFilterMessage
            For Each open As Form In Application.OpenForms
                If Not Seen.Contains(open.GetType().Name) Then Seen.Add(open.GetType().Name)
            Next
            ' False lets every message through to its normal handling.
            Return False
        End Function
    End Class

    <Fact>
    Public Sub Start_ShowsSplashThenMainFormWithTheExampleSolved()
        Dim watcher As New OpenFormsWatcher()
        Dim plan As String() = Nothing
        Dim results As String = Nothing
        Dim clock = Stopwatch.StartNew()
        Dim untilMain As TimeSpan
        ' Registered before the entry point runs, so the splash is caught from its first messages.
        Application.AddMessageFilter(watcher)
        ' The timer ticks through the message loop that the entry point starts on this same
        ' thread.
        Using poll As New Timer() With {.Interval = 50}
            AddHandler poll.Tick,
                Sub()
                    Dim main = Application.OpenForms.OfType(Of MainForm)().SingleOrDefault()
                    If main Is Nothing Then Return
                    ' Taken at the first tick after MainForm opens, so it can be late by up to one
                    ' 50 ms interval.
                    untilMain = clock.Elapsed
                    plan = Cells(Find(Of DataGridView)(main)(3))
                    results = Find(Of RichTextBox)(main).Single().Text
                    ' The test relies on this close to end the program's loop and let Invoke below
                    ' return.
                    main.Close()
                End Sub
            poll.Start()
            GetType(MainForm).Assembly.EntryPoint.Invoke(Nothing, Nothing)
        End Using
        Application.RemoveMessageFilter(watcher)

        Assert.Equal("SplashForm", watcher.Seen.First())
        ' The splash must keep MainForm away for at least 1.2 seconds.
        Assert.True(untilMain.TotalMilliseconds >= 1200)
        Assert.Equal(examplePlan, plan)
        Assert.Contains("COSTO MINIMO: " & Cost(225), results)
    End Sub

    <Fact>
    Public Sub Ridimensiona_RebuildsZeroGridsAndClearsTheResults()
        Using form As New MainForm()
            form.Show()
            Dim spinners = Find(Of NumericUpDown)(form)
            ' The first spinner sets the origins (rows), the second the destinations (columns), so
            ' 3x4 gives 12 cost cells.
            spinners(0).Value = 3
            spinners(1).Value = 4
            Click(form, "RIDIMENSIONA")

            Dim grids = Find(Of DataGridView)(form)
            Assert.Equal(4, grids(0).Columns.Count)
            Assert.Equal(Enumerable.Repeat("0", 12), Cells(grids(0)))
            Assert.Equal(Enumerable.Repeat("0", 3), Cells(grids(1)))
            Assert.Equal(Enumerable.Repeat("0", 4), Cells(grids(2)))
            ' The plan grid is emptied rather than filled with zeros.
            Assert.Equal(0, grids(3).Columns.Count)
            Assert.Empty(Find(Of RichTextBox)(form).Single().Text)
        End Using
    End Sub

    <Fact>
    Public Sub Esempio_RestoresAndSolvesTheExample()
        Using form As New MainForm()
            form.Show()
            Dim spinners = Find(Of NumericUpDown)(form)
            ' Changing the size first makes ESEMPIO restore both dimensions, back to 2 and 3.
            spinners(0).Value = 4
            Click(form, "RIDIMENSIONA")
            Click(form, "ESEMPIO")

            Dim grids = Find(Of DataGridView)(form)
            Assert.Equal({2D, 3D}, spinners.Select(Function(s) s.Value))
            Assert.Equal({"4", "8", "8", "6", "4", "3"}, Cells(grids(0)))
            Assert.Equal({"20", "30"}, Cells(grids(1)))
            Assert.Equal({"10", "25", "15"}, Cells(grids(2)))
            Assert.Equal(examplePlan, Cells(grids(3)))
        End Using
    End Sub

    <Fact>
    Public Sub Risolvi_ShowsThePlanWithADummyAndTheComparison()
        Using form As New MainForm()
            form.Show()
            Dim grids = Find(Of DataGridView)(form)
            ' Raises origin 2 from 30 to 40, so supply 60 exceeds demand 50 and a dummy
            ' destination takes 10. Optimum: 10*4 + 25*4 + 15*3 = 185; north-west stays 225, a
            ' saving of 40.
            grids(1).Rows(1).Cells(0).Value = "40"
            Click(form, "RISOLVI")

            Assert.Equal("FITTIZIA", grids(3).Columns(3).HeaderText)
            Assert.Equal({"10", "0", "0", "10", "0", "25", "15", "0"}, Cells(grids(3)))
            Dim results = Find(Of RichTextBox)(form).Single().Text
            Assert.Contains("Offerta totale: 60", results)
            Assert.Contains("Domanda totale: 50", results)
            Assert.Contains("Costo angolo nord-ovest: " & Cost(225), results)
            Assert.Contains("COSTO MINIMO: " & Cost(185), results)
            Assert.Contains("Risparmio: " & Cost(40), results)
        End Using
    End Sub

    <Fact>
    Public Sub Risolvi_WarnsOnABadCellAndKeepsThePlan()
        Using form As New MainForm()
            form.Show()
            Dim grids = Find(Of DataGridView)(form)
            Dim results = Find(Of RichTextBox)(form).Single()
            Dim earlierResults = results.Text
            grids(0).Rows(0).Cells(0).Value = "abc"

            Dim warning As String = Nothing
            Using closer As New Timer() With {.Interval = 50}
                AddHandler closer.Tick,
                    Sub()
                        ' ToList copies the matching forms before any of them is closed during the
                        ' loop.
                        For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Text = "Controllo dati").ToList()
                            ' The warning box's title, taken from the form that is being closed.
                            warning = box.Text
                            box.Close()
                        Next
                    End Sub
                closer.Start()
                Click(form, "RISOLVI")
            End Using

            Assert.Equal("Controllo dati", warning)
            ' The plan and results from the solve on opening must survive the failed attempt.
            Assert.Equal(examplePlan, Cells(grids(3)))
            Assert.Equal(earlierResults, results.Text)
        End Using
    End Sub
End Class
