' The mail client's jobs, each opened through the kernel (Application.SimpleMail) and used as a
' person would, against dovecot on this machine (Pop3Server: user u1 holding two messages).
Imports SimpleOS

Public Class MailTests
    Inherits TreeTest
    Implements IClassFixture(Of Pop3Server)

    ''' <summary>
    ''' The fixture's Plain and Tls ports are what each account config below points its POP port at.
    ''' </summary>
    Private server As Pop3Server
    ''' <summary>
    ''' The tests treat this folder as the plugin's mail folder, with account confs and the
    ''' inbox/outbox/sent/trash folders of each account.
    ''' </summary>
    Private Home As String = Tree.File("root\mail")

    Public Sub New(ByVal server As Pop3Server)
        Me.server = server
        ' Deleted with its contents, so every test starts with no account; with no mail folder,
        ' SimpleMail's constructor shows the wizard instead of the mail window.
        If Directory.Exists(Home) Then Directory.Delete(Home, True)
        Reset()
    End Sub

    ' Not inlined into the constructor, which runs before the tree's assemblies are hooked up.
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)>
    Private Sub Reset()
        ' What one test left in the plugin's shared state: a device starts afresh.
        GUI.index = 0
        ' API is a Module without an access modifier, so it is Friend and can only be reached by
        ' reflection; its fields are shared, hence the Nothing target. "0" and True are the values
        ' API declares.
        GetType(GUI).Assembly.GetType("API").GetField("ACC").SetValue(Nothing, "0")
        GetType(GUI).Assembly.GetType("API").GetField("parent").SetValue(Nothing, True)
    End Sub

    ' The rectangle xyN of usr\SimpleMail.conf (x, xx, y, yy), and its centre.
    Private Function Xy(ByVal n As Integer) As Integer()
        ' Takes the first line starting with "xyN=" (the "=" keeps xy1 from matching xy10) and
        ' parses its four fields: "xy8=10,30,5,25" gives {10, 30, 5, 25}. First throws if the conf
        ' lacks that key.
        Return IO.File.ReadAllLines(Tree.File("usr\SimpleMail.conf")).First(Function(l) l.StartsWith("xy" & n & "=")).Split("="c)(1).Split(","c).Select(Function(v) CInt(v)).ToArray()
    End Function

    Private Function Spot(ByVal n As Integer) As Point
        Dim r As Integer() = Xy(n)
        ' Integer centre of the rectangle: {10, 30, 5, 25} gives (20, 15). XYTopology's strict
        ' comparisons still accept it whenever each side spans at least 2 pixels.
        Return New Point((r(0) + r(1)) \ 2, (r(2) + r(3)) \ 2)
    End Function

    ' An account as the wizard leaves it, with the given POP port, POPSSL and POPSSLVerify.
    Private Sub Account(ByVal n As Integer, ByVal port As Integer, ByVal ssl As String, Optional ByVal verify As String = "0")
        For Each d As String In {"inbox", "outbox", "sent", "trash"}
            ' The four folders numbered with the account, as Inbox.ReadInbox looks for "inbox" &
            ' GUI.index.
            Directory.CreateDirectory(Path.Combine(Home, d & n))
        Next
        ' Plain "key=value" lines, the form ReadFromINI splits at the first "=".
        IO.File.WriteAllLines(Path.Combine(Home, "account" & n & ".conf"), {"Name=Test" & n, "POPServer=127.0.0.1", "POPPort=" & port,
            "POPUsername=u1", "POPPassword=pw1", "POPMaxHeader=100", "POPSSL=" & ssl, "POPSSLVerify=" & verify})
    End Sub

    Private Function Start() As Form
        ' Returned as Form, so the signature names no type of the tree.
        Dim k As New Kernel()
        k.Open("Application.SimpleMail")
        k.Show()
        Pump()
        Return k
    End Function

    ' The mail window (GUI); helpers name no type of the tree, which xunit's discovery could not load.
    Private Function MailWindow(ByVal k As Object) As Control
        ' With an existing mail folder, SimpleMail adds exactly one child, the GUI, so it is
        ' Controls(0) of the first window's plugin.
        Return CType(k, Kernel).Windows(0).Plugin.Controls(0)
    End Function

    ' The toolbar picture that takes the taps.
    Private Function Bar(ByVal g As Control) As PictureBox
        Return g.Controls.OfType(Of PictureBox)().First()
    End Function

    Private Function Parts(ByVal g As Control, ByVal type As String) As List(Of Control)
        ' Matches by type name instead of by type so no tree type appears here; disposed controls
        ' are skipped.
        Return g.Controls.Cast(Of Control)().Where(Function(c) c.GetType().Name = type AndAlso Not c.IsDisposed).ToList()
    End Function

    Private Function Field(Of T)(ByVal c As Control, ByVal name As String) As T
        ' GetField returns Nothing when there is no such private instance field, and GetValue then
        ' throws NullReferenceException.
        Return CType(c.GetType().GetField("_" & name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(c), T)
    End Function

    ' A person typing into a field of c: the field takes the focus, then each key goes to the control that has the focus.
    Private Function Typing(ByVal c As Control, ByVal name As String, ByVal text As String) As IEnumerable(Of Action)
        ' Nothing runs here: the focus step and one step per character are handed to Act. Keys
        ' start at the top-level control and Key searches down from there for the focused one.
        Return {New Action(Sub() Field(Of TextBox)(c, name).Focus())}.Concat(text.Select(Function(ch) New Action(Sub() Key(c.TopLevelControl, ch))))
    End Function

    ' A key (WM_CHAR) to the control in c that has the focus.
    Private Sub Key(ByVal c As Control, ByVal ch As Char)
        ' Depth-first search for the focused control; if none has the focus, the character is
        ' dropped.
        If c.Focused Then
            ' WndProc is protected, hence reflection; &H102 carries the character code in wParam,
            ' as WM_CHAR does.
            GetType(Control).GetMethod("WndProc", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {Message.Create(c.Handle, &H102, New IntPtr(AscW(ch)), IntPtr.Zero)})
        Else
            For Each d As Control In c.Controls
                Key(d, ch)
            Next
        End If
    End Sub

    ' Takes a person's steps one a timer tick, so the program works in its own message loop between them (a
    ' window that never idles would keep a pump from returning).
    Private Sub Act(ByVal ParamArray steps As IEnumerable(Of Action)())
        ' The groups of steps are flattened in the order given.
        Dim todo As New Queue(Of Action)(steps.SelectMany(Function(s) s))
        Dim failure As Exception = Nothing
        Using t As New System.Windows.Forms.Timer()
            t.Interval = 50
            AddHandler t.Tick,
                Sub()
                    ' Stopped while a step runs, so a step that blocks in a nested message loop,
                    ' such as a message box, is not entered again by the next tick.
                    t.Stop()
                    Try
                        todo.Dequeue()()
                    Catch e As Exception
                        ' The failure is kept and the queue emptied, so the wait below ends at
                        ' once and the exception is rethrown on the test's own path.
                        failure = e
                        todo.Clear()
                    End Try
                    ' Restarted only while steps remain, giving at least 50 ms of the program's
                    ' own message loop between steps.
                    If todo.Count > 0 Then t.Start()
                End Sub
            t.Start()
            ' At most 30000 for all steps to run.
            Assert.True(Until(Function() todo.Count = 0, 30000))
        End Using
        If failure IsNot Nothing Then Throw failure
    End Sub

    ' Pixels darker than mid-grey in a part of a picture (text; the blue row frame is not).
    Private Function Dark(ByVal img As Image, ByVal r As Rectangle) As Integer
        ' A Bitmap copy allows GetPixel on any Image. Right and Bottom are exclusive, so a 300×20
        ' rectangle checks 6000 pixels.
        Dim b As New Bitmap(img)
        For x As Integer = r.Left To r.Right - 1
            For y As Integer = r.Top To r.Bottom - 1
                Dim c As Color = b.GetPixel(x, y)
                ' All three channels must be below 128: pure blue (0, 0, 255) fails on B, so the
                ' selection frame adds nothing.
                If c.R < 128 AndAlso c.G < 128 AndAlso c.B < 128 Then Dark += 1
            Next
        Next
    End Function

    ' Taps Check mail (toolbar 8) in a new mail window: the Status log, then the boxes shown.
    Private Function Check(Optional ByVal answer As DialogResult = DialogResult.OK) As String()
        ' Boxes answers every box with the given result and records what they said.
        Using k As Kernel = CType(Start(), Kernel), b As New Boxes()
            b.Answer = answer
            Tap(Bar(MailWindow(k)), Spot(8))
            ' The Status plugin's only child is its Log text box, so Controls(0).Text is the whole
            ' check log.
            Dim status As Control = k.Windows.First(Function(w) TypeOf w.Plugin Is Plugin.Application.Status).Plugin
            ' The boxes' texts are joined with "|", so tests can check their order with a single
            ' string.
            Return {status.Controls(0).Text, String.Join("|", b.Seen)}
        End Using
    End Function

    Private Function Stored() As String()
        ' Both files per message are counted, .dat and .body.
        Return Directory.GetFiles(Path.Combine(Home, "inbox0"))
    End Function

    <Fact>
    Public Sub FirstStartRunsTheWizardWhoseAccountTheMailWindowThenLists()
        Dim k As New Kernel()
        Dim w As Window = k.Open("Application.SimpleMail")
        k.Show()
        Dim wizard As Control = w.Plugin.Controls(0)
        Using b As New Boxes()
            ' Spot(2) and Spot(3) are the wizard buttons taken from xy2 and xy3 of the same conf
            ' the plugin reads.
            Tap(wizard, Spot(2))
            Field(Of ComboBox)(wizard, "ComboBox1").SelectedIndex = 2
            Tap(wizard, Spot(3))
            ' Back on the first page left it there: its Next gave the notice.
            Assert.StartsWith("SimpleMail is in ""beta"" stage. [only receiving mail works]", b.Seen.Single())
            ' The pages with fields are typed into while the wizard runs; it paints a page as it shows, not on and on.
            Dim paints As Integer
            ' Counted only from here, while the typing steps run.
            AddHandler wizard.Paint, Sub() paints += 1
            Dim nextPage As Action = Sub() Tap(wizard, Spot(3))
            ' Each step runs on its own timer tick, so the wizard handles focus and WM_CHAR in its
            ' own message loop between keys.
            Act(Typing(wizard, "TextBox1", "127.0.0.1"), Typing(wizard, "TextBox2", "smtp.example.org"), {nextPage},
                Typing(wizard, "TextBox3", "u1"), Typing(wizard, "TextBox4", "pw1"), {nextPage},
                Typing(wizard, "TextBox5", "u2"), Typing(wizard, "TextBox6", "pw2"),
                {Sub() Field(Of CheckBox)(wizard, "ChkBox2").Checked = True, nextPage, nextPage})
            ' An upper bound of 20 fails a wizard that repaints continuously.
            Assert.InRange(paints, 1, 20)
        End Using
        ' Finishing the wizard closes its window.
        Assert.True(w.IsDisposed)
        Dim conf As String() = IO.File.ReadAllLines(Path.Combine(Home, "account0.conf"))
        ' Subset, so the wizard may write more keys than those checked.
        Assert.Subset(New HashSet(Of String)(conf), New HashSet(Of String)({"POPServer=127.0.0.1", "POPPort=110", "POPSSL=0",
            "POPUsername=u1", "POPPassword=pw1", "SMTPServer=smtp.example.org", "SMTPPort=465", "SMTPSSL=1",
            "SMTPUsername=u2", "SMTPPassword=pw2"}))
        Assert.All({"inbox0", "outbox0", "sent0", "trash0"}, Sub(d) Assert.True(Directory.Exists(Path.Combine(Home, d))))
        Using k2 As Kernel = CType(Start(), Kernel)
            ' A new start now finds the mail folder and lists the one account.
            Assert.Single(Parts(MailWindow(k2), "Accounts"))
        End Using
    End Sub

    <Fact>
    Public Sub AGmailAccountChecksOverImplicitTlsOnceItsCertificateIsAccepted()
        Using k As New Kernel(), b As New Boxes()
            Dim wizard As Control = k.Open("Application.SimpleMail").Plugin.Controls(0)
            ' The combo box is left at its default choice here, unlike the other wizard runs.
            Tap(wizard, Spot(3))
            Field(Of TextBox)(wizard, "TextBox1").Text = "u1"
            Field(Of TextBox)(wizard, "TextBox2").Text = "pw1"
            Tap(wizard, Spot(3))
            Tap(wizard, Spot(3))
        End Using
        ' A setting points the account at this machine.
        Dim conf As String = Path.Combine(Home, "account0.conf")
        ' Only the host and the port are rewritten; POPSSL stays as the wizard set it.
        IO.File.WriteAllText(conf, IO.File.ReadAllText(conf).Replace("pop.gmail.com", "127.0.0.1").Replace("POPPort=995", "POPPort=" & server.Tls))
        ' Yes answers the certificate box that names the server's certificate.
        Dim r As String() = Check(DialogResult.Yes)
        Assert.Contains("Server provided the following certificate:", r(1))
        Assert.Contains("Subject: CN=localhost", r(1))
        Assert.EndsWith("Done." & vbCrLf, r(0))
        ' Two messages, each stored as a .dat and a .body, make four files.
        Assert.Equal(4, Stored().Length)
    End Sub

    <Fact>
    Public Sub CheckMailStoresEachMessageNotStoredYetOnce()
        Account(0, server.Plain, "0")
        Dim r As String() = Check()
        Assert.Contains("Total Messages:2", r(0))
        ' Sorted by the second line, the subject, so dats(0) holds Message 1.
        Dim dats As String() = Directory.GetFiles(Path.Combine(Home, "inbox0"), "*.unread.dat").OrderBy(Function(f) IO.File.ReadAllLines(f)(1)).ToArray()
        Assert.Equal(2, dats.Length)
        For i As Integer = 1 To 2
            Dim dat As String() = IO.File.ReadAllLines(dats(i - 1))
            ' Only the first five lines are compared; the fifth holds the raw From header.
            Assert.Equal({"Ann <ann@example.org>", "Message " & i, "ann@example.org", "0", "From: Ann <ann@example.org>"}, dat.Take(5))
            ' The server sends "..A line with a dot" by dot-stuffing; Pops.Lines removes one
            ' leading dot, leaving ".A line".
            Assert.StartsWith("Body of message " & i & vbCrLf & ".A line with a dot", IO.File.ReadAllText(dats(i - 1).Replace(".unread.dat", ".body")))
        Next
        ' Neither an unread message nor one read since is fetched again.
        IO.File.Move(dats(0), dats(0).Replace(".unread", ".read"))
        r = Check()
        Assert.DoesNotContain("Recieving Message", r(0))
        Assert.EndsWith("Done." & vbCrLf, r(0))
        ' Still four files: the second check downloaded nothing.
        Assert.Equal(4, Stored().Length)
    End Sub

    <Fact>
    Public Sub TheSslStartModeFollowsPOPSSL()
        ' 1: TLS from the start (the plain port would not answer in TLS); 0: none; else: STLS where offered.
        For Each c As Object() In {New Object() {server.Tls, "1", True}, New Object() {server.Plain, "0", False}, New Object() {server.Plain, "2", True}}
            Account(0, CInt(c(0)), CStr(c(1)))
            Dim log As String = Check()(0)
            Assert.EndsWith("Done." & vbCrLf, log)
            Assert.Equal(CBool(c(2)), log.Contains("SSL:CN=localhost"))
        Next
    End Sub

    <Fact>
    Public Sub ARefusedCertificateOrConnectionIsNoInternet()
        ' With POPSSLVerify=1 the server's certificate fails its chain check; Pops.Secure closes
        ' and throws unless the handler sets Accept.
        Account(0, server.Tls, "1", "1")
        Dim r As String() = Check(DialogResult.No)
        Assert.Contains("There is a problem with this certificate: ", r(1))
        Assert.Contains("RemoteCertificateChainErrors", r(1))
        ' Whatever the certificate box showed, the last box is the no-Internet notice.
        Assert.EndsWith("|Device is not connected to Internet", r(1))
        ' Nothing answers on port 1, so Connect fails before any certificate is seen.
        Account(0, 1, "0")
        Assert.Equal("Checking Mail: 0|Device is not connected to Internet", Check()(1))
        ' Neither failure leaves any file in inbox0.
        Assert.Empty(Stored())
    End Sub

    <Fact>
    Public Sub TheInboxListsStoredMailAndADoubleTapShowsItsBodyAndMarksItRead()
        Account(0, server.Plain, "0")
        IO.File.WriteAllLines(Path.Combine(Home, "inbox0/U1.unread.dat"), {"Ann <ann@example.org>", "Stored message", "ann@example.org", "0", "From: Ann"})
        IO.File.WriteAllText(Path.Combine(Home, "inbox0/U1.body"), "The body of the stored message" & vbCrLf)
        Using k As Kernel = CType(Start(), Kernel)
            Dim g As Control = MailWindow(k)
            Dim box As PictureBox = Parts(g, "Inbox").Single().Controls.OfType(Of PictureBox)().Single()
            Dim row As New Rectangle(0, 0, 300, 20)
            ' The dark-pixel count of the bold row is the baseline for the read row below.
            Dim bold As Integer = Dark(box.Image, row)
            ' Low in the first row (rows are 20 high from 4): the tap picks that row.
            Tap(box, New Point(50, 20))
            ' M_MouseDown adds the balloon to the Inbox's parent, which is the mail window.
            Assert.Same(g, GUI.myBaloon.Parent)
            ' Raised directly, because M_DoubleClick handles the picture box's DoubleClick.
            Raise(box, "OnDoubleClick", EventArgs.Empty)
            Dim view As Control = k.Windows.Last().Plugin
            Assert.Equal("Plugin.Application.ViewMail", view.GetType().FullName)
            Dim shot As New Bitmap(view.Width, view.Height)
            view.DrawToBitmap(shot, New Rectangle(0, 0, view.Width, view.Height))
            ' The band from y = 48 to 78 must hold drawn body text.
            Assert.InRange(Dark(shot, New Rectangle(0, 48, 300, 30)), 20, 3000)
            ' The renamed file shows the message was marked read.
            Assert.True(IO.File.Exists(Path.Combine(Home, "inbox0/U1.read.dat")))
            ' Redrawn in Fnt1, the same title has fewer dark pixels than in bold, but still some.
            Assert.InRange(Dark(box.Image, row), 1, bold - 1)
        End Using
    End Sub

    <Fact>
    Public Sub TheInboxListsEveryStoredMessage()
        Account(0, server.Plain, "0")
        ' Twenty-two messages exceed the 21 rows Mail(20, 5) starts with; ReadInbox resizes to one
        ' row per file.
        For i As Integer = 1 To 22
            IO.File.WriteAllLines(Path.Combine(Home, "inbox0/U" & i & ".unread.dat"), {"Ann <ann@example.org>", "Message " & i})
        Next
        Using k As Kernel = CType(Start(), Kernel)
            Dim box As PictureBox = Parts(MailWindow(k), "Inbox").Single().Controls.OfType(Of PictureBox)().Single()
            ' Row 21, the last, starts at 4 + 21 × 20 = 424.
            Assert.InRange(Dark(box.Image, New Rectangle(0, 4 + 21 * 20, 300, 20)), 1, 3000)
        End Using
    End Sub

    <Fact>
    Public Sub WhatIsSavedToAnAccountIsReadBack()
        Account(0, server.Plain, "0")
        Dim core As Type = GetType(GUI).Assembly.GetType("CORE"), conf As String = Path.Combine(Home, "account0.conf")
        ' Late-bound through reflection, since CORE is a Friend module.
        Dim name As Func(Of Object) = Function() core.GetMethod("ReadFromINI").Invoke(Nothing, {conf, "Name"})
        Assert.Equal("Test0", name())
        ' The Name key already exists, so SaveToINI replaces that line; a new key would not be
        ' added.
        core.GetMethod("SaveToINI").Invoke(Nothing, {conf, "Name=Home"})
        ' SaveToINI empties IniCache, so this read sees "Home" and not the cached "Test0".
        Assert.Equal("Home", name())
    End Sub

    <Fact>
    Public Sub AnAddedAccountTakesANumberNotInUseAndKeepsWhatWasTyped()
        ' Account 0 was deleted; 2 and 10 are left.
        Account(2, server.Plain, "0")
        Account(10, server.Plain, "0")
        Using k As Kernel = CType(Start(), Kernel), b As New Boxes()
            Dim g As Control = MailWindow(k)
            ' GetAccountNumber returns a String; the ordering compares text, so "10" sorts before
            ' "2".
            Assert.Equal({"10", "2"}, Parts(g, "Accounts").Select(Function(a) CStr(CObj(a).GetAccountNumber())).OrderBy(Function(n) n))
            Tap(Bar(g), Spot(39))
            Dim wizard As Control = k.Windows.Last().Plugin
            Field(Of ComboBox)(wizard, "ComboBox1").SelectedIndex = 2
            Field(Of TextBox)(wizard, "TextBox1").Text = "127.0.0.1"
            Field(Of TextBox)(wizard, "TextBox2").Text = "smtp.example.org:587"
            For i As Integer = 1 To 5
                Tap(wizard, Spot(3))
            Next
            ' Numbers 2 and 10 are in use; the added account gets 3.
            Assert.Equal({"10", "2", "3"}, Parts(g, "Accounts").Select(Function(a) CStr(CObj(a).GetAccountNumber())).OrderBy(Function(n) n))
        End Using
        Assert.Contains("Name=Test2", IO.File.ReadAllLines(Path.Combine(Home, "account2.conf")))
        ' Port 25 is stored despite the ":587" typed into the server field.
        Assert.Subset(New HashSet(Of String)(IO.File.ReadAllLines(Path.Combine(Home, "account3.conf"))),
            New HashSet(Of String)({"Name=Inbox3", "POPServer=127.0.0.1", "POPPort=110", "SMTPPort=25"}))
    End Sub

    <Fact>
    Public Sub AddAccountRunsTheWizardWhoseAccountIsListedAndDeleteAccountRemovesOne()
        Account(0, server.Plain, "0")
        Using k As Kernel = CType(Start(), Kernel), b As New Boxes()
            Dim g As Control = MailWindow(k)
            Tap(Bar(g), Spot(39))
            Dim wizard As Control = k.Windows.Last().Plugin
            Assert.IsType(Of Plugin.Application.Wizard1)(wizard)
            Field(Of ComboBox)(wizard, "ComboBox1").SelectedIndex = 2
            For i As Integer = 1 To 5
                Tap(wizard, Spot(3))
            Next
            Assert.Single(k.Windows)
            Assert.True(IO.File.Exists(Path.Combine(Home, "account1.conf")))
            Assert.Equal(2, Parts(g, "Accounts").Count)
            ' The pointer over account 1 makes it the one the toolbar acts on.
            Raise(Parts(g, "Accounts").First(Function(a) CObj(a).GetAccountNumber() = "1"), "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, 5, 5, 0))
            Tap(Bar(g), Spot(40))
            ' Account 1's conf and its four folders are removed, and account 0's entries stay.
            Assert.Equal({"account0.conf", "inbox0", "outbox0", "sent0", "trash0"}, Directory.GetFileSystemEntries(Home).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f))
            Assert.Single(Parts(g, "Accounts"))
        End Using
    End Sub

    <Fact>
    Public Sub ThePaneSlidesNewMailSaysWhatItWouldDoAndClosesAndTheOutboxShowsItsHeading()
        Account(0, server.Plain, "0")
        Using k As Kernel = CType(Start(), Kernel), b As New Boxes()
            Dim g As Control = MailWindow(k)
            Tap(Bar(g), Spot(0))
            ' The first tap on xy0 slides the window left by the width of the account panel image;
            ' the second tap restores it.
            Assert.Equal(-GUI.img(3).Width, g.Left)
            Tap(Bar(g), Spot(0))
            Assert.Equal(0, g.Left)
            Tap(Bar(g), Spot(10))
            Dim compose As Control = k.Windows.Last().Plugin
            Assert.Equal("Plugin.Application.NewMail", compose.GetType().FullName)
            Tap(compose, Spot(18))
            ' NewMail's xy26 area disposes its parent, closing the compose window without a box.
            Tap(compose, Spot(26))
            Assert.Equal({"Send Now"}, b.Seen)
            Assert.Single(k.Windows)
            ' Row 3 of an account is its Outbox.
            Raise(Parts(g, "Accounts").Single(), "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, 5, 3 * Xy(7)(3), 0))
            Dim outbox As Control = Parts(g, "Outbox").Single()
            Dim shot As New Bitmap(outbox.Width, outbox.Height)
            outbox.DrawToBitmap(shot, New Rectangle(0, 0, outbox.Width, outbox.Height))
            ' Outbox_Paint draws "Outbox" followed by the account number at (0, 0), so its text
            ' falls inside this band.
            Assert.InRange(Dark(shot, New Rectangle(0, 0, 100, 20)), 10, 1000)
        End Using
    End Sub
End Class
