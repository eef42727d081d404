' Stands in for the POP3 client of the outside mail library (nsoftware.IPWorksSSLCF.Pops.dll):
' only the members SimpleMail's GUI.vb uses, a plain POP3 client (RFC 1939, STLS of RFC 2595)
' on TcpClient and SslStream. The runtime licence string is taken as given.
Imports System.IO
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Text

Namespace nsoftware.IPWorksSSL

Public Enum PopsSSLStartModes
  sslAutomatic
  sslImplicit
  sslNone
End Enum

Public Enum PopsAuthMechanisms
  amUserPassword
End Enum

Public Class PopsSSLServerAuthenticationEventArgs
  Inherits EventArgs
  Public Accept As Boolean
  Public CertIssuer As String
  Public CertSubject As String
  Public Status As String
End Class

Public Class Pops
  Public MailServer As String
  Public MailPort As Integer = 110
  Public User As String
  Public Password As String
  ' Seconds a connection or a reply may take.
  Public Timeout As Integer = 60
  ' More than 0: Retrieve takes the headers and only this many lines of the body.
  Public MaxLines As Integer
  Public AuthMechanism As PopsAuthMechanisms
  ' sslAutomatic: implicit TLS on port 995, elsewhere STLS when the server offers it.
  Public SSLStartMode As PopsSSLStartModes
  Public MessageNumber As Integer
  Public MessageUID As String, MessageFrom As String, MessageSubject As String, MessageReplyTo As String
  Public MessageHeaders As String, MessageText As String
  Private count As Integer
  Private client As TcpClient
  Private stream As Stream
  Private reader As StreamReader
  Private issuer As String, subject As String, errors As SslPolicyErrors

  ' Raised on the caller's thread once the TLS handshake is done; a server stays refused unless Accept.
  Public Event OnSSLServerAuthentication(ByVal sender As Object, ByVal e As PopsSSLServerAuthenticationEventArgs)

  Public Sub New(ByVal runtimeLicense As String)
  End Sub

  Public ReadOnly Property MessageCount As Integer
    Get
      Return count
    End Get
  End Property

  Public Sub Connect()
    client = New TcpClient()
    client.ReceiveTimeout = Timeout * 1000
    client.SendTimeout = Timeout * 1000
    client.Connect(MailServer, MailPort)
    Use(client.GetStream())
    If SSLStartMode = PopsSSLStartModes.sslImplicit OrElse (SSLStartMode = PopsSSLStartModes.sslAutomatic AndAlso MailPort = 995) Then Secure()
    Cmd(Nothing)
    If SSLStartMode = PopsSSLStartModes.sslAutomatic AndAlso Not TypeOf stream Is SslStream Then
      Cmd("CAPA")
      If Lines().Contains("STLS") Then
        Cmd("STLS")
        Secure()
      End If
    End If
    Cmd("USER " & User)
    Cmd("PASS " & Password)
    count = CInt(Cmd("STAT").Split(" "c)(1))
  End Sub

  Public Sub RetrieveHeaders()
    Fetch("TOP " & MessageNumber & " 0")
  End Sub

  Public Sub Retrieve()
    If MaxLines > 0 Then Fetch("TOP " & MessageNumber & " " & MaxLines) Else Fetch("RETR " & MessageNumber)
  End Sub

  Public Sub Disconnect()
    Try
      Cmd("QUIT")
    Finally
      client.Close()
    End Try
  End Sub

  Private Sub Use(ByVal s As Stream)
    stream = s
    reader = New StreamReader(s, Encoding.UTF8)
  End Sub

  Private Sub Secure()
    Dim ssl As New SslStream(stream, False, AddressOf Check)
    ssl.AuthenticateAsClient(MailServer)
    Dim e As New PopsSSLServerAuthenticationEventArgs()
    e.Accept = errors = SslPolicyErrors.None
    e.CertIssuer = issuer
    e.CertSubject = subject
    e.Status = errors.ToString()
    RaiseEvent OnSSLServerAuthentication(Me, e)
    If Not e.Accept Then
      client.Close()
      Throw New AuthenticationException("Server certificate refused: " & e.Status)
    End If
    Use(ssl)
  End Sub

  ' Keeps what the handshake found; OnSSLServerAuthentication decides after it.
  Private Function Check(ByVal sender As Object, ByVal c As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal e As SslPolicyErrors) As Boolean
    issuer = c.Issuer
    subject = c.Subject
    errors = e
    Return True
  End Function

  ' Sends a command (Nothing: none) and returns the server's "+OK" line; "-ERR" throws.
  Private Function Cmd(ByVal command As String) As String
    If command IsNot Nothing Then
      Dim b As Byte() = Encoding.UTF8.GetBytes(command & vbCrLf)
      stream.Write(b, 0, b.Length)
    End If
    Dim r As String = reader.ReadLine()
    If r Is Nothing OrElse Not r.StartsWith("+OK") Then Throw New IOException("POP3 " & Split(command & " ")(0) & ": " & r)
    Return r
  End Function

  ' The lines of a multi-line reply up to the lone ".", dot-stuffing undone.
  Private Function Lines() As List(Of String)
    Dim all As New List(Of String)
    Dim l As String = reader.ReadLine()
    Do While l <> "."
      If l Is Nothing Then Throw New IOException("POP3: connection closed")
      If l.StartsWith(".") Then l = l.Substring(1)
      all.Add(l)
      l = reader.ReadLine()
    Loop
    Return all
  End Function

  Private Sub Fetch(ByVal command As String)
    MessageUID = Cmd("UIDL " & MessageNumber).Split(" "c)(2)
    Cmd(command)
    Dim all As List(Of String) = Lines()
    Dim n As Integer = all.IndexOf("")
    If n < 0 Then n = all.Count
    MessageHeaders = String.Join(vbCrLf, all.GetRange(0, n).ToArray())
    MessageText = String.Join(vbCrLf, all.GetRange(Math.Min(n + 1, all.Count), all.Count - Math.Min(n + 1, all.Count)).ToArray())
    MessageFrom = Header("From")
    MessageSubject = Header("Subject")
    MessageReplyTo = Header("Reply-To")
  End Sub

  ' A header's value; a folded one keeps its line breaks.
  Private Function Header(ByVal name As String) As String
    Dim value As String = Nothing
    For Each l As String In MessageHeaders.Split(New String() {vbCrLf}, StringSplitOptions.None)
      If value IsNot Nothing Then
        If l.StartsWith(" ") OrElse l.StartsWith(vbTab) Then value &= vbCrLf & l Else Exit For
      ElseIf l.StartsWith(name & ":", StringComparison.OrdinalIgnoreCase) Then
        value = l.Substring(name.Length + 1).Trim()
      End If
    Next
    Return If(value, "")
  End Function
End Class

End Namespace
