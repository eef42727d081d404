' Holds shared state and three controls that describe themselves through Text, a comma-separated
' list whose first two fields are width and height. SimpleMail shows a setup wizard or the
' full-screen mail GUI, depending on whether HomeDir has a mail folder. Status adds a log box that
' any code can reach through the shared Log field. NewMail paints the compose strip and turns
' clicks on fixed regions into actions.
Imports System.IO

Module API
    Public OpenedMail As String
    Public ACC As String = "0", parent As Boolean = True
End Module

Namespace Plugin.Application

Public Class Status
    Inherits Control
    Dim Font2Size As font
    ''' <summary>
    ''' Shared, so each new Status replaces the box that other code writes to through Status.Log.
    ''' </summary>
    Public Shared Log As TextBox

    Sub New()
        Name = "Status"
        Me.Text = GUI.img(0).Width & "," & GUI.img(0).Height & "," & 50 & "," & 80 & ",1,0,0,0,1,,"
        Me.Width = GUI.img(0).Width
        Me.Height = GUI.img(0).Height
        ' The font size comes from x(4), so the log text scales with the same table that sizes the
        ' other controls.
        Font2Size = New Font("Arial", x(4), FontStyle.Regular)
        Log = New TextBox
        Log.Location = New Point(0, 0)
        Log.Multiline = True
        Log.Size = New Size(Me.Width, 200)
        Log.ScrollBars = ScrollBars.Vertical
        Log.Font = Font2Size
        Me.Controls.Add(Log)
    End Sub
End Class
Public Class SimpleMail
    Inherits Control
    Sub New()
        ' Any failing step, such as a missing image file, is skipped, and construction goes on
        ' with the next line.
        On Error Resume Next
        INIT()
        ReadXY("SimpleMail", 42)
        ' If HomeDir has no mail folder, the setup wizard is shown; once the folder exists, the
        ' full-screen mail GUI is built.
        If Not Directory.Exists(HomeDir & "mail") Then
            Name = "SimpleMail Wizard"
            GUI.img(0) = New Bitmap(ImgPath & "1010.png")
            Me.Text = GUI.img(0).Width & "," & GUI.img(0).Height & "," & 50 & "," & 100 & ",1,0,0,1,1,,"
            Dim MM As New Wizard1
            Me.Controls.Add(MM)
        Else
            Name = "SimpleMail"
            Me.Width = Screen.PrimaryScreen.Bounds.Width
            Me.Height = Screen.PrimaryScreen.Bounds.Height
            Me.Text = Width & "," & Height & ",0,0,1,1,1,1,0," & RandomString(5, False) & ",592.1.gif"
            Dim r As New GUI
            Me.Controls.Add(r)
        End If
    End Sub
End Class
Public Class NewMail
    Inherits Control
    Public Shared index As Integer
    Dim i As Integer, tmp As Integer
    Sub New()
        Name = "Write New Mail"
        Me.Text = Screen.PrimaryScreen.Bounds.Width - x(15) & "," & Screen.PrimaryScreen.Bounds.Height - xx(15) & "," & y(15) & "," & yy(15) & ",1,1,1,1,1,,"
    End Sub
    ''' <summary>
    ''' Each branch tests a rectangle from the x, xx, y and yy tables with strict bounds, so a click
    ''' on an edge misses. The first rectangle that holds the point wins. Region 25 does nothing,
    ''' and region 26 closes the window by disposing the parent.
    ''' </summary>
    Private Sub NewMail_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        Try
            If e.X > x(18) And e.X < xx(18) And e.Y > y(18) And e.Y < yy(18) Then
                MsgBox("Send Now")
            ElseIf e.X > x(19) And e.X < xx(19) And e.Y > y(19) And e.Y < yy(19) Then
                MsgBox("Save Draft")
            ElseIf e.X > x(20) And e.X < xx(20) And e.Y > y(20) And e.Y < yy(20) Then
                MsgBox("Search Text")
            ElseIf e.X > x(21) And e.X < xx(21) And e.Y > y(21) And e.Y < yy(21) Then
                MsgBox("Search and replace")
            ElseIf e.X > x(22) And e.X < xx(22) And e.Y > y(22) And e.Y < yy(22) Then
                MsgBox("Copy to file")
            ElseIf e.X > x(23) And e.X < xx(23) And e.Y > y(23) And e.Y < yy(23) Then
                MsgBox("Paste from file")
            ElseIf e.X > x(24) And e.X < xx(24) And e.Y > y(24) And e.Y < yy(24) Then
                MsgBox("Paste from file as Quotation")
            ElseIf e.X > x(25) And e.X < xx(25) And e.Y > y(25) And e.Y < yy(25) Then
            ElseIf e.X > x(26) And e.X < xx(26) And e.Y > y(26) And e.Y < yy(26) Then
                Parent.Dispose()
            End If
        Catch ex As Exception
        End Try
    End Sub
    Private Sub InPaint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        On Error Resume Next
        ' If the parent spans the working area, the strip fills it; otherwise it is x(15) plus 2
        ' pixels narrower than the screen.
        If Parent.Width = Screen.PrimaryScreen.WorkingArea.Width Then
            Me.Width = Screen.PrimaryScreen.WorkingArea.Width
        Else
            Me.Width = Screen.PrimaryScreen.Bounds.Width - x(15) - 2
        End If
        e.Graphics.DrawImage(GUI.img(5), 0, 0)
    End Sub
End Class
End Namespace
