' Builds the single window where unit costs, supplies and demands are typed into three grids, then
' solved and shown as a shipment plan with a cost summary. The constructor lays out a fixed-height
' header (title plus command bar) above a two-column content area, wires the three buttons, and
' loads the example, which solves at once. ResizeGrids is where the grid shapes are set, keeping
' costs, supply and demand in step on origin and destination counts. SolveClick parses every cell
' through ReadNumber, passes the arrays to TransportMath.Solve and renders the returned
' TransportSolution, turning any failure into a warning box.
Imports System.Drawing
Imports System.Windows.Forms

Public Class MainForm

    ''' <summary>
    ''' Shared palette: navy is the background of every panel and the text colour of the results
    ''' box, while gold marks the title, section labels and button borders.
    ''' </summary>
    Private ReadOnly navy As Color = Color.FromArgb(9, 27, 49)
    Private ReadOnly gold As Color = Color.FromArgb(232, 191, 107)

    Public Sub New()
        Text = "Transportation Optimizer 1.0 — Ing. Paolo Verdi"
        WindowState = FormWindowState.Maximized
        ' The minimum size keeps the 132 px header and both content columns usable when the window
        ' is restored.
        MinimumSize = New Size(1050, 720)
        BackColor = navy
        Font = New Font("Segoe UI", 10)

        ' Struttura principale: l'intestazione occupa SEMPRE lo stesso spazio.
        Dim headerPanel As New TableLayoutPanel() With {
            .Dock = DockStyle.Top,
            .Height = 132,
            .ColumnCount = 1,
            .RowCount = 2,
            .BackColor = navy,
            .Padding = New Padding(12, 2, 12, 5)
        }
        ' The title row is fixed at 66 px and the command bar takes the rest: 132 minus 7 px of
        ' vertical padding minus 66 leaves 59 px. That fits the 40 px buttons with their 4 px
        ' margins plus the bar's 7 px top padding (51 px).
        headerPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 66))
        headerPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        Dim title As New Label() With {
            .Text = "TRANSPORTATION OPTIMIZER 1.0  |  Metodo del trasporto",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleCenter,
            .Font = New Font("Segoe UI", 20, FontStyle.Bold),
            .ForeColor = gold
        }

        headerPanel.Controls.Add(title, 0, 0)

        Dim contentPanel As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 2,
            .RowCount = 1,
            .Padding = New Padding(12),
            .BackColor = navy
        }
        ' Inputs get 52% of the width and results 48%, so the cost matrix has slightly more room.
        contentPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 52))
        contentPanel.ColumnStyles.Add(New ColumnStyle(SizeType.Percent, 48))

        Dim rootPanel As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 2,
            .Margin = New Padding(0),
            .Padding = New Padding(0),
            .BackColor = navy
        }
        ' This 132 px row must match headerPanel.Height so the header keeps the same space whatever
        ' the window size.
        rootPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 132))
        rootPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 100))

        ' Once inside rootPanel's cell, the header's size comes from the absolute row height, so
        ' the earlier Top dock is replaced by Fill.
        headerPanel.Dock = DockStyle.Fill
        contentPanel.Dock = DockStyle.Fill
        rootPanel.Controls.Add(headerPanel, 0, 0)
        rootPanel.Controls.Add(contentPanel, 0, 1)
        Controls.Add(rootPanel)

        Dim leftPanel As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 6,
            .Padding = New Padding(8),
            .BackColor = navy
        }
        ' Label rows are fixed at 34 px. The remaining height splits 60/20/20, so the m×n cost
        ' grid gets most of it while the one-column supply grid and one-row demand grid share the
        ' rest.
        leftPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        leftPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 60))
        leftPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        leftPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 20))
        leftPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 34))
        leftPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 20))
        contentPanel.Controls.Add(leftPanel, 0, 0)

        ' La barra dei comandi resta sempre visibile.
        Dim commandBar As New FlowLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .WrapContents = False,
            .AutoScroll = True,
            .FlowDirection = FlowDirection.LeftToRight,
            .Padding = New Padding(6, 7, 6, 0),
            .BackColor = Color.FromArgb(18, 44, 72)
        }

        ' Both counts are limited to 1..20, so ResizeGrids and the arrays in SolveClick never get
        ' a zero or negative size. The 2 and 3 defaults match the example.
        rowsInput.Minimum = 1
        rowsInput.Maximum = 20
        rowsInput.Value = 2
        rowsInput.Width = 55

        colsInput.Minimum = 1
        colsInput.Maximum = 20
        colsInput.Value = 3
        colsInput.Width = 55

        ' The widths come from MakeButton, which picks them by the caption text.
        Dim resizeButton = MakeButton("RIDIMENSIONA")
        Dim exampleButton = MakeButton("ESEMPIO")
        Dim solveButton = MakeButton("RISOLVI")

        commandBar.Controls.Add(New Label() With {
            .Text = "Origini",
            .ForeColor = Color.White,
            .AutoSize = True,
            .Margin = New Padding(3, 10, 3, 0)
        })
        commandBar.Controls.Add(rowsInput)
        commandBar.Controls.Add(New Label() With {
            .Text = "Destinazioni",
            .ForeColor = Color.White,
            .AutoSize = True,
            .Margin = New Padding(8, 10, 3, 0)
        })
        commandBar.Controls.Add(colsInput)
        commandBar.Controls.Add(resizeButton)
        commandBar.Controls.Add(exampleButton)
        commandBar.Controls.Add(solveButton)

        ' The bar fills the header's second row. With wrapping off and AutoScroll on, a narrow
        ' window scrolls the controls sideways instead of pushing them onto a line hidden by the
        ' fixed row height.
        headerPanel.Controls.Add(commandBar, 0, 1)

        ' Controls are added in the same order as the RowStyles above: label, grid, label, grid,
        ' label, grid.
        leftPanel.Controls.Add(MakeLabel("COSTI UNITARI (righe = origini; colonne = destinazioni)"), 0, 0)
        SetupGrid(costsGrid)
        leftPanel.Controls.Add(costsGrid, 0, 1)
        leftPanel.Controls.Add(MakeLabel("OFFERTA PER ORIGINE"), 0, 2)
        SetupGrid(supplyGrid)
        leftPanel.Controls.Add(supplyGrid, 0, 3)
        leftPanel.Controls.Add(MakeLabel("DOMANDA PER DESTINAZIONE"), 0, 4)
        SetupGrid(demandGrid)
        leftPanel.Controls.Add(demandGrid, 0, 5)

        Dim rightPanel As New TableLayoutPanel() With {
            .Dock = DockStyle.Fill,
            .ColumnCount = 1,
            .RowCount = 4,
            .Padding = New Padding(8),
            .BackColor = navy
        }
        ' Same pattern as leftPanel: fixed 38 px heading rows, with the plan and the summary
        ' splitting the rest 60/40.
        rightPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
        rightPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 60))
        rightPanel.RowStyles.Add(New RowStyle(SizeType.Absolute, 38))
        rightPanel.RowStyles.Add(New RowStyle(SizeType.Percent, 40))
        contentPanel.Controls.Add(rightPanel, 1, 0)

        rightPanel.Controls.Add(MakeLabel("PIANO OTTIMO DI SPEDIZIONE"), 0, 0)
        SetupGrid(allocationGrid)
        ' The plan grid is only filled by SolveClick and rebuilt on each run, so editing is
        ' blocked.
        allocationGrid.ReadOnly = True
        rightPanel.Controls.Add(allocationGrid, 0, 1)
        rightPanel.Controls.Add(MakeLabel("RISULTATI E CONFRONTO"), 0, 2)
        info.Dock = DockStyle.Fill
        info.ReadOnly = True
        info.BackColor = Color.FromArgb(238, 245, 252)
        info.ForeColor = navy
        info.Font = New Font("Consolas", 11)
        rightPanel.Controls.Add(info, 0, 3)

        ' NumericUpDown.Value is a Decimal, and CInt is exact here because the range is whole
        ' numbers 1..20. Resizing discards every typed value and clears results.
        AddHandler resizeButton.Click, Sub() ResizeGrids(CInt(rowsInput.Value), CInt(colsInput.Value))
        AddHandler exampleButton.Click, Sub() LoadExample()
        AddHandler solveButton.Click, AddressOf SolveClick

        ' Loading the example also runs the solver, so the window opens with a solution already
        ' shown.
        LoadExample()
    End Sub

    ''' <summary>
    ''' Builds a section heading that fills its fixed-height label row.
    ''' </summary>
    Private Function MakeLabel(value As String) As Label
        Return New Label() With {
            .Text = value,
            .ForeColor = gold,
            .Dock = DockStyle.Fill,
            .Font = New Font("Segoe UI", 11, FontStyle.Bold),
            .TextAlign = ContentAlignment.MiddleLeft
        }
    End Function

    Private Function MakeButton(value As String) As Button
        Dim newButton = New Button()
        newButton.Text = value
        newButton.AutoSize = False
        ' Width is chosen by caption: "RIDIMENSIONA" gets 142 px, "ESEMPIO" 112 px and any other
        ' caption, such as "RISOLVI", 130 px.
        newButton.Width = If(value = "RIDIMENSIONA", 142, If(value = "ESEMPIO", 112, 130))
        newButton.Height = 40
        newButton.BackColor = Color.FromArgb(30, 74, 113)
        newButton.ForeColor = Color.White
        newButton.FlatStyle = FlatStyle.Flat
        newButton.Margin = New Padding(5, 2, 2, 2)
        newButton.FlatAppearance.BorderColor = gold
        Return newButton
    End Function

    ''' <summary>
    ''' Shared grid setup. Blocking row add and delete means row counts change only through
    ''' ResizeGrids, which SolveClick relies on when it indexes supply rows by cost rows.
    ''' </summary>
    Private Sub SetupGrid(grid As DataGridView)
        grid.Dock = DockStyle.Fill
        grid.AllowUserToAddRows = False
        grid.AllowUserToDeleteRows = False
        grid.RowHeadersVisible = True
        ' A 78 px header fits row labels such as "O12" and "Domanda".
        grid.RowHeadersWidth = 78
        grid.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.Fill
        grid.BackgroundColor = Color.FromArgb(238, 245, 252)
        grid.DefaultCellStyle.Font = New Font("Segoe UI", 11)
        grid.ColumnHeadersDefaultCellStyle.Font = New Font("Segoe UI", 10, FontStyle.Bold)
        grid.AllowUserToResizeRows = False
    End Sub

    ''' <summary>
    ''' Rebuilds all three input grids for m origins and n destinations, all filled with "0". For
    ''' m=2 and n=3 this gives a 2×3 cost grid, a 2×1 supply grid and a 1×3 demand grid.
    ''' </summary>
    Private Sub ResizeGrids(m As Integer, n As Integer)
        costsGrid.Columns.Clear()
        costsGrid.Rows.Clear()

        ' Columns go in before rows because DataGridView refuses to add rows to a grid with no
        ' columns.
        For j = 0 To n - 1
            costsGrid.Columns.Add("d" & j.ToString(), "D" & (j + 1).ToString())
        Next

        costsGrid.Rows.Add(m)

        For i = 0 To m - 1
            costsGrid.Rows(i).HeaderCell.Value = "O" & (i + 1).ToString()
            For j = 0 To n - 1
                ' Cells hold text, not numbers. ReadNumber parses them back when solving.
                costsGrid.Rows(i).Cells(j).Value = "0"
            Next
        Next

        supplyGrid.Columns.Clear()
        supplyGrid.Rows.Clear()
        supplyGrid.Columns.Add("s", "Disponibilità")
        supplyGrid.Rows.Add(m)

        For i = 0 To m - 1
            supplyGrid.Rows(i).HeaderCell.Value = "O" & (i + 1).ToString()
            supplyGrid.Rows(i).Cells(0).Value = "0"
        Next

        demandGrid.Columns.Clear()
        demandGrid.Rows.Clear()

        For j = 0 To n - 1
            demandGrid.Columns.Add("d" & j.ToString(), "D" & (j + 1).ToString())
        Next

        ' Demand is one row with one cell per destination, using the same D1..Dn headers as the
        ' cost columns.
        demandGrid.Rows.Add(1)
        demandGrid.Rows(0).HeaderCell.Value = "Domanda"

        For j = 0 To n - 1
            demandGrid.Rows(0).Cells(j).Value = "0"
        Next

        allocationGrid.Columns.Clear()
        allocationGrid.Rows.Clear()
        ' Old results are cleared so a plan for a different shape is never left on screen.
        info.Clear()
    End Sub

    ''' <summary>
    ''' Loads a fixed 2-origin, 3-destination problem and solves it. Supply totals 20+30=50 and
    ''' demand totals 10+25+15=50.
    ''' </summary>
    Private Sub LoadExample()
        ' Setting the spinners starts no resize, since no handler is attached to them. They are
        ' set only so a later RIDIMENSIONA keeps the 2×3 shape.
        rowsInput.Value = 2
        colsInput.Value = 3
        ResizeGrids(2, 3)

        Dim c = New Double(,) {{4.0R, 8.0R, 8.0R}, {6.0R, 4.0R, 3.0R}}

        For i = 0 To 1
            For j = 0 To 2
                ' Costs are written in the current culture so ReadNumber's first parse reads them
                ' back unchanged.
                costsGrid.Rows(i).Cells(j).Value = c(i, j).ToString(Globalization.CultureInfo.CurrentCulture)
            Next
        Next

        supplyGrid.Rows(0).Cells(0).Value = "20"
        supplyGrid.Rows(1).Cells(0).Value = "30"
        demandGrid.Rows(0).Cells(0).Value = "10"
        demandGrid.Rows(0).Cells(1).Value = "25"
        demandGrid.Rows(0).Cells(2).Value = "15"

        ' The handler is called directly with Me as sender, taking the same path as a button
        ' click.
        SolveClick(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Turns one cell value into a finite Double, or throws with the cell's name so the message
    ''' shows which input is bad. An empty cell becomes an empty string and fails both parses.
    ''' </summary>
    Private Function ReadNumber(value As Object, name As String) As Double
        Dim rawText = Convert.ToString(value, Globalization.CultureInfo.CurrentCulture)
        Dim number As Double

        ' Tries the current culture first, with group separators allowed, then the invariant
        ' culture, where '.' is the decimal point. It throws only when both fail.
        If Not (Double.TryParse(rawText, Globalization.NumberStyles.Float Or Globalization.NumberStyles.AllowThousands, Globalization.CultureInfo.CurrentCulture, number) OrElse
            Double.TryParse(rawText, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, number)) Then
            Throw New ArgumentException("Valore non valido in " & name & ": " & rawText)
        End If

        ' The Float style accepts the NaN and infinity symbols, so a successful parse can still
        ' produce a non-finite value, which is rejected here.
        If Double.IsNaN(number) OrElse Double.IsInfinity(number) Then
            Throw New ArgumentException("Numero non finito in " & name)
        End If

        Return number
    End Function

    Private Sub SolveClick(sender As Object, e As EventArgs)
        Try
            ' EndEdit commits the cell still being edited, so the value just typed is included in
            ' the arrays.
            costsGrid.EndEdit()
            supplyGrid.EndEdit()
            demandGrid.EndEdit()

            ' The shape is read from the cost grid. ResizeGrids built the supply and demand grids
            ' with the same m and n, so all index ranges match.
            Dim m = costsGrid.Rows.Count
            Dim n = costsGrid.Columns.Count
            Dim cost(m - 1, n - 1) As Double
            Dim supply(m - 1) As Double
            Dim demand(n - 1) As Double

            For i = 0 To m - 1
                ' Names in messages are 1-based, so a bad entry in row 2, column 3 is reported as
                ' "costo 2,3".
                supply(i) = ReadNumber(supplyGrid.Rows(i).Cells(0).Value, "offerta " & (i + 1).ToString())

                For j = 0 To n - 1
                    cost(i, j) = ReadNumber(costsGrid.Rows(i).Cells(j).Value, "costo " & (i + 1).ToString() & "," & (j + 1).ToString())
                Next
            Next

            For j = 0 To n - 1
                demand(j) = ReadNumber(demandGrid.Rows(0).Cells(j).Value, "domanda " & (j + 1).ToString())
            Next

            ' The balanced arrays may be longer than the input arrays. The plan is sized from
            ' them, not from m and n.
            Dim result = TransportMath.Solve(cost, supply, demand)
            Dim balancedOrigins = result.BalancedSupply.Length
            Dim balancedDestinations = result.BalancedDemand.Length

            allocationGrid.Columns.Clear()
            allocationGrid.Rows.Clear()

            ' When a dummy destination is present it is the last column and is labelled FITTIZIA
            ' instead of D(n+1). Dummy origins follow the same rule for rows.
            For j = 0 To balancedDestinations - 1
                allocationGrid.Columns.Add(
                    "d" & j.ToString(),
                    If(result.IsDummyDestination AndAlso j = balancedDestinations - 1, "FITTIZIA", "D" & (j + 1).ToString()))
            Next

            allocationGrid.Rows.Add(balancedOrigins)

            For i = 0 To balancedOrigins - 1
                allocationGrid.Rows(i).HeaderCell.Value =
                    If(result.IsDummyOrigin AndAlso i = balancedOrigins - 1, "FITTIZIA", "O" & (i + 1).ToString())

                For j = 0 To balancedDestinations - 1
                    ' "0.###" shows at most three decimals and drops trailing zeros: 10 shows as
                    ' "10" and 12.5 as "12.5", with the current culture's decimal sign.
                    allocationGrid.Rows(i).Cells(j).Value = result.Allocation(i, j).ToString("0.###", Globalization.CultureInfo.CurrentCulture)
                Next
            Next

            ' Savings are the north-west corner cost minus the optimal cost. For example, 250 and
            ' 230 would show 20.00. N2 adds group separators and two decimals.
            info.Text =
                "METODO DEL TRASPORTO — SOLUZIONE OTTIMA" & vbCrLf &
                "----------------------------------------" & vbCrLf &
                "Origini: " & balancedOrigins.ToString() & "   Destinazioni: " & balancedDestinations.ToString() & vbCrLf &
                "Offerta totale: " & supply.Sum().ToString("0.###") & vbCrLf &
                "Domanda totale: " & demand.Sum().ToString("0.###") & vbCrLf &
                "Costo angolo nord-ovest: " & result.NorthWestCost.ToString("N2") & vbCrLf &
                "COSTO MINIMO: " & result.TotalCost.ToString("N2") & vbCrLf &
                "Risparmio: " & (result.NorthWestCost - result.TotalCost).ToString("N2") & vbCrLf & vbCrLf &
                "Algoritmo: flusso a costo minimo su rete residua." & vbCrLf &
                "Il nodo fittizio ha costo zero (ipotesi didattica)." & vbCrLf &
                "Autore: Ing. Paolo Verdi"
        Catch ex As Exception
            ' Any exception from parsing or from Solve ends here. Since the plan grid is cleared
            ' only after Solve returns, a bad input leaves the previous plan visible.
            MessageBox.Show(ex.Message, "Controllo dati", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub
End Class
