''' <summary>
''' Turns presses of F1 through F12, and clicks on the control's btnF1 to btnF12 buttons, into pairs
''' of public events for the page or form that hosts it. On load the control stores its parent form
''' in a WithEvents field, which attaches a KeyDown handler to that form. A function key is marked
''' handled and passed to the matching button through DoClick. Each button's Click handler raises
''' that key's Page event first and its Form event second, both with the same sender and arguments.
''' </summary>
Public Class uclFunction

    ''' <summary>
    ''' Page events are raised before the Form event of the same number, so Page subscribers always
    ''' run first. The sender is whatever the button's Click passed, not the form.
    ''' </summary>
    Public Event F1PageKeyDown(ByVal sender As Object, ByVal e As EventArgs)
    Public Event F2PageKeyDown(ByVal sender As Object, ByVal e As EventArgs)
    Public Event F3PageKeyDown(ByVal sender As Object, ByVal e As EventArgs)
    Public Event F4PageKeyDown(ByVal sender As Object, ByVal e As EventArgs)
    Public Event F5PageKeyDown(ByVal sender As Object, ByVal e As EventArgs)
    Public Event F6PageKeyDown(ByVal sender As Object, ByVal e As EventArgs)
    Public Event F7PageKeyDown(ByVal sender As Object, ByVal e As EventArgs)
    Public Event F8PageKeyDown(ByVal sender As Object, ByVal e As EventArgs)
    Public Event F9PageKeyDown(ByVal sender As Object, ByVal e As EventArgs)
    Public Event F10PageKeyDown(ByVal sender As Object, ByVal e As EventArgs)
    Public Event F11PageKeyDown(ByVal sender As Object, ByVal e As EventArgs)
    Public Event F12PageKeyDown(ByVal sender As Object, ByVal e As EventArgs)

    ''' <summary>
    ''' Form-level counterparts, raised by the same click handler right after the matching Page
    ''' event. If a Page handler throws, the Form event for that key is not raised.
    ''' </summary>
    Public Event F1FormKeyDown(ByVal sender As Object, ByVal e As EventArgs)
    Public Event F2FormKeyDown(ByVal sender As Object, ByVal e As EventArgs)
    Public Event F3FormKeyDown(ByVal sender As Object, ByVal e As EventArgs)
    Public Event F4FormKeyDown(ByVal sender As Object, ByVal e As EventArgs)
    Public Event F5FormKeyDown(ByVal sender As Object, ByVal e As EventArgs)
    Public Event F6FormKeyDown(ByVal sender As Object, ByVal e As EventArgs)
    Public Event F7FormKeyDown(ByVal sender As Object, ByVal e As EventArgs)
    Public Event F8FormKeyDown(ByVal sender As Object, ByVal e As EventArgs)
    Public Event F9FormKeyDown(ByVal sender As Object, ByVal e As EventArgs)
    Public Event F10FormKeyDown(ByVal sender As Object, ByVal e As EventArgs)
    Public Event F11FormKeyDown(ByVal sender As Object, ByVal e As EventArgs)
    Public Event F12FormKeyDown(ByVal sender As Object, ByVal e As EventArgs)
    ''' <summary>
    ''' Stays Nothing until Load, so no function key is routed before the control has loaded.
    ''' Assigning it attaches myParentForm_KeyDown to that form. If the control has no parent form,
    ''' ParentForm gives Nothing and key routing never starts.
    ''' </summary>
    Private WithEvents myParentForm As Form
    ''' <summary>
    ''' ParentForm is read here rather than earlier because a control has no parent form until it is
    ''' placed inside one.
    ''' </summary>
    Private Sub uclFunction_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        myParentForm = Me.ParentForm
    End Sub

    ''' <summary>
    ''' Every button handler from F1 to F12 follows this pattern: the Page event, then the Form
    ''' event, with the click's own sender and EventArgs passed through unchanged.
    ''' </summary>
    Private Sub btnF1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnF1.Click
        RaiseEvent F1PageKeyDown(sender, e)
        RaiseEvent F1FormKeyDown(sender, e)
    End Sub
    Private Sub btnF2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnF2.Click
        RaiseEvent F2PageKeyDown(sender, e)
        RaiseEvent F2FormKeyDown(sender, e)
    End Sub
    Private Sub btnF3_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnF3.Click
        RaiseEvent F3PageKeyDown(sender, e)
        RaiseEvent F3FormKeyDown(sender, e)
    End Sub

    Private Sub btnF4_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnF4.Click
        RaiseEvent F4PageKeyDown(sender, e)
        RaiseEvent F4FormKeyDown(sender, e)
    End Sub
    Private Sub btnF5_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnF5.Click
        RaiseEvent F5PageKeyDown(sender, e)
        RaiseEvent F5FormKeyDown(sender, e)
    End Sub
    Private Sub btnF6_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnF6.Click
        RaiseEvent F6PageKeyDown(sender, e)
        RaiseEvent F6FormKeyDown(sender, e)
    End Sub
    Private Sub btnF7_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnF7.Click
        RaiseEvent F7PageKeyDown(sender, e)
        RaiseEvent F7FormKeyDown(sender, e)
    End Sub
    Private Sub btnF8_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnF8.Click
        RaiseEvent F8PageKeyDown(sender, e)
        RaiseEvent F8FormKeyDown(sender, e)
    End Sub
    Private Sub btnF9_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnF9.Click
        RaiseEvent F9PageKeyDown(sender, e)
        RaiseEvent F9FormKeyDown(sender, e)
    End Sub
    Private Sub btnF10_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnF10.Click
        RaiseEvent F10PageKeyDown(sender, e)
        RaiseEvent F10FormKeyDown(sender, e)
    End Sub
    Private Sub btnF11_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnF11.Click
        RaiseEvent F11PageKeyDown(sender, e)
        RaiseEvent F11FormKeyDown(sender, e)
    End Sub
    Private Sub btnF12_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnF12.Click
        RaiseEvent F12PageKeyDown(sender, e)
        RaiseEvent F12FormKeyDown(sender, e)
    End Sub
    ''' <summary>
    ''' Maps each function key to its button. For example, pressing F5 sets Handled and calls
    ''' btnF5.DoClick. Any key outside F1 to F12 falls through the Select with Handled left as it
    ''' was, so the form's normal key processing is untouched.
    ''' </summary>
    Private Sub myParentForm_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles myParentForm.KeyDown

        Select Case e.KeyCode

            Case Keys.F1
                ' Handled is set before DoClick so the key is already marked consumed whatever the
                ' click handlers then do.
                e.Handled = True
                btnF1.DoClick()
            Case Keys.F2
                e.Handled = True
                btnF2.DoClick()
            Case Keys.F3
                e.Handled = True
                btnF3.DoClick()
            Case Keys.F4
                e.Handled = True
                btnF4.DoClick()
            Case Keys.F5
                e.Handled = True
                btnF5.DoClick()
            Case Keys.F6
                e.Handled = True
                btnF6.DoClick()
            Case Keys.F7
                e.Handled = True
                btnF7.DoClick()
            Case Keys.F8
                e.Handled = True
                btnF8.DoClick()
            Case Keys.F9
                e.Handled = True
                btnF9.DoClick()
            Case Keys.F10
                e.Handled = True
                btnF10.DoClick()
            Case Keys.F11
                e.Handled = True
                btnF11.DoClick()
            Case Keys.F12
                e.Handled = True
                btnF12.DoClick()

        End Select

    End Sub

End Class
