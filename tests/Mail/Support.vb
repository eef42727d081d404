' What the mail tests need of tests/Support.cs, in Visual Basic: the device tree (a copy of out/
' named by SIMPLEOS_TREE), its assemblies loaded from the tree's bin as the programs load them, a
' pump for the UI, a watcher that reads and answers message boxes; and a POP3 server of this machine.
Imports System.Net
Imports System.Net.Sockets

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

Public Module Tree
    Public ReadOnly Root As String = Environment.GetEnvironmentVariable("SIMPLEOS_TREE")

    Private hooked As Boolean

    Public Sub Init()
        If hooked Then Return
        hooked = True
        AddHandler AppDomain.CurrentDomain.AssemblyResolve,
            Function(s, e)
                Dim name As String = New AssemblyName(e.Name).Name
                For Each f As String In {"bin/" & name & ".dll", "bin/" & name & ".exe", "bin/" & name & ".sos", name & ".exe"}
                    If IO.File.Exists(Path.Combine(Root, f)) Then Return Assembly.LoadFrom(Path.Combine(Root, f))
                Next
                Return Nothing
            End Function
    End Sub

    ''' <summary>A path in the tree, given as the device writes it (backslashes).</summary>
    Public Function File(ByVal rel As String) As String
        Return Path.Combine(Root, rel.Replace("\"c, "/"c))
    End Function
End Module

''' <summary>A test that runs in the tree: its constructor hooks the tree's assemblies up first.</summary>
Public MustInherit Class TreeTest
    Protected Sub New()
        Tree.Init()
    End Sub
End Class

Public Module Ui
    ''' <summary>Pumps this thread's messages until the condition holds or the time is up.</summary>
    Public Function Until(ByVal condition As Func(Of Boolean), Optional ByVal ms As Integer = 5000) As Boolean
        Dim [end] As DateTime = DateTime.Now.AddMilliseconds(ms)
        Do While DateTime.Now < [end]
            Application.DoEvents()
            If condition() Then Return True
            Thread.Sleep(20)
        Loop
        Return condition()
    End Function

    Public Sub Pump(Optional ByVal ms As Integer = 200)
        Until(Function() False, ms)
    End Sub

    ''' <summary>Raises a protected On... event method of a control, as WinForms does for the user.</summary>
    Public Sub Raise(ByVal c As Control, ByVal method As String, ByVal e As EventArgs)
        GetType(Control).GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, New Object() {e})
    End Sub

    Public Sub Tap(ByVal c As Control, ByVal p As Point)
        Raise(c, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, p.X, p.Y, 0))
        Raise(c, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, p.X, p.Y, 0))
    End Sub
End Module

