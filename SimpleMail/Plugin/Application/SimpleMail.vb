Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports System.Net.NetworkInformation

Namespace Plugin.Application
''' <summary>
''' Shows one opened message: the constructor sizes the control from the primary screen bounds, then
''' DrawBT renders the message body once into an off-screen bitmap. After that, Paint only copies
''' images, so the body file is read a single time per control.
''' </summary>
Public Class ViewMail
    Inherits System.Windows.Forms.Control
    Dim bmp As System.Drawing.Image
    Dim g As System.Drawing.Graphics
    Public Sub New()
        Me.Name = "View Mail"
        ' Text repeats the width and height set below, followed by y(31), yy(31) and a run of
        ' fixed fields. Width and Height must be set before DrawBT, because the bitmap takes its
        ' size from them.
        Me.Text = Screen.PrimaryScreen.Bounds.Width - x(31) & "," & Screen.PrimaryScreen.Bounds.Height - xx(31) & "," & y(31) & "," & yy(31) & ",1,1,1,1,1,,"
        Me.Width = Screen.PrimaryScreen.Bounds.Width - x(31)
        Me.Height = Screen.PrimaryScreen.Bounds.Height - xx(31)
        DrawBT()
    End Sub
    ''' <summary>
    ''' Each body line is drawn 8 pixels below the previous one, starting at y=10, so the bitmap
    ''' height limits how much shows. With Height 400, the 49th line starts at 10+48*8=394, and
    ''' every later line falls off the bitmap.
    ''' </summary>
    Private Sub DrawBT()
        ' A missing body file or a failed draw raises no exception here; execution moves on to the
        ' next line, which is why the loop checks the reader for Nothing.
        On Error Resume Next
        bmp = New Bitmap(Me.Width, Me.Height)
        g = Graphics.FromImage(bmp)
        g.FillRectangle(New SolidBrush(Color.White), 0, 0, bmp.Width, bmp.Height)
        ' _i is not declared in this method, so it is reset here so that every render starts at
        ' the top.
        _i = 10
        ' The body path comes from the opened mail's path with either status suffix swapped for
        ' ".body", for example "m7.unread.dat" becomes "m7.body". Both Replace calls run, and a
        ' name holding neither suffix is used unchanged.
        Dim MailReader As New System.IO.StreamReader(OpenedMail.Replace(".unread.dat", ".body").Replace(".read.dat", ".body"))
        ' With no body to read, the loop is passed by: On Error Resume Next would go on into it, endlessly.
        Do While MailReader IsNot Nothing AndAlso MailReader.Peek <> -1
            _txt = MailReader.ReadLine
            g.DrawString(_txt, FontSize(0), C_Black, 10, _i)
            ' The step is a fixed 8 pixels whatever font FontSize(0) returns.
            _i = _i + 8
        Loop
        MailReader.Close()
        ' Only the Graphics is released; bmp is kept for every later Paint.
        g.Dispose()

        ' Invalidate makes Paint run again so the newly filled bitmap is shown.
        Invalidate()
    End Sub
    ''' <summary>
    ''' img(4) is drawn at the top and the body bitmap directly beneath it. Because the bitmap is as
    ''' tall as the whole control, its bottom img(4).Height pixels are drawn past the control's
    ''' lower edge.
    ''' </summary>
    Private Sub InPaint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        On Error Resume Next
        e.Graphics.DrawImage(img(4), 0, 0)
        e.Graphics.DrawImage(bmp, 0, img(4).Height)
    End Sub
End Class
''' <summary>
''' A page-by-page account wizard. CTAB is the current page and PTAB the page last painted;
''' MouseDown moves CTAB back or forward and calls Invalidate, and Paint draws that page's labels
''' and swaps in its input controls. Gmail and Ryerson finish on page 3, while "Other" goes through
''' page 5. Finishing writes an account file and disposes the parent.
''' </summary>
Public Class Wizard1
    Inherits System.Windows.Forms.Control
    Dim CTAB As Integer = 1
    ''' <summary>
    ''' PTAB starts at 0, so the first Paint always counts as a page change and adds page 1's
    ''' controls.
    ''' </summary>
    Dim PTAB As Integer
    ''' <summary>
    ''' Set when leaving page 1; pages 2 to 4 and the page-3 save all branch on it.
    ''' </summary>
    Dim Provider As String
    Private WithEvents ComboBox1 As ComboBox
    Private WithEvents TextBox1 As TextBox
    Private WithEvents TextBox2 As TextBox
    Private WithEvents TextBox3 As TextBox
    Private WithEvents TextBox4 As TextBox
    Private WithEvents TextBox5 As TextBox
    Private WithEvents TextBox6 As TextBox
    Private WithEvents ChkBox1 As CheckBox
    Private WithEvents ChkBox2 As CheckBox

    ''' <summary>
    ''' Only MX(0) is used. It is stored as a String and converted back to an Integer wherever it
    ''' builds a Point.
    ''' </summary>
    Dim MX(1) As String
    Dim drawBrush As New SolidBrush(Color.Black)
    Public Sub New()
        On Error Resume Next
        Me.Name = "SimpleMail Wizard"
        Me.Text = img(0).Width & "," & img(0).Height & "," & 50 & "," & 100 & ",1,0,0,1,1,,"
        Me.Width = img(0).Width
        Me.Height = img(0).Height
        ' The controls are only created here; Paint adds them to Controls when their page is
        ' shown.
        ComboBox1 = New ComboBox
        TextBox1 = New TextBox
        TextBox2 = New TextBox
        TextBox3 = New TextBox
        TextBox4 = New TextBox
        TextBox5 = New TextBox
        TextBox6 = New TextBox
        ChkBox1 = New CheckBox
        ChkBox2 = New CheckBox

        ComboBox1.Items.Add("Gmail")
        ComboBox1.Items.Add("Ryerson")
        ComboBox1.Items.Add("Other")
        ComboBox1.SelectedIndex = 0
        ComboBox1.Font = FontSize(1)
        ComboBox1.Width = yy(1)

        TextBox1.Font = FontSize(1)
        TextBox2.Font = FontSize(1)

        MX(0) = (xx(1) * 1 + 25)
        ComboBox1.Location = New Point(MX(0), y(1) * 3)
        TextBox1.Location = New Point(xx(1) * 2 + 25, y(1) * 3)
        TextBox2.Location = New Point(xx(1) * 2 + 25, y(1) * 5)

        TextBox3.Font = FontSize(1)
        TextBox4.Font = FontSize(1)
        ' TextBox3/4 and TextBox5/6 share TextBox1/2's positions. They don't overlap on screen
        ' because Paint removes every text box and check box whenever the page changes.
        TextBox3.Location = New Point(xx(1) * 2 + 25, y(1) * 3)
        TextBox4.Location = New Point(xx(1) * 2 + 25, y(1) * 5)

        TextBox5.Font = FontSize(1)
        TextBox6.Font = FontSize(1)
        TextBox5.Location = New Point(xx(1) * 2 + 25, y(1) * 3)
        TextBox6.Location = New Point(xx(1) * 2 + 25, y(1) * 5)

        ChkBox1.Font = FontSize(1)
        ChkBox2.Font = FontSize(1)

        ChkBox1.Text = "SSL"
        ChkBox2.Text = "SSL"

        ' Both check boxes share one spot; ChkBox1 is shown on page 3 and ChkBox2 on page 4.
        ChkBox1.Location = New Point(MX(0), y(1) * 7)
        ChkBox2.Location = New Point(MX(0), y(1) * 7)
    End Sub
    ''' <summary>
    ''' The rectangle at index 2 steps back, but never below page 1. The one at index 3 runs the
    ''' current page's action and then advances. The comparisons are strict, so a click exactly on
    ''' an edge does nothing.
    ''' </summary>
    Private Sub Wizard1_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        On Error Resume Next
        If e.X > x(2) And e.X < xx(2) And e.Y > y(2) And e.Y < yy(2) Then
            If CTAB < 2 Then Exit Sub
            CTAB -= 1
            Invalidate()
        ElseIf e.X > x(3) And e.X < xx(3) And e.Y > y(3) And e.Y < yy(3) Then
            If CTAB = 1 Then
                MessageBox.Show("SimpleMail is in ""beta"" stage. [only receiving mail works] We need your support to finish it. Please buy SimpleOS license." & vbCrLf & vbCrLf & "If you already have purchased a license, help us spread the word.", _
                    "", _
                    MessageBoxButtons.OK, _
                    MessageBoxIcon.Error, _
                    MessageBoxDefaultButton.Button1)
                ' The provider is the combo's item text, which the page-3 and page-5 branches
                ' compare against "Gmail" and "Ryerson".
                Provider = ComboBox1.Items(ComboBox1.SelectedIndex)
            ElseIf CTAB = 3 Then
                If Provider = "Gmail" Then
                    Add_Account(ACC)
                    ' IniValues is a colon-separated list of key=value pairs, and one username and
                    ' password serve for both POP and SMTP. It is filled before SaveToINI, which
                    ' receives only the path and an empty string.
                    IniValues = "Name=Gmail:POPUsername=" & TextBox1.Text & ":POPPassword=" & TextBox2.Text & ":SMTPUsername=" & TextBox1.Text & ":SMTPPassword=" & TextBox2.Text
                    IniValues = IniValues & ":POPServer=pop.gmail.com:POPPort=995:POPSSL=1:SMTPServer=smtp.gmail.com:SMTPPort=465:SMTPSSL=1"
                    SaveToINI(HomeDir & "mail\account" & ACC & ".conf", "")
                    If API.parent = True Then
                        ' When API.parent is True, the grandparent is disposed as well as the
                        ' parent.
                        Me.Parent.Parent.Dispose()
                    End If
                    RefreshAccounts()
                    Me.Parent.Dispose()
                ElseIf Provider = "Ryerson" Then
                    Add_Account(ACC)
                    IniValues = "Name=Ryerson:POPUsername=" & TextBox1.Text & ":POPPassword=" & TextBox2.Text & ":SMTPUsername=" & TextBox1.Text & ":SMTPPassword=" & TextBox2.Text
                    IniValues = IniValues & ":POPServer=mail.ryerson.ca:POPPort=995:POPSSL=1:SMTPServer=mail.ryerson.ca:SMTPPort=465:SMTPSSL=1"
                    SaveToINI(HomeDir & "mail\account" & ACC & ".conf", "")
                    RefreshAccounts()
                    If API.parent = True Then
                        Me.Parent.Parent.Dispose()
                    End If
                    Me.Parent.Dispose()
                End If
            ElseIf CTAB = 5 Then
                Add_Account(ACC)
                IniValues = "POPServer=" & TextBox1.Text & ":SMTPServer=" & TextBox2.Text & ":POPUsername=" & TextBox3.Text & ":POPPassword=" & TextBox4.Text & ":SMTPUsername=" & TextBox5.Text & ":SMTPPassword=" & TextBox6.Text

                ' When SSL is ticked, POP uses port 995; otherwise it uses 110.
                If ChkBox1.CheckState = CheckState.Checked Then
                    IniValues = IniValues & ":POPPort=995"
                    IniValues = IniValues & ":POPSSL=1"
                Else
                    IniValues = IniValues & ":POPPort=110"
                    IniValues = IniValues & ":POPSSL=0"
                End If

                ' When SSL is ticked, SMTP uses port 465; otherwise it uses 25.
                If ChkBox2.CheckState = CheckState.Checked Then
                    IniValues = IniValues & ":SMTPPort=465"
                    IniValues = IniValues & ":SMTPSSL=1"
                Else
                    IniValues = IniValues & ":SMTPPort=25"
                    IniValues = IniValues & ":SMTPSSL=0"
                End If

                SaveToINI(HomeDir & "mail\account" & ACC & ".conf", "")
                RefreshAccounts()
                If API.parent = True Then
                    Me.Parent.Parent.Dispose()
                End If
                Me.Parent.Dispose()
            End If
            ' On pages 1, 2 and 4, and on page 3 for "Other", advancing is the only effect apart
            ' from storing Provider on page 1.
            CTAB += 1
            Invalidate()
        End If
    End Sub
    ''' <summary>
    ''' Creates the four mailbox folders suffixed with ACC, then writes a template account file
    ''' named with z that has empty server and login fields. CreateDirectory does nothing for
    ''' folders that already exist, and the writer overwrites any existing file of that name.
    ''' </summary>
    Private Sub Add_Account(ByVal z As String)
        System.IO.Directory.CreateDirectory(HomeDir & "mail\inbox" & ACC)
        System.IO.Directory.CreateDirectory(HomeDir & "mail\outbox" & ACC)
        System.IO.Directory.CreateDirectory(HomeDir & "mail\sent" & ACC)
        System.IO.Directory.CreateDirectory(HomeDir & "mail\trash" & ACC)
        Dim AccountWriter As New System.IO.StreamWriter(HomeDir & "mail\account" & z & ".conf", False)
        AccountWriter.WriteLine("Name=Inbox" & z)
        AccountWriter.WriteLine("POPServer=")
        AccountWriter.WriteLine("POPPort=")
        AccountWriter.WriteLine("POPUsername=")
        AccountWriter.WriteLine("POPPassword=")
        AccountWriter.WriteLine("POPMaxHeader=100")
        AccountWriter.WriteLine("POPSSL=0")
        AccountWriter.WriteLine("POPSSLVerify=1")
        AccountWriter.WriteLine("SMTPServer=")
        AccountWriter.WriteLine("SMTPPort=")
        AccountWriter.WriteLine("SMTPAuth=")
        AccountWriter.WriteLine("SMTPUsername=")
        AccountWriter.WriteLine("SMTPPassword=")
        AccountWriter.WriteLine("SMTPSSL=0")
        AccountWriter.WriteLine("SMTPSSLVerify=1")
        AccountWriter.WriteLine("Signature=")
        AccountWriter.Close()
    End Sub
    ''' <summary>
    ''' The background and label text are redrawn on every paint, but child controls change only
    ''' when NewPage is True.
    ''' </summary>
    Private Sub Wizard1_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        On Error Resume Next
        e.Graphics.DrawImage(img(0), 0, 0)
        ' The fields are removed and added only when the page changes: doing it on every paint paints again, endlessly.
        Dim NewPage As Boolean = CTAB <> PTAB
        PTAB = CTAB
        If NewPage Then
            Me.Controls.Remove(TextBox1)
            Me.Controls.Remove(TextBox2)

            Me.Controls.Remove(TextBox3)
            Me.Controls.Remove(TextBox4)

            Me.Controls.Remove(TextBox5)
            Me.Controls.Remove(TextBox6)

            Me.Controls.Remove(ChkBox1)
            Me.Controls.Remove(ChkBox2)
        End If

        If CTAB = 1 Then
            If NewPage Then Me.Controls.Add(ComboBox1)
            e.Graphics.DrawString("Choose Mail Provider", FontSize(2), drawBrush, xx(1), y(1))
        ElseIf CTAB = 2 Then
            ' ComboBox1 is not in the shared removal list, so it is taken off only on page 2.
            ' Stepping back to page 1 adds it again.
            If NewPage Then Me.Controls.Remove(ComboBox1)
            If Provider = "Gmail" Or Provider = "Ryerson" Then
                e.Graphics.DrawString("Username:", FontSize(1), drawBrush, MX(0), y(1) * 3)
                e.Graphics.DrawString("Password:", FontSize(1), drawBrush, MX(0), y(1) * 5)
                e.Graphics.DrawString(Provider & " Login Information", FontSize(2), drawBrush, xx(1), y(1))
            Else
                e.Graphics.DrawString("POP  :", FontSize(1), drawBrush, MX(0), y(1) * 3)
                e.Graphics.DrawString("SMTP :", FontSize(1), drawBrush, MX(0), y(1) * 5)
                e.Graphics.DrawString("Mail Server Information", FontSize(2), drawBrush, xx(1), y(1))
            End If
            If NewPage Then Me.Controls.Add(TextBox1)
            If NewPage Then Me.Controls.Add(TextBox2)
        ElseIf CTAB = 3 Then
            If Provider = "Gmail" Or Provider = "Ryerson" Then
                e.Graphics.DrawString("Finished", FontSize(2), drawBrush, xx(1), y(1))
            Else
                e.Graphics.DrawString("Username:", FontSize(1), drawBrush, MX(0), y(1) * 3)
                e.Graphics.DrawString("Password:", FontSize(1), drawBrush, MX(0), y(1) * 5)
                e.Graphics.DrawString("POP Server Setup", FontSize(2), drawBrush, xx(1), y(1))
                If NewPage Then Me.Controls.Add(TextBox3)
                If NewPage Then Me.Controls.Add(TextBox4)
                If NewPage Then Me.Controls.Add(ChkBox1)
            End If
        ElseIf CTAB = 4 Then
            If Provider = "Gmail" Or Provider = "Ryerson" Then
            Else
                e.Graphics.DrawString("Username:", FontSize(1), drawBrush, MX(0), y(1) * 3)
                e.Graphics.DrawString("Password:", FontSize(1), drawBrush, MX(0), y(1) * 5)
                e.Graphics.DrawString("SMTP Server Setup", FontSize(2), drawBrush, xx(1), y(1))
                If NewPage Then Me.Controls.Add(TextBox5)
                If NewPage Then Me.Controls.Add(TextBox6)
                If NewPage Then Me.Controls.Add(ChkBox2)
            End If
        ElseIf CTAB = 5 Then
            e.Graphics.DrawString("Finished", FontSize(2), drawBrush, xx(1), y(1))

        End If
    End Sub
End Class
''' <summary>
''' The Paint handler is empty, so this control draws nothing of its own.
''' </summary>
Public Class SimpleMail_Tray
    Inherits System.Windows.Forms.Control
    Private Sub InPaint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint

    End Sub
End Class
End Namespace
