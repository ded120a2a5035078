''' <summary>
''' 商品一覧画面: F1 検索、F12 終了
''' </summary>
Public Class MainForm
    Inherits Form

    ''' <summary>
    ''' The grid only shows search results: it cannot be edited and has no blank row for adding new
    ''' ones.
    ''' </summary>
    Private ReadOnly grid As New DataGridView()
    ''' <summary>
    ''' WithEvents lets the Handles clauses below bind to the F1FormKeyDown and F12FormKeyDown
    ''' events of uclFunction.
    ''' </summary>
    Private WithEvents functions As New uclFunction()

    Public Sub New()
        Me.Text = "商品一覧"
        Me.Size = New Drawing.Size(820, 400)
        ' KeyPreview makes the form receive key events before the focused control, such as the
        ' grid, does.
        Me.KeyPreview = True
        grid.Dock = DockStyle.Fill
        grid.ReadOnly = True
        grid.AllowUserToAddRows = False
        functions.Dock = DockStyle.Bottom
        functions.btnF1.Enabled = True
        functions.btnF1.Text = "検索"
        functions.btnF12.Enabled = True
        functions.btnF12.Text = "終了"
        ' The grid is added before the button bar, so the bar is docked first and keeps the bottom
        ' strip, and Fill gets only the area left over.
        Me.Controls.Add(grid)
        Me.Controls.Add(functions)
    End Sub

    Private Sub functions_F1FormKeyDown(ByVal sender As Object, ByVal e As EventArgs) Handles functions.F1FormKeyDown
        Try
            ' Each search builds a new ProductDac and binds the grid to a fresh table, so earlier
            ' results are replaced, not appended.
            grid.DataSource = New ProductDac().SelectAll()
        Catch ex As Exception
            ' The full exception goes to the log, while the user sees only its message.
            Logger.WriteLine(ex.ToString())
            MessageBox.Show(ex.Message, Me.Text, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub functions_F12FormKeyDown(ByVal sender As Object, ByVal e As EventArgs) Handles functions.F12FormKeyDown
        Me.Close()
    End Sub

End Class
