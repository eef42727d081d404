using System;

namespace nsoftware.IPWorksSSL {
    /// <summary>
    /// <para> The authentication mechanisms.</para>
    /// </summary>
	#region SmtpsAuthMechanisms Enum
	public enum SmtpsAuthMechanisms {
					/// <summary>
					/// Each value's comment sits below it; the numbers are fixed, so reordering or
					/// inserting members changes stored or passed values.
					/// </summary>
					amUserPassword = 0,
		// User/password authentication
		amCRAMMD5 = 1,
		// CRAM-MD5
	}
	#endregion
    /// <summary>
    /// <para> The types of firewall that may be used.</para>
    /// </summary>
	#region SmtpsFirewallTypes Enum
	public enum SmtpsFirewallTypes {
				/// <summary>
				/// Values start at zero, so a default-initialized field means no firewall is used.
				/// </summary>
				fwNone = 0,
		// No firewall.
		fwTunnel = 1,
		// Tunnel firewall.
		fwSOCKS4 = 2,
		// SOCKS 4 firewall.
		fwSOCKS5 = 3,
		// SOCKS 5 firewall.
	}
	#endregion
    /// <summary>
    /// <para>The values of the Importance field in the message header.</para>
    /// </summary>
	#region SmtpsImportances Enum
	public enum SmtpsImportances {
					/// <summary>
					/// Zero means unspecified, the default for an unset field; the remaining values
					/// do not run in severity order.
					/// </summary>
					miUnspecified = 0,
		// Unspecified.
		miHigh = 1,
		// High.
		miNormal = 2,
		// Normal.
		miLow = 3,
		// Low.
	}
	#endregion
    /// <summary>
    /// <para> The values of the Priority field in the message header.</para>
    /// </summary>
	#region SmtpsPriorities Enum
	public enum SmtpsPriorities {
					/// <summary>
					/// Zero is the default and means unspecified; urgent and non-urgent are not
					/// ordered by number.
					/// </summary>
					epUnspecified = 0,
		// Unspecified.
		epNormal = 1,
		// Normal.
		epUrgent = 2,
		// Urgent.
		epNonUrgent = 3,
		// Non-urgent
	}
	#endregion
    /// <summary>
    /// <para> Describes the SSLCertStore format. Used by the SSLCertStoreType property.</para>
    /// <para> This enum also provides information on how to interpret the SSLCertStore property.</para>
    /// </summary>
	#region SmtpsSSLCertStoreTypes Enum
	public enum SmtpsSSLCertStoreTypes {
					/// <summary>
					/// The chosen value decides whether the certificate store setting is read as a
					/// name, a file, a blob or a key.
					/// </summary>
					sstUser = 0,
		// Open User store by name. Certificate store type can be a string value, same as the one used in Microsoft's CAPICOM component.
		sstMachine = 1,
		// Open Machine store by name. Certificate store type can be a string value, same as the one used in Microsoft's CAPICOM component.
		sstPFXFile = 2,
		// Open as PFX certificate file.
		sstPFXBlob = 3,
		// Open as PFX certificate blob.
		sstPEMKey = 4,
		// Open as PEM encoded key.
    }
	#endregion
    /// <summary>
    /// <para> Describes the values used by the SSLStartMode property. </para>
    /// </summary>
	#region SmtpsSSLStartModes Enum
	public enum SmtpsSSLStartModes {
					/// <summary>
					/// Automatic is zero, so it is the default when nothing is set; none is the
					/// last value.
					/// </summary>
					sslAutomatic = 0,
		// Automatic mode
		sslImplicit = 1,
		// Implicit SSL
		sslExplicit = 2,
		// Explicit SSL
		sslNone = 3,
		// Use no SSL connection
	}
	#endregion
    /// <summary>
    /// <para>The values of the Sensitivity field in the message header.</para>
    /// </summary>
	#region SmtpsSensitivities Enum
	public enum SmtpsSensitivities {
					/// <summary>
					/// Zero means unspecified, the default for an unset field.
					/// </summary>
					esUnspecified = 0,
		// Unspecified.
		esPersonal = 1,
		// Personal.
		esPrivate = 2,
		// Private.
		esCompanyConfidential = 3,
		// Company confidential.
	}
	#endregion
}
