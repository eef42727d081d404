Imports System.IO
Imports System.Drawing
Imports System.Windows.Forms
Imports nsoftware

Public Class GUI
  Inherits Control
  ''' <summary>
  ''' Six shared bitmaps are loaded by the constructor: img(1) is the header strip shown in H,
  ''' img(3)'s width is the horizontal offset used for the panels and for sliding, and img(2) is
  ''' drawn while the control is slid.
  ''' </summary>
  Public Shared img(5) As Image

  Private WithEvents H As PictureBox

  ''' <summary>
  ''' A single POP component is reused for every check, and POP3Check overwrites its server, port,
  ''' user, password and SSL mode from the account file each time.
  ''' </summary>
  Private WithEvents POPControl As IPWorksSSL.Pops = New IPWorksSSL.Pops("YOUR_RUNTIME_LICENSE")
  Private WithEvents SMTPControl As IPWorksSSL.Smtps = New IPWorksSSL.Smtps("YOUR_RUNTIME_LICENSE")
  ''' <summary>
  ''' This is the account number that the mail check, the certificate handler and the delete action
  ''' read; it is shared by all instances.
  ''' </summary>
  Public Shared index As Integer

  ''' <summary>
  ''' Only element 0 of myMail and mySend is ever placed on screen, while myAcc holds one panel per
  ''' account file.
  ''' </summary>
  Private myMail() As Inbox
  Private mySend() As Outbox
  Private Shared myAcc() As Accounts
  ''' <summary>
  ''' These are full paths from ReadAccounts, and their length is used as the account count.
  ''' </summary>
  Private Shared accountFiles() As String
  Public Shared myBaloon As Global.Controls.Baloon1
  ''' <summary>
  ''' The constructor sets this so that the shared RefreshAccounts can reach the live instance.
  ''' </summary>
  Private Shared myGUI As GUI

  ''' <summary>
  ''' Order matters: the images must load before H is sized from img(1) and img(3), and ReadAccounts
  ''' runs last because it positions panels from img and H.Width. Resume Next leaves a slot Nothing
  ''' if an image file is missing.
  ''' </summary>
  Public Sub New()

    MyBase.New()
    On Error Resume Next
    img(0) = New Bitmap(ImgPath & "1010.png")
    img(1) = New Bitmap(ImgPath & "1011.png")
    img(2) = New Bitmap(ImgPath & "1012.png")
    img(3) = New Bitmap(ImgPath & "1013.png")
    img(4) = New Bitmap(ImgPath & "1014.png")
    img(5) = New Bitmap(ImgPath & "1015.png")
    Height = Screen.PrimaryScreen.Bounds.Height
    H = New PictureBox
    H.Image = GUI.img(1)
    ' For example, if img(1) is 400 wide and img(3) is 60 wide, H is 460 wide.
    H.Size = New Size(img(1).Width + img(3).Width, img(1).Height)
    Controls.Add(H)
    myGUI = Me
    ReadAccounts()
  End Sub

  ''' <summary>
  ''' Reads the settings from account&lt;x&gt;.conf, connects, and downloads only the messages whose
  ''' UID has no stored header file, writing a header file and a body file for each.
  ''' </summary>
  Private Sub POP3Check(ByVal x As Integer)
    MsgBox("Checking Mail: " & x)
    Plugin.Application.Status.Log.Text &= "Checking Mail: " & x & vbCrLf
    Plugin.Application.Status.Log.Text &= "Account: " & ReadFromINI(HomeDir & "mail\account" & x & ".conf", "Name") & vbCrLf
    POPControl.MailServer = ReadFromINI(HomeDir & "mail\account" & x & ".conf", "POPServer")
    POPControl.MailPort = CInt(ReadFromINI(HomeDir & "mail\account" & x & ".conf", "POPPort"))
    POPControl.User = ReadFromINI(HomeDir & "mail\account" & x & ".conf", "POPUsername")
    POPControl.Password = ReadFromINI(HomeDir & "mail\account" & x & ".conf", "POPPassword")
    POPControl.Timeout = 60
    Plugin.Application.Status.Log.Text &= "Server: " & POPControl.MailServer & ":" & POPControl.MailPort & vbCrLf
    Plugin.Application.Status.Log.Text &= "User: " & POPControl.User & vbCrLf
    _z = ReadFromINI(HomeDir & "mail\account" & x & ".conf", "POPMaxHeader")
    If _z Then POPControl.MaxLines = _z
    POPControl.AuthMechanism = IPWorksSSL.PopsAuthMechanisms.amUserPassword
    ' A value of 1 selects implicit TLS, 0 selects none, and any other value selects automatic.
    _z = ReadFromINI(HomeDir & "mail\account" & x & ".conf", "POPSSL")
    If _z = 1 Then
      POPControl.SSLStartMode = IPWorksSSL.PopsSSLStartModes.sslImplicit
    ElseIf _z = 0 Then
      POPControl.SSLStartMode = IPWorksSSL.PopsSSLStartModes.sslNone
    Else
      POPControl.SSLStartMode = IPWorksSSL.PopsSSLStartModes.sslAutomatic
    End If
    ' If the connection fails, the method shows one message and returns before anything is
    ' downloaded.
    Try
      POPControl.Connect()
    Catch
      MsgBox("Device is not connected to Internet")
      Exit Sub
    End Try

    Plugin.Application.Status.Log.Text &= "Total Messages:" & POPControl.MessageCount & "...wait" & vbCrLf
    Dim LastSubject As Object
    Try
      ' Headers are fetched first so that MessageUID is known before deciding whether to download
      ' the whole message.
      For ReceivedMessage As Object = 1 To POPControl.MessageCount
        POPControl.MessageNumber = ReceivedMessage
        POPControl.RetrieveHeaders()
        ' The UID-based name must resolve inside the inbox folder. A message is skipped if either
        ' .unread.dat or .read.dat exists, so mail already marked read is not fetched again.
        If IsInFolder(HomeDir & "mail\inbox" & x & "\", POPControl.MessageUID & ".body") AndAlso Not (File.Exists(HomeDir & "mail\inbox" & x & "\" & POPControl.MessageUID & ".unread.dat") Or File.Exists(HomeDir & "mail\inbox" & x & "\" & POPControl.MessageUID & ".read.dat")) Then
          Plugin.Application.Status.Log.Text &= "Recieving Message: " & ReceivedMessage & vbCrLf
          POPControl.Retrieve()
          Dim HeaderWriter As StreamWriter = File.CreateText(HomeDir & "mail\inbox" & x & "\" & POPControl.MessageUID & ".unread.dat")
          Dim BodyWriter As StreamWriter = File.CreateText(HomeDir & "mail\inbox" & x & "\" & POPControl.MessageUID & ".body")
          HeaderWriter.WriteLine(POPControl.MessageFrom)
          HeaderWriter.WriteLine(POPControl.MessageSubject.Replace(vbCrLf, ""))
          HeaderWriter.WriteLine(POPControl.MessageReplyTo.Replace(vbCrLf, ""))
          HeaderWriter.WriteLine("0")
          HeaderWriter.WriteLine(POPControl.MessageHeaders)
          HeaderWriter.Close()
          BodyWriter.WriteLine(POPControl.MessageText)
          BodyWriter.Close()
          LastSubject = POPControl.MessageSubject
        End If
      Next ReceivedMessage
    Finally
      ' This runs even when a retrieve or a write throws, and the exception still reaches the
      ' caller.
      POPControl.Disconnect()
    End Try
    Plugin.Application.Status.Log.Text &= "Done." & vbCrLf
  End Sub

  ''' <summary>
  ''' Compares the folder of the combined path against the folder itself, so the folder must end
  ''' with a separator. For example, with "C:\h\mail\inbox1\", the name "a.body" gives
  ''' "C:\h\mail\inbox1" on both sides and returns True, while "..\a.body" gives "C:\h\mail" and
  ''' returns False. Invalid paths also return False.
  ''' </summary>
  Private Shared Function IsInFolder(ByVal folder As String, ByVal fileName As String) As Boolean
    Try
      Dim root As String = Path.GetDirectoryName(Path.GetFullPath(folder))
      Dim full As String = Path.GetFullPath(Path.Combine(folder, fileName))
      Return String.Equals(Path.GetDirectoryName(full), root, StringComparison.OrdinalIgnoreCase)
    Catch
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Reads POPSSLVerify through GUI.index rather than through POP3Check's argument. When it is "1"
  ''' and the component rejected the certificate, only a Yes answer accepts it, while No and Cancel
  ''' both reject; any other setting accepts every certificate.
  ''' </summary>
  Private Sub POPControl_OnSSLServerAuthentication(ByVal sender As Object, ByVal e As IPWorksSSL.PopsSSLServerAuthenticationEventArgs) Handles POPControl.OnSSLServerAuthentication
    If ReadFromINI(HomeDir & "mail\account" & index & ".conf", "POPSSLVerify") = "1" Then
      If Not e.Accept Then e.Accept = MsgBox("Server provided the following certificate:" & vbCrLf & vbCrLf & "    Issuer: " & e.CertIssuer & vbCrLf & "    Subject: " & e.CertSubject & vbCrLf & vbCrLf & "There is a problem with this certificate: " & e.Status & vbCrLf & vbCrLf & "Would you like to continue or cancel the connection?", MsgBoxStyle.YesNoCancel, "Server Certificate Verification Failure") = MsgBoxResult.Yes
    Else
      e.Accept = True
    End If
    Plugin.Application.Status.Log.Text &= "Accepting Certificate...wait" & vbCrLf
    Plugin.Application.Status.Log.Text &= "SSL:" & e.CertIssuer & vbCrLf
  End Sub


  Public Shared Sub RefreshAccounts()
    On Error Resume Next
    myGUI.ReadAccounts()
  End Sub

  ''' <summary>
  ''' Stacks the account panels: panel i sits at (height of panel i-1) × i + xx(7). For example,
  ''' with a height of 50 and xx(7) of 30, panel 2 lands at y=130. Panel 0 is not moved.
  ''' </summary>
  Public Shared Sub ACCL()
    On Error Resume Next
    Dim i As Object
    For i = 1 To myAcc.Length - 1
      _z = myAcc(i - 1).Height * i + xx(7)
      myAcc(i).Location = New Point(0, _z)
    Next i
  End Sub

  ''' <summary>
  ''' Disposes the current panels, then rebuilds one Accounts panel per account*.conf file.
  ''' </summary>
  Public Sub ReadAccounts()
    On Error Resume Next
    Dim i As Object
    accountFiles = Directory.GetFileSystemEntries(HomeDir & "mail\", "account*.conf")
    myMail(0).Dispose()
    mySend(0).Dispose()
    For i = 0 To accountFiles.Length - 1
      myAcc(i).Dispose()
    Next
    For i = 0 To accountFiles.Length - 1
      ReDim Preserve myMail(i)
      myMail(0) = New Inbox
      myMail(0).Location = New Point(img(3).Width, img(1).Height)
      myMail(0).Size = New Size(H.Width, Screen.PrimaryScreen.Bounds.Height)
    Next i

    For i = 0 To accountFiles.Length - 1
      ReDim Preserve mySend(i)
      mySend(0) = New Outbox
      mySend(0).Location = New Point(img(3).Width, img(1).Height)
      mySend(0).Size = New Size(H.Width, Screen.PrimaryScreen.Bounds.Height)
    Next i

    For i = 0 To accountFiles.Length - 1
      ReDim Preserve myAcc(i)
      ' The account number is the file name after its seven-letter prefix, so "account12.conf"
      ' gives 12.
      myAcc(i) = New Accounts(CInt(Path.GetFileNameWithoutExtension(accountFiles(i)).Substring(7)))
      _z = myAcc(i).Height * i + xx(7)

      myAcc(i).Location = New Point(0, _z)
      Me.Controls.Add(myAcc(i))
      AddHandler myAcc(i).MouseMove, AddressOf Acc_Move
    Next i
    ' Only the inbox is attached here, and Acc_Move swaps panels afterwards.
    Me.Controls.Add(myMail(0))
  End Sub

  Private Sub Acc_Move(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    On Error Resume Next
    ' CInt rounds half to even. For example, with yy(7) of 30, Y=75 gives 2.5, which rounds to 2
    ' (inbox), and Y=105 gives 3.5, which rounds to 4 (neither panel).
    Dim row As Integer = CInt(e.Y / yy(7))
    ' Both panels are disposed on every move, so rows other than 2 and 3 leave neither shown.
    myMail(0).Dispose()
    mySend(0).Dispose()
    Select Case row
      Case 0
      Case 1
      Case 2
        myMail(0) = New Inbox
        myMail(0).Location = New Point(img(3).Width, img(1).Height)
        myMail(0).Size = New Size(Screen.PrimaryScreen.Bounds.Width, Screen.PrimaryScreen.Bounds.Height)
        Me.Controls.Add(myMail(0))
      Case 3
        mySend(0) = New Outbox
        mySend(0).Location = New Point(img(3).Width, img(1).Height)
        mySend(0).Size = New Size(Screen.PrimaryScreen.Bounds.Width, Screen.PrimaryScreen.Bounds.Height)
        Me.Controls.Add(mySend(0))
      Case Else

    End Select
  End Sub

  ''' <summary>
  ''' XYTopology tests hit zones by number, and the first match wins. Zones 8, 10, 39, 40 and 0 act,
  ''' while 9 and 11–14 swallow the click. The balloon is dismissed first.
  ''' </summary>
  Private Sub H_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles H.MouseDown
    On Error Resume Next
    Dim i As Object
    myBaloon.Dispose()
    If XYTopology(e.X, e.Y, 8) Then
      SendCallBack("x,Application.Status")
      POP3Check(GUI.index)
      Exit Sub
    End If
    If XYTopology(e.X, e.Y, 9) Then
      Exit Sub
    End If

    If XYTopology(e.X, e.Y, 10) Then
      SendCallBack("x,Application.NewMail")
      Exit Sub
    End If

    If XYTopology(e.X, e.Y, 11) Then
      Exit Sub
    End If

    If XYTopology(e.X, e.Y, 12) Then
      Exit Sub
    End If

    If XYTopology(e.X, e.Y, 13) Then
      Exit Sub
    End If

    If XYTopology(e.X, e.Y, 14) Then
      Exit Sub
    End If
    If XYTopology(e.X, e.Y, 39) Then
      API.ACC = accountFiles.Length
      ' After a deletion the count can name an account in use: the next free number is taken.
      Do While File.Exists(HomeDir & "mail\account" & API.ACC & ".conf")
        API.ACC = CInt(API.ACC) + 1
      Loop
      API.parent = False
      SendCallBack("x,Application.Wizard1")
      Exit Sub
    End If
    If XYTopology(e.X, e.Y, 40) Then
      ' Removes the panel for GUI.index, then the config file and its four mail folders. Under
      ' Resume Next, a failure deleting one folder moves on to the next.
      For i = 0 To accountFiles.Length - 1
        If myAcc(i).GetAccountNumber = GUI.index Then
          myAcc(i).Dispose()
        End If
      Next
      File.Delete(HomeDir & "mail\account" & GUI.index & ".conf")
      DeleteDIR(HomeDir & "mail\inbox" & GUI.index & "\")
      DeleteDIR(HomeDir & "mail\outbox" & GUI.index & "\")
      DeleteDIR(HomeDir & "mail\trash" & GUI.index & "\")
      DeleteDIR(HomeDir & "mail\sent" & GUI.index & "\")
      Exit Sub
    End If

    If XYTopology(e.X, e.Y, 0) Then
      ' Toggles between x=0 and x=-img(3).Width, hiding the left strip. H_Paint draws img(2) while
      ' slid.
      If Location.X = 0 Then
        Location = New Point(-img(3).Width, 0)
      Else
        Location = New Point(0, 0)
      End If
    End If
  End Sub

  ''' <summary>
  ''' The command, in the form "x,Application.&lt;name&gt;", travels through the parent's Text,
  ''' after which focus moves to the grandparent.
  ''' </summary>
  Private Sub SendCallBack(ByRef s As String)
    MyBase.Parent.Text = s
    MyBase.Parent.Parent.Focus()
  End Sub

  ''' <summary>
  ''' Paths are built by concatenation, so p must end with a separator. Directory.Delete is not
  ''' recursive, so any subfolder makes it throw.
  ''' </summary>
  Private Sub DeleteDIR(ByRef p As String)
    Dim di As New DirectoryInfo(p)
    For Each fi As FileInfo In di.GetFiles
      File.Delete(p & fi.Name)
    Next
    Directory.Delete(p)
  End Sub

  Private Sub H_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles H.Paint
    If Location.X < 0 Then e.Graphics.DrawImage(img(2), img(3).Width, 0)
    ' Width is recomputed on each paint as the grandparent's width plus img(3).Width, so the right
    ' edge still reaches the grandparent's edge when slid left.
    Width = MyBase.Parent.Parent.Width + img(3).Width

  End Sub
End Class
