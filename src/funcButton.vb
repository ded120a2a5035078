Option Explicit On

Imports System.Windows.Forms

Public Class funcButton
    Inherits Button


    Public Sub New()

        'フォーカスを移さないように設定
        Me.SetStyle(ControlStyles.Selectable, False)

    End Sub

    ''' <summary>
    ''' Raises Click through OnClick directly, so the same handlers run as for a mouse click.
    ''' </summary>
    Public Sub DoClick()
        Me.OnClick(New System.EventArgs())
    End Sub

End Class
