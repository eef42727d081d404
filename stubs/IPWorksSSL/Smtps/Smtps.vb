' Stands in for the SMTP client of the outside mail library (nsoftware.IPWorksSSLCF.Smtps.dll):
' SimpleMail only constructs it (sending is not in its code). The runtime licence string is taken
' as given.
Namespace nsoftware.IPWorksSSL

Public Class Smtps
  Public Sub New(ByVal runtimeLicense As String)
  End Sub
End Class

End Namespace
