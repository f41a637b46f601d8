''' <summary>
''' A small dialog: a prompt, an input and two buttons. ValidInput and ButtonPressed tell how it
''' was closed; closing it with the X leaves them False and "".
''' </summary>
Public Class Form_Input

    Friend ValidInput As Boolean
    Friend ButtonPressed As String = ""

    Friend Property Prompt() As String
        Get
            Return lbl_Prompt.Text
        End Get
        Set(ByVal value As String)
            lbl_Prompt.Text = value
        End Set
    End Property

    ' Set afresh each time the dialog is shown.
    Private Sub Form_Input_VisibleChanged(ByVal sender As Object, ByVal e As EventArgs) Handles Me.VisibleChanged
        If Me.Visible Then
            ValidInput = False
            ButtonPressed = ""
        End If
    End Sub

    Private Sub chk_Ok_Click(ByVal sender As Object, ByVal e As EventArgs) Handles chk_Ok.Click
        ValidInput = True
        ButtonPressed = "OK"
        Me.Close()
    End Sub

    Private Sub chk_Cancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles chk_Cancel.Click
        ValidInput = False
        ButtonPressed = "CANCEL"
        Me.Close()
    End Sub

End Class
