Imports System.Windows.Forms

Partial Class MainForm
    Inherits Form

    Private ReadOnly costsGrid As New DataGridView()
    Private ReadOnly supplyGrid As New DataGridView()
    Private ReadOnly demandGrid As New DataGridView()
    Private ReadOnly allocationGrid As New DataGridView()
    Private ReadOnly info As New RichTextBox()
    Private ReadOnly rowsInput As New NumericUpDown()
    Private ReadOnly colsInput As New NumericUpDown()

End Class
