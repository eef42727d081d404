' Draws and drives the mailbox views. Inbox loads each .dat file in the current account's inbox
' folder into a row table and paints one line per message into a bitmap. Its clicks select a row,
' show a preview balloon, open a message, or start dragging the list after a half-second hold.
' Outbox collects the header lines of a send box file into one string per message. Accounts paints
' an account tile; hovering over it sets GUI.index, which picks the folder and file both boxes
' read.
Imports System.IO

Class Inbox
    Inherits Control
    ''' <summary>
    ''' One row per message: column 0 holds the file path, 1 the unread flag, 2 the file's first
    ''' line, 3 its second line (drawn as the row text), and 4 and 5 the next two lines.
    ''' </summary>
    Dim Mail(20, 5) As String
    Dim Fnt1 As Font = New Font("Arial", x(17), FontStyle.Regular)
    Dim Fnt2 As Font = New Font("Arial", x(17), FontStyle.Bold)
    Dim Fnt3 As Font = New Font("Arial", x(17) - 1, FontStyle.Bold)
    Dim l As Integer, RowFont As font
    Dim id(2) As String, box() As String
    ''' <summary>
    ''' TM times a press: if the button is still down when its 500 ms interval ends, the list
    ''' switches to dragging.
    ''' </summary>
    WithEvents IBox As PictureBox, TM As Timer
    Dim _row As Integer, g As Graphics

    Sub New()
        Me.Width = Screen.PrimaryScreen.Bounds.Width
        Me.Height = Screen.PrimaryScreen.Bounds.Height
        IBox = New PictureBox
        With IBox
            .Size = New Size(Me.Width, Me.Height)
            .Image = New Bitmap(Me.Width, Me.Height)
            Me.Controls.Add(IBox)
            TM = New Timer
            TM.Interval = 500
            TM.Enabled = False
            Dragging = False
            Call ReadInbox()
            Call DrawBT()
        End With
    End Sub
    ''' <summary>
    ''' Repaints the whole list on white. Rows start at y = 4 and step down by y(17), and unread
    ''' rows use the smaller bold Fnt3.
    ''' </summary>
    Private Sub DrawBT()
        On Error Resume Next
        g = Graphics.FromImage(Me.IBox.Image)
        g.FillRectangle(New SolidBrush(Color.White), 0, 0, Me.IBox.Image.Width, Me.IBox.Image.Height)
        l = 4
        For _i = 0 To Mail.Length - 1
            If Mail(_i, 1) = 1 Then
                RowFont = Fnt3
            Else
                RowFont = Fnt1
            End If
            g.DrawString(Mail(_i, 3), RowFont, C_Black, xx(17), l)
            l += y(17)
        Next
        g.Dispose()
        Me.IBox.Invalidate()
    End Sub
    ''' <summary>
    ''' Outlines the row at _row. MouseDown calls it with white before changing _row, to erase the
    ''' old outline, and with blue afterwards, to draw the new one.
    ''' </summary>
    Private Sub DrawBT_Select(ByVal c As Color)
        On Error Resume Next
        g = Graphics.FromImage(IBox.Image)
        g.DrawRectangle(New Pen(c), 5, _row * y(17) - 1, IBox.Width - GUI.img(3).Width - 10, y(17) + 3)
        g.Dispose()
        Me.IBox.Invalidate()
    End Sub
    Sub ReadInbox()
        On Error Resume Next
        Dim MS As StreamReader
        box = Directory.GetFileSystemEntries(HomeDir & "mail\inbox" & GUI.index & "\", "*.dat")
        ' A row for each file: ReDim Preserve cannot add rows, as it changes only the last dimension.
        ReDim Mail(box.Length, 5)
        _i = 0
        For n As Object = 0 To box.Length - 1
            MS = New StreamReader(box(n))
            Mail(n, 0) = box(n)
            ' Any path containing ".unread" is flagged unread; since Mail holds strings, the flag
            ' is stored as "1" or "0".
            If InStr(box(n), ".unread") <> 0 Then
                Mail(n, 1) = 1
            Else
                Mail(n, 1) = 0
            End If
            Mail(n, 2) = MS.ReadLine '// date
            Mail(n, 3) = MS.ReadLine '// title
            Mail(n, 4) = MS.ReadLine
            Mail(n, 5) = MS.ReadLine
            MS.Close()
            _i += 1
        Next
    End Sub
    Private Sub M_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles IBox.DoubleClick
        On Error Resume Next
        GUI.myBaloon.Dispose()
        ' Taken before the rename below, so OpenedMail keeps the ".unread" name of a message that was
        ' unread.
        OpenedMail = Mail(_row, 0)
        Me.Parent.Parent.Text = "x,Application.ViewMail"
        Me.Parent.Parent.Parent.Focus()
        File.Move(Mail(_row, 0), Mail(_row, 0).Replace(".unread", ".read"))
        Call ReadInbox()
        Call DrawBT()
    End Sub
    Private Sub M_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Ibox.MouseDown
        On Error Resume Next
        ' Starts the hold timer; MouseUp stops it before it ticks, so a plain click never drags.
        TM.Enabled = True
        Call DrawBT_Select(Color.White)
        ' "\" divides whole numbers and drops the remainder: with a pitch of 20, e.Y = 4 to 23 is
        ' row 0 and e.Y = 34 is row 1.
        _row = (e.Y - 4) \ y(17)
        Call DrawBT_Select(Color.Blue)
        Dim baloonTop As Integer
        GUI.myBaloon.Dispose()
        ' A blank balloon is built first only to learn its height for placement, then replaced by
        ' one showing the message's first line.
        GUI.myBaloon = New Controls.Baloon1("", 2016)
        ' Example: e.Y = 30, balloon height 50, Location.Y = 0 and img(1) height 40 give 30 - 20 -
        ' 40 = -30. That is below 1, so the balloon goes under the pointer at 30 + 50 - 5 = 75,
        ' with code 2015 instead of 2016.
        baloonTop = e.Y - GUI.myBaloon.Height / 2.5 + (Location.Y - GUI.img(1).Height)
        Dim d As Integer
        If baloonTop < 1 Then
            baloonTop = e.Y + GUI.myBaloon.Height - 5
            d = 2015
        Else
            d = 2016
        End If
        GUI.myBaloon.Dispose()
        GUI.myBaloon = New Controls.Baloon1(Mail(_row, 2) & vbNewLine & "Description ...", d)
        Me.Parent.Controls.Add(GUI.myBaloon)
        ' Centred in the grandparent; when the parent sits left of 0, the position is shifted
        ' right by the width of img(3).
        If Parent.Location.X < 0 Then
            _X = ((Me.Parent.Parent.Width - GUI.myBaloon.Width) / 2) + GUI.img(3).Width
        Else
            _X = ((Me.Parent.Parent.Width - GUI.myBaloon.Width) / 2)
        End If
        GUI.myBaloon.Location = New Point(_X, baloonTop)
        GUI.myBaloon.BringToFront()
        ' Saved at the press so that MouseMove keeps the grab point under the pointer, which it
        ' reads in screen coordinates.
        DragOffsetY = e.Y + Me.Location.Y
    End Sub
    Private Function ReadAttachment(ByRef content As String) As String
        ' Adding 10 skips the 9 characters of "filename=" and the opening quote, and the length
        ' leaves off the last character, so filename="a.txt" gives a.txt.
        Dim start As Integer = content.IndexOf("filename=") + 10
        Return content.Substring(start, content.Length - start - 1)
    End Function
    Private Function ReadBoundary(ByRef content As String) As String
        ' Parsed as in ReadAttachment. A value not starting with the 12-character prefix becomes
        ' "¤", and one shorter than 12 characters makes Substring throw to the caller.
        Dim start As Integer = content.IndexOf("boundary=") + 10
        Dim boundary As String = content.Substring(start, content.Length - start - 1)
        If boundary.Substring(0, 12) <> "_----------=" Then boundary = "¤"
        Return boundary
    End Function
    ''' <summary>
    ''' Both branches expect one character before the quote or "&lt;": ' "Ann" &lt;x&gt;' gives Ann,
    ''' and ' &lt;abc&gt;' gives abc. f is ByRef, so the caller's string changes too; if Substring
    ''' throws, f only loses its quotes.
    ''' </summary>
    Private Function cut1(ByRef f As String) As String
        Try
            If InStr(f, Chr(34), 0) <> 0 Then
                f = f.Substring(2, f.IndexOf("<") - 4)
                GoTo o
            End If
            If InStr(f, "<", 0) <> 0 Then
                f = f.Substring(f.IndexOf("<") + 1, f.Length - 3)
                GoTo o
            End If
        Catch ex As Exception
        End Try
o:
        f = f.Replace(Chr(34), "")
        cut1 = f
    End Function
    Private Sub IBox_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Ibox.MouseMove
        If Dragging Then IBox.Location = New Point(IBox.Location.X, MousePosition.Y - DragOffsetY)
    End Sub
    Private Sub IBox_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Ibox.MouseUp
        Dragging = False
        TM.Enabled = False
    End Sub
    ''' <summary>
    ''' Runs once per hold: it hides the balloon and the outline, turns on dragging and stops
    ''' itself.
    ''' </summary>
    Private Sub TM_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TM.Tick
        On Error Resume Next
        GUI.myBaloon.Dispose()
        Call DrawBT_Select(Color.White)
        Dragging = True
        TM.Enabled = False
    End Sub
End Class

Class Outbox
    Inherits Control
    Dim Image1 As System.Drawing.Image
    Dim Mail(0) As String, i As Integer
    Dim l As Integer, Fnt1 As Font = New Font("Arial", x(17), FontStyle.Regular)
    Dim Fnt2 As Font = New Font("Arial", x(17), FontStyle.Bold)
    Dim Fnt3 As Font = New Font("Arial", x(17) - 1, FontStyle.Bold)
    Dim FontSize As font
    Dim drawBrush As New SolidBrush(Color.Black)

    Public Sub readOutBox()
        Dim sr As StreamReader, fs As FileStream, l As String
        Try
            ' File errors, including a missing send box, are swallowed and leave Mail as it was.
            fs = New FileStream(AppPath + "bin\SendBox" & GUI.index & ".dat", FileMode.Open, FileAccess.Read)
            sr = New StreamReader(fs)
            ' Each line containing ": " is added to the current message, followed by "§". A line
            ' of just "." closes the message and opens a new slot. i is a field that is never
            ' reset, so a later call appends after the last message.
            Do While Not sr.EndOfStream
                l = sr.ReadLine
                Try
                    If InStr(l, ": ") <> 0 Then Mail(i) &= l & "§"
                Catch ex As Exception
                End Try
                If l = "." Then
                    i += 1
                    ReDim Preserve Mail(i)
                End If
            Loop
            sr.Close()
            fs.Close()
        Catch ex As Exception
        End Try
    End Sub

    Private Sub Outbox_Paint(ByVal sender As System.Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        On Error Resume Next
        l = 4
        e.Graphics.DrawString("Outbox" & GUI.index, Fnt1, drawBrush, 0, 0)
    End Sub
    ''' <summary>
    ''' Returns the first "§" field of message g that contains st, with every copy of st removed.
    ''' For "Subject: Hi§" and st "Subject: " it gives Hi; if no field matches, it returns "-".
    ''' </summary>
    Private Function GetVal(ByVal g As Integer, ByVal st As String) As String
        Dim sp() As String = Mail(g).Split("§"c)
        For i As Integer = 0 To sp.Length - 1
            If InStr(sp(i), st) <> 0 Then
                GetVal = sp(i).Replace(st, "")
                Exit Function
            End If
        Next
        Return "-"
    End Function
    Private Function cut1(ByRef f As String) As String
        Try
            If InStr(f, Chr(34), 0) <> 0 Then
                f = f.Substring(2, f.IndexOf("<") - 4)
                GoTo o
            End If
            If InStr(f, "<", 0) <> 0 Then
                f = f.Substring(f.IndexOf("<") + 1, f.Length - 3)
                GoTo o
            End If
        Catch ex As Exception
        End Try
o:
        f = f.Replace(Chr(34), "")
        cut1 = f
    End Function
End Class

Class Accounts
    Inherits Control
    Dim accountNumber As Integer, Font1Size As Font
    Dim drawBrush As New SolidBrush(Color.Black), memH As Integer
    Sub New(ByVal i As Integer)
        accountNumber = i
        Me.Width = GUI.img(3).Width
        Me.Height = GUI.img(3).Height
        Font1Size = New Font("Arial", x(16), FontStyle.Bold)
    End Sub
    Function GetAccountNumber() As String
        Return accountNumber
    End Function
    Private Sub Accounts_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.DoubleClick
        ' memH = 0 means expanded: a double-click saves the height and collapses the tile to yy(7)
        ' + 5, and the next one restores it.
        If memH = 0 Then
            memH = Me.Height
            Me.Height = yy(7) + 5
        Else
            Me.Height = memH
            memH = 0
        End If
        Call GUI.ACCL()
    End Sub
    Private Sub Accounts_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        ' Hovering selects the account: GUI.index names the inbox folder and the send box file
        ' that the other views read.
        GUI.index = accountNumber
    End Sub
    Private Sub Accounts_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        On Error Resume Next
        e.Graphics.DrawImage(GUI.img(3), 0, 0)
        e.Graphics.DrawString(ReadFromINI(HomeDir & "mail\account" & accountNumber & ".conf", "Name"), Font1Size, drawBrush, xx(16), y(16))
    End Sub
End Class
