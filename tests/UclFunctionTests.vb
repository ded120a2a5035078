Imports System.Collections.Generic
Imports System.Reflection

Public Class UclFunctionTests

    ''' <summary>
    ''' Exposes the protected OnKeyDown so a test can push a key through the form without real
    ''' keyboard input, then read Handled from the returned args.
    ''' </summary>
    Private Class KeyForm
        Inherits Form
        Public Function Press(ByVal key As Keys) As KeyEventArgs
            Dim e As New KeyEventArgs(key)
            Me.OnKeyDown(e)
            Return e
        End Function
    End Class

    ''' <summary>
    ''' Records each event as "kind:senderName" and is cleared before each key press.
    ''' </summary>
    Private ReadOnly raised As New List(Of String)

    Private Sub Record(ByVal name As String, ByVal sender As Object)
        raised.Add(name & ":" & CType(sender, Control).Name)
    End Sub

    Private Sub OnPage(ByVal sender As Object, ByVal e As EventArgs)
        Record("Page", sender)
    End Sub

    Private Sub OnForm(ByVal sender As Object, ByVal e As EventArgs)
        Record("Form", sender)
    End Sub

    <Fact>
    Public Sub FormFunctionKeysClickTheirButtons()
        Using form As New KeyForm()
            form.KeyPreview = True
            Dim ucl As New uclFunction()
            ucl.Dock = DockStyle.Bottom
            form.Controls.Add(ucl)
            For n As Integer = 1 To 12
                For Each kind As String In New String() {"Page", "Form"}
                    ' Subscribes all 24 events, F1PageKeyDown to F12FormKeyDown, by name;
                    ' CreateDelegate binds OnPage or OnForm by method name, so both must match
                    ' each event's handler type.
                    Dim ev As EventInfo = GetType(uclFunction).GetEvent("F" & n & kind & "KeyDown")
                    ev.AddEventHandler(ucl, [Delegate].CreateDelegate(ev.EventHandlerType, Me, "On" & kind))
                Next
            Next
            form.Show()
            Application.DoEvents()

            For n As Integer = 1 To 12
                raised.Clear()
                Dim e As KeyEventArgs = form.Press(CType([Enum].Parse(GetType(Keys), "F" & n), Keys))
                Assert.True(e.Handled, "F" & n)
                ' Each function key must raise the Page event before the Form event, both with
                ' button btnF plus the same number as sender.
                Assert.Equal(New String() {"Page:btnF" & n, "Form:btnF" & n}, raised.ToArray())
            Next

            raised.Clear()
            ' A non-function key must stay unhandled and raise nothing.
            Assert.False(form.Press(Keys.A).Handled)
            Assert.Empty(raised)

            Dim plain As New Button()
            Dim func As New funcButton()
            form.Controls.Add(plain)
            form.Controls.Add(func)
            Assert.True(plain.CanSelect)
            ' funcButton must refuse focus where a plain Button can take it.
            Assert.False(func.CanSelect)
        End Using
    End Sub

End Class