''' <summary>While it lives, reads each message box that opens on this thread into Seen and answers it.</summary>
Public Class Boxes
    Implements IDisposable
    Public Seen As New List(Of String)
    Public Answer As DialogResult = DialogResult.OK
    Private timer As New System.Windows.Forms.Timer()
    Private Shared boxType As Type = GetType(MessageBox).GetNestedType("MessageBoxForm", BindingFlags.NonPublic)

    Public Sub New()
        timer.Interval = 100
        AddHandler timer.Tick,
            Sub()
                For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                    If f.GetType() Is boxType AndAlso f.Visible Then
                        Seen.Add(CStr(boxType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)))
                        f.DialogResult = Answer
                    End If
                Next
            End Sub
        timer.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        timer.Dispose()
    End Sub
End Class

''' <summary>
''' Debian's dovecot as a POP3 server on 127.0.0.1, one plain port and one implicit-TLS port (a
''' self-signed certificate), user u1 (password pw1) holding two messages; stopped on Dispose.
''' </summary>
Public Class Pop3Server
    Implements IDisposable
    Public Plain As Integer = FreePort(), Tls As Integer = FreePort()
    Public Dir As String = Path.Combine(Path.GetTempPath(), "pop3-" & Guid.NewGuid().ToString("N"))
    Private master As Process

    Public Sub New()
        For Each d As String In {"new", "cur", "tmp"}
            Directory.CreateDirectory(Path.Combine(Dir, "mail/u1/" & d))
        Next
        For i As Integer = 1 To 2
            IO.File.WriteAllText(Path.Combine(Dir, "mail/u1/new/" & i), "From: Ann <ann@example.org>" & vbCrLf & "Subject: Message " & i & vbCrLf &
                "Reply-To: ann@example.org" & vbCrLf & vbCrLf & "Body of message " & i & vbCrLf & ".A line with a dot" & vbCrLf)
        Next
        IO.File.WriteAllText(Path.Combine(Dir, "users"), "u1:{PLAIN}pw1" & vbLf)
        Run("openssl", "req -x509 -newkey rsa:2048 -nodes -days 1 -subj /CN=localhost -keyout " & Dir & "/key.pem -out " & Dir & "/cert.pem")
        ' dovecot gives no mail to uid 0: as root the mail belongs to nobody; else all runs as this user.
        Dim root As Boolean = Run("id", "-u") = "0"
        Dim uid As String = If(root, "65534", Run("id", "-u")), gid As String = If(root, "65534", Run("id", "-g"))
        If root Then Run("chown", "-R 65534:65534 " & Dir & "/mail")
        Dim conf As String = "base_dir = " & Dir & "/run" & vbLf & "state_dir = " & Dir & "/state" & vbLf & "log_path = " & Dir & "/log" & vbLf &
            "protocols = pop3" & vbLf & "listen = 127.0.0.1" & vbLf & "disable_plaintext_auth = no" & vbLf &
            "ssl = yes" & vbLf & "ssl_cert = <" & Dir & "/cert.pem" & vbLf & "ssl_key = <" & Dir & "/key.pem" & vbLf &
            "passdb {" & vbLf & "  driver = passwd-file" & vbLf & "  args = scheme=PLAIN " & Dir & "/users" & vbLf & "}" & vbLf &
            "userdb {" & vbLf & "  driver = static" & vbLf & "  args = uid=" & uid & " gid=" & gid & " home=" & Dir & "/mail/%u" & vbLf & "}" & vbLf &
            "mail_location = maildir:" & Dir & "/mail/%u" & vbLf &
            "service pop3-login {" & vbLf & "  inet_listener pop3 {" & vbLf & "    port = " & Plain & vbLf & "  }" & vbLf &
            "  inet_listener pop3s {" & vbLf & "    port = " & Tls & vbLf & "    ssl = yes" & vbLf & "  }" & vbLf & "}" & vbLf
        If Not root Then
            conf &= "default_login_user = " & Environment.UserName & vbLf & "default_internal_user = " & Environment.UserName & vbLf &
                "default_internal_group = " & Run("id", "-gn") & vbLf & "service pop3-login {" & vbLf & "  chroot =" & vbLf & "}" & vbLf &
                "service anvil {" & vbLf & "  chroot =" & vbLf & "}" & vbLf
        End If
        IO.File.WriteAllText(Path.Combine(Dir, "dovecot.conf"), conf)
        master = Start("/usr/sbin/dovecot", "-F -c " & Dir & "/dovecot.conf")
        Until(Function()
                  Try
                      Using c As New TcpClient("127.0.0.1", Plain)
                          Return True
                      End Using
                  Catch
                      Return master.HasExited
                  End Try
              End Function, 10000)
        If master.HasExited Then Throw New InvalidOperationException("dovecot: " & master.StandardError.ReadToEnd())
    End Sub

    Private Shared Function FreePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        FreePort = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
    End Function

    ' A helper program, without the device stand-in the tests run under.
    Private Shared Function Start(ByVal program As String, ByVal args As String) As Process
        Dim psi As New ProcessStartInfo(program, args)
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        psi.EnvironmentVariables.Remove("LD_PRELOAD")
        Return Process.Start(psi)
    End Function

    Private Shared Function Run(ByVal program As String, ByVal args As String) As String
        Using p As Process = Start(program, args)
            Dim out As String = p.StandardOutput.ReadToEnd()
            p.StandardError.ReadToEnd()
            p.WaitForExit()
            Return out.Trim()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Run("kill", master.Id.ToString())
        master.WaitForExit(10000)
        Directory.Delete(Dir, True)
    End Sub
End Class
