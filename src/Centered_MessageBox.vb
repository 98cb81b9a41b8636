''' <summary>
''' While in scope, the next box that opens with the given caption is placed centred over the
''' owner. Message and input boxes are forms of this process, so a timer looks for the box among
''' the open forms; Dispose ends the watch.
''' </summary>
Public Class Centered_MessageBox
    Implements IDisposable

    Private ReadOnly Owner As Form
    Private ReadOnly Caption As String
    Private WithEvents Watch As New Timer With {.Interval = 10}

    Public Sub New(owner As Form, caption As String)
        Me.Owner = owner
        Me.Caption = caption
        Watch.Start()
    End Sub

    Private Sub Watch_Tick(sender As Object, e As EventArgs) Handles Watch.Tick
        For Each box As Form In Application.OpenForms
            If box IsNot Owner AndAlso box.Visible AndAlso box.Text = Caption Then
                box.Left = Owner.Left + (Owner.Width - box.Width) \ 2
                box.Top = Owner.Top + (Owner.Height - box.Height) \ 2
                Watch.Stop()
                Exit For
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Watch.Dispose()
    End Sub
End Class
