''' <summary>
''' Draws a horizontal progress bar into a PictureBox's own bitmap: the filled part in one colour,
''' the rest in the background colour, and a caption on top. InitPictureboxImage keeps that bitmap
''' the size of the client area and runs before any drawing.
''' </summary>
Module Module_FillBars
    Friend Sub UpdateFillBar(ByVal pbox As PictureBox, ByVal value As Double, ByVal c1 As Color, ByVal c2 As Color, ByVal text As String)

        ' init picturebox image ---------------------------------------
        InitPictureboxImage(pbox)
        ' -------------------------------------------------------------

        If pbox.Image Is Nothing Then Exit Sub

        Dim g As Graphics
        Dim fnt As Font
        Dim y1, x1, maxX As Integer
        pbox.BackColor = c2
        maxX = pbox.ClientSize.Width
        y1 = pbox.ClientSize.Height

        ' Calculate X ----------------------------------------------
        If value < 0 Then value = 0
        If value > 1 Then value = 1
        ' value is clamped to 0..1 and scaled by the width; 0.37 on a 200-pixel box fills 74
        ' pixels.
        x1 = CInt(value * maxX)


        ' Fill bar, ending with background color
        g = Graphics.FromImage(pbox.Image)

        Using b1 As New SolidBrush(c1), b2 As New SolidBrush(c2)
            g.FillRectangle(b1, 0, 0, x1, y1)
            g.FillRectangle(b2, x1, 0, maxX - x1, y1)
        End Using

        ' --- embedded text
        fnt = New Font("", y1 - 6, FontStyle.Bold, GraphicsUnit.Pixel)
        g.TextRenderingHint = Drawing.Text.TextRenderingHint.AntiAliasGridFit
        g.DrawString(text, fnt, Brushes.Black, 10, 0)
        fnt.Dispose()
        g.Dispose()

        pbox.Refresh()

    End Sub

    Friend Sub InitPictureboxImage(ByVal pbox As PictureBox)

        With pbox

            If .ClientSize.Width < 1 Or .ClientSize.Height < 1 Then
                Exit Sub
            End If

            ' A new bitmap replaces the old one only when none exists or the client size changed;
            ' the old one is disposed after the swap.
            If .Image Is Nothing OrElse .Image.Width <> .ClientSize.Width OrElse .Image.Height <> .ClientSize.Height Then
                ' 32 bits a pixel, since Mono does not show a 24-bit bitmap in a PictureBox.
                Dim OldImage As Image = .Image
                .Image = New Bitmap(.ClientRectangle.Width, .ClientRectangle.Height, Imaging.PixelFormat.Format32bppRgb)
                If OldImage IsNot Nothing Then OldImage.Dispose()
            End If
        End With

    End Sub
End Module
