' Shows a text balloon drawn over a bitmap. The constructor loads image t from ImgPath, so ReadXY
' must have set ImgPath first, and sizes the control to that image. Paint draws the image with the
' magenta key made transparent, then draws the text at (5,5) in FontSize(0).
Option Explicit On

Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D

Namespace Controls
Public Class Baloon1 : Inherits Control


    Dim Image1 As Image

    Dim aText As String
    Dim m_mattr As New ImageAttributes

    Sub New(ByVal txt As String, Optional ByVal t As Integer = 2016)

        Me.Image1 = New Bitmap(ImgPath & t & ".png")
        ' Image 2015 gets two leading blank lines, which push the text down.
        If t = 2015 Then
            Me.aText = vbCrLf & vbCrLf & txt
        Else
            Me.aText = txt
        End If
        Me.Width = Me.Image1.Width
        Me.Height = Me.Image1.Height

        Me.m_mattr.SetColorKey(Color.FromArgb(255, 0, 206), Color.FromArgb(255, 0, 206))

    End Sub

    ''' <summary>
    ''' One tap clears CORE.Dragging and disposes the balloon.
    ''' </summary>
    Private Sub Baloon1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Click
        CORE.Dragging = False
        Me.Dispose()
    End Sub

    Private Sub Baloon1_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Disposed
        ' Frees the bitmap when a tap or its owner disposes the control.
        Image1.Dispose()
    End Sub

    Private Sub Baloon1_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint

        e.Graphics.DrawImage(Image1, New Rectangle(0, 0, Image1.Width, Image1.Height), 0, 0, Image1.Width, Image1.Height, GraphicsUnit.Pixel, m_mattr)

        e.Graphics.DrawString(Me.aText, CORE.FontSize(0), New SolidBrush(Color.Black), 5, 5)
    End Sub
End Class

End Namespace
