/*
 * Opens a TCP connection directly or through an HTTP tunnel or SOCKS4, SOCKS4a or SOCKS5 proxy,
 * optionally adds SSL on top, and reports each stage to a parent object. Callers set connection
 * and firewall properties, which most setters accept only while idle or disconnecting. The
 * connect/disconnect setter e then calls dv, which aims iSocket at the firewall or the remote host
 * and, when waiting, loops on dl until iState changes. Socket callbacks come back through r for
 * the connect result, ee for received data, o for close and socketReady for SSL. r and ee run the
 * proxy handshake, and completeConnection may run startSSL before q marks the connection open.
 * Events raised on a thread other than the one in base.f are handed to eventSync, and cv then
 * blocks until eventSync.c() is true or base.a is set.
 */
using System;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using nsoftware.core.j2cs;

namespace nsoftware.core
{
  internal class SecureSocket : ips62c24cc, ips62c24bk, ips62c24v, ips62c24at, ips62c24a0, ips62c24c
  {
    /// <summary>
    /// Values of iState: dv sets connecting or disconnecting, startSSL sets connecting and then
    /// connected, q sets connected or idle, and n returns to idle.
    /// </summary>
    private const int stateIdle = 0;
    private const int stateConnecting = 1;
    private const int stateConnected = 2;
    private const int stateDisconnecting = 3;

    /// <summary>
    /// Values of iFirewallType set through ba; r and ee switch on them to choose the handshake, and
    /// dv connects to the firewall host instead of the remote host for any value but firewallNone.
    /// </summary>
    private const int firewallNone = 0;
    private const int firewallTunnel = 1;
    private const int firewallSocks4 = 2;
    private const int firewallSocks5 = 3;
    private const int firewallSocks4a = 4;

    /// <summary>
    /// Steps of the SOCKS5 exchange kept in socksState; processSocks5Response dispatches on the
    /// current step, and each handler moves it to the next one.
    /// </summary>
    private const int socksInitial = 0;
    private const int socksAwaitAuthMethod = 1;
    private const int socksAwaitUserAuth = 2;
    private const int socksAwaitReply = 3;
    private const int socksAwaitBoundAddress = 4;

    /// <summary>
    /// Values of iSSLMode; l copies the mode into iSSLSocketMode, turning automatic into implicit,
    /// and completeConnection switches on that copy.
    /// </summary>
    private const int SSLModeAutomatic = 0;
    private const int SSLModeImplicit = 1;
    private const int SSLModeExplicit = 2;
    private const int SSLModeNone = 3;

    /// <summary>
    /// Progress of an SSL start: completeConnection moves requested to negotiating, ee feeds data
    /// to h while negotiating, and eg sets done, which ends the wait loop in startSSL.
    /// </summary>
    private const int sslStartNone = 0;
    private const int sslStartRequested = 1;
    private const int sslStartNegotiating = 2;
    private const int sslStartDone = 3;

    /// <summary>
    /// Byte values written into and compared against SOCKS messages; SOCKS4_GRANTED is also
    /// subtracted from a SOCKS4 reply code to index socks4Messages.
    /// </summary>
    private const int SOCKS4_VERSION_NO = 4;
    private const int SOCKS4_REQCONNECT = 1;
    private const int SOCKS4_GRANTED = 90;
    private const int SOCKS5_VERSION_NO = 5;
    private const int SOCKS5_REQCONNECT = 1;
    private const int SOCKS5_REQBIND = 2;
    private const int SOCKS5_AUTH_NONE = 0;
    private const int SOCKS5_AUTH_USERNAME = 2;
    private const int SOCKS5_AUTH_NOTACCEPTED = 255;
    private const int SOCKS5_AUTH_USERNAME_VER = 1;
    private const int SOCKS5_AUTH_OK = 0;
    private const int SOCKS5_REP_SUCCESS = 0;

    /// <summary>
    /// Address-type bytes that ip2bin puts first in its result; they match the SOCKS5 address type
    /// field, so the ip2bin output is copied straight into SOCKS5 requests.
    /// </summary>
    private const byte _iAddrTypeIP = 1;
    private const byte _iAddrTypeHostname = 3;
    private const byte _iAddrTypeIP6 = 4;

    /// <summary>
    /// Ends the CONNECT request line built in sendTunnelRequest.
    /// </summary>
    private static ips62c24a _strHTTPVersion = ips62c24a.d("HTTP/1.0");

    /// <summary>
    /// Indexed directly by a nonzero SOCKS5 reply code, so code 5 yields the connection-refused
    /// text; a code above 8 throws in the lookup and processSocks5Response uses the Unassigned text
    /// instead.
    /// </summary>
    private static ips62c24a[] socks5Messages = new ips62c24a[]
    {
      ips62c24bf.d,
      ips62c24a.d("General SOCKS server failure."),
      ips62c24a.d("Connection not allowed by ruleset."),
      ips62c24a.d("Network unreachable."),
      ips62c24a.d("Host unreachable."),
      ips62c24a.d("Connection refused."),
      ips62c24a.d("TTL expired."),
      ips62c24a.d("Command not supported."),
      ips62c24a.d("Address type not supported.")
    };

    /// <summary>
    /// Indexed by the SOCKS4 reply code minus SOCKS4_GRANTED, so reply 91 reads entry 1 and 93
    /// reads entry 3; any other code falls to the not-known text in processSocks4Response.
    /// </summary>
    private static ips62c24a[] socks4Messages = new ips62c24a[]
    {
      ips62c24bf.d,
      ips62c24a.d("Request rejected or failed."),
      ips62c24a.d("Request rejected because SOCKS server cannot connect to identd on the client."),
      ips62c24a.d("Request rejected because the client program and identd report different user-ids.")
    };

    private int iState = stateIdle;
    private int socksState = socksInitial;
    /// <summary>
    /// Set by dv from its bWait argument; while true, dv loops until iState changes. The failure
    /// paths in r and ee reset iState to idle only when this is true, so that loop can end.
    /// </summary>
    private bool _bWaitForState = true;
    /// <summary>
    /// Passed to iSocket.c when a connection completes and again by h while connected; dv calls
    /// iSocket.b0 on disconnect only while this is true.
    /// </summary>
    private bool bAcceptData = true;
    private byte[] _bEOL = ips62c24bf.b;
    /// <summary>
    /// _bEOL and this length are sent to iSocket through aa when a connection opens, and right away
    /// when changed while connected.
    /// </summary>
    private int iMaxLineLength = 2048;
    private int iRemotePort = 0;
    private ips62c24a iRemoteHost = ips62c24bf.d;
    /// <summary>
    /// Local endpoint learned from a SOCKS5 bind reply; while connected and nonzero or nonempty, it
    /// replaces what iSocket reports in dd and cx.
    /// </summary>
    private int _iLocalPort = 0;
    private ips62c24a _strLocalHost = ips62c24bf.d;
    /// <summary>
    /// Partial address text started by processSocks5AddressType in listener mode and completed by
    /// processSocks5BoundAddress; null tells the latter to complete the connection without reading
    /// an address.
    /// </summary>
    private ips62c24a socksBoundHost = null;
    protected internal ips62c24ad iSocket = null;
    private int iFirewallType = firewallNone;
    private int iFirewallPort = 0;
    private ips62c24a iFirewallHost = ips62c24bf.d;
    private ips62c24a iFirewallUser = ips62c24bf.d;
    private ips62c24a iFirewallPassword = ips62c24bf.d;
    /// <summary>
    /// Encoded user:password built by computeProxyAuth; when empty, sendTunnelRequest sends no
    /// Proxy-authorization line.
    /// </summary>
    private ips62c24a proxyAuth = ips62c24bf.d;
    private byte[] _bFirewallOptions = ips62c24bf.b;
    /// <summary>
    /// Collects undelimited pieces of the proxy status line; _bFirewallStatusLine holds the whole
    /// line once a delimited piece ends it and stays null until then.
    /// </summary>
    private ips62c24u _bufferFirewallResponse = new ips62c24u();
    private byte[] _bFirewallStatusLine = null;
    private bool bFirewallListener = false;
    private ips62c24o eventSync = null;
    private bool _bSynchronizeEvents = false;
    private bool _bStatusFromMainThread = false;
    internal int _iSSLCertValidateResult = 0;
    internal string strCertStore = "My";
    internal string _strSSLCertType = ips62c24a.l(ips62c24bf.d);
    internal string strCertSubject = ips62c24a.l(ips62c24bf.d);
    internal byte[] bCertData = ips62c24bf.b;
    /// <summary>
    /// Byte form of "*"; when _bAcceptServerCert equals it, fireServerAuthentication accepts any
    /// server certificate.
    /// </summary>
    internal byte[] bAcceptAnyCert = ips62c24p.c(ips62c24a.d("*"));
    /// <summary>
    /// Certificate context held by this object: bb frees the previous one before storing a
    /// duplicate, and bk calls bb(null) so it is released.
    /// </summary>
    internal unsafe ips62c24j* pvSSLCert = null;
    private ips62c24a2 _certStore = new ips62c24a2();
    internal byte[] _bAcceptServerCert = ips62c24bf.b;
    internal byte[] _bServerCert = ips62c24bf.b;
    internal string _strServerCertStatus = ips62c24a.l(ips62c24bf.d);
    internal int iSSLProtocol = 255;
    internal int iSSLCypherStrength = 40;
    internal int iSecurityFlags = 0;
    internal string strSSLProvider = ips62c24a.l(ips62c24bf.d);
    /// <summary>
    /// Bound once in the constructor and given to pHolder.r in startSSL, so SSL completion arrives
    /// in socketReady.
    /// </summary>
    private AsyncCallback syncDelegate = null;
    private ips62c24bk sslOwner = null;
    protected internal int iSSLStartState = sslStartNone;
    /// <summary>
    /// iSSLMode is the configured mode; iSSLSocketMode is the copy l makes at each connect, and
    /// completeConnection reads only the copy.
    /// </summary>
    private int iSSLMode = SSLModeNone;
    protected internal int iSSLSocketMode = SSLModeNone;
    private bool bUseDefaultCredentials = false;
    /// <summary>
    /// Set when parentObj is an ips62c24v; a7 and a8 forward status and certificate events to it.
    /// </summary>
    private ips62c24v _plainSocketHandler = null;
    private bool bSSLClientMode = true;
    /// <summary>
    /// While this is null in the connected state, ee stores the next received data here through
    /// base.q.ah and calls h(false) instead of passing the data on.
    /// </summary>
    internal ips62c24a bufferRemote = ips62c24bf.d;
    private ips62c24b _parentControl = null;

    /// <summary>
    /// parentObj can fill two roles: as ips62c24b it receives connection events, and as ips62c24v
    /// it receives certificate and status events and sets SSL mode to automatic, which l turns into
    /// implicit SSL.
    /// </summary>
    public SecureSocket(Object parentObj, Socket socket, Object callerObj) : base(callerObj)
    {
      if (parentObj is ips62c24b) 
      {
        _parentControl = (ips62c24b) parentObj;
      }

      eventSync = new ips62c24o(this);
      syncDelegate = new AsyncCallback(this.socketReady);

      if (parentObj is ips62c24v)
      {
        _plainSocketHandler = (ips62c24v) parentObj;
        iSSLMode = SSLModeAutomatic;
      }

      // The wrapped socket gets this object as its owner, and the connect, send and close calls
      // below all go through it.
      iSocket = new ips62c24f(this, socket, callerObj);
    }
    
    /*
     * Socket properties
     */
    protected internal override ips62c24a bj(ips62c24z propid)
    {
      if (propid.a(ips62c24a.d("LocalHost")))
      {
        if (propid.b())
          return cx();
        else
          @as(propid.d());
      }
      else if (propid.a(ips62c24a.d("LocalPort")))
      {
        if (propid.b())
          return ips62c24a.d(ips62c24a.l(ips62c24bf.d) + dd());
        else
          a9(propid.c());
      }
      else if (propid.a(ips62c24a.d("FirewallListener")))
      {
        if (!propid.b())
          d(propid.e());
        else
          return ips62c24a.d(ips62c24a.l(ips62c24bf.d) + c1());
      }
      else if (propid.a(ips62c24a.d("TcpNoDelay")))
      {
        if (!propid.b())
          f(propid.e());
        else
          return ips62c24a.d(ips62c24a.l(ips62c24bf.d) + da());
      }
      else if (propid.a(ips62c24a.d("InBufferSize")))
      {
        if (!propid.b())
          be(propid.c());
        else
          return ips62c24a.d(ips62c24a.l(ips62c24bf.d) + cy());
      }
      else if (propid.a(ips62c24a.d("OutBufferSize")))
      {
        if (!propid.b())
          bf(propid.c());
        else
          return ips62c24a.d(ips62c24a.l(ips62c24bf.d) + db());
      }
      else if (propid.a(ips62c24a.d("MaxLineLength")))
      {
        if (!propid.b())
          a8(propid.c());
        else
          return ips62c24a.d(ips62c24a.l(ips62c24bf.d) + c2());
      }
      else if (propid.a(ips62c24a.d("SocketHandle")))
      {
        if (!propid.b())
          dr(propid.d());
        else
          return ips62c24a.d(ips62c24a.l(ips62c24bf.d) + c0());
      }
      else if (propid.a(ips62c24a.d("SynchronizeEvents")))
      {
        if (!propid.b())
          c(propid.e());
        else
          return ips62c24a.d(ips62c24a.l(ips62c24bf.d) + c6());
      }
      else if (propid.a(ips62c24a.d("hf13FireConnectionStatusFromMainThread")))
      {
        // Stored directly; em reads it to decide whether status events are handed to eventSync.
        if (!propid.b())
          _bStatusFromMainThread = propid.e();
        else
          return ips62c24a.d(ips62c24a.l(ips62c24bf.d) + _bStatusFromMainThread);
      }
      else if (propid.a(ips62c24a.d("HF12FireFromMasterThread")))
      {
        // Write-only names: reading any of these returns the empty value.
        if (!propid.b())
          j(propid.e());
        else
          return ips62c24bf.d;
      }
      else if (propid.a(ips62c24a.d("MustUseThreadPool")))
      {
        if (!propid.b())
          iSocket.aq = propid.e();
        else
          return ips62c24bf.d;
      }
      else if (propid.a(ips62c24a.d("SocketTraceParams"))) 
      {
        if (!propid.b())
          setSocketTraceParams(ips62c24a.l(propid.g()));
        else
          return ips62c24bf.d;
      }
      else if (propid.a(ips62c24a.d("Blocking")))
      {
        if (propid.b())
          return ips62c24a.d(ips62c24a.l(ips62c24bf.d) + iSocket.b1());
        else
          iSocket.a(propid.e());
      }
      else if (propid.a(ips62c24a.d("SSLProvider")))
      {
        if (!propid.b())
          ap(propid.d());
        else
          return ips62c24a.k(ips62c24bf.d, ar());
      }
      else if (propid.a(ips62c24a.d("SSLCipherStrength")))
      {
        // @as is overloaded: the int form sets cipher strength, while the LocalHost branch above
        // calls the ips62c24a form, which binds the local host.
        if (!propid.b())
          @as(propid.c());
        else
          return ips62c24a.d(ips62c24a.l(ips62c24bf.d) + at());
      }
      else if (propid.a(ips62c24a.d("SSLEnabledProtocols")))
      {
        // au also has an ips62c24a overload that selects the certificate store; propid.c() picks
        // the int form here.
        if (!propid.b())
          au(propid.c());
        else
          return ips62c24a.d(ips62c24a.l(ips62c24bf.d) + av());
      }
      else if (propid.a(ips62c24a.d("SSLSecurityFlags")))
      {
        if (!propid.b())
          aw(propid.c());
        else
          return ips62c24a.d(ips62c24a.l(ips62c24bf.d) + ax());
      }
      else if (propid.a(ips62c24a.d("SSLClientMode")))
      {
        if (!propid.b())
          g(propid.e());
        else
          return ips62c24a.d(ips62c24a.l(ips62c24bf.d) + an());
      }
      else if (propid.a(ips62c24a.d("UseDefaultCredentials")))
      {
        if (propid.b())
          return ips62c24a.d(ips62c24a.l(ips62c24bf.d) + ao());
        else
          b(propid.e());
      }
      else
      {
        return base.bj(propid);
      }
      return ips62c24bf.d;
    }

    internal void cb()
    {
      base.cb();
      if (base.f == null)
      {
        eventSync.d();
      }
    }

    /// <summary>
    /// The finally block runs even when base.am throws. On the thread held in base.f it calls
    /// iSocket.b0 and eventSync.d, then throws base.a if set, which replaces any exception from
    /// base.am.
    /// </summary>
    internal override void am(int value)
    {
      try
      {
        base.am(value);
      }
      finally
      {
        if (Thread.CurrentThread == base.f)
        {
          iSocket.b0();
          eventSync.d();
          if (base.a != null)
          {
            throw base.a;
          }
        }
      }
    }

    /*
     * Config properties
     */
    private void setSocketTraceParams(String val)
    {
      iSocket.bk(val);
    }

    /*
     * Socket property methods.
     */
    public void d(bool bNewValue)
    {
      // Listener mode changes only while idle or disconnecting (error 211 otherwise); when set,
      // sendSocks5Request sends a BIND instead of a CONNECT.
      j2cs.ips62c24g.d(((ips62c24bf)this).s);
      try
      {
        if ((iState == stateIdle) || (iState == stateDisconnecting))
        {
          bFirewallListener = bNewValue;
        }
        else
        {
          throw new ips62c24an(211);
        }
      }
      finally
      {
        j2cs.ips62c24g.c(((ips62c24bf)this).s);
      }
    }

    public bool c1()
    {
      return bFirewallListener;
    }

    public void a7(int byVal)
    {
      j2cs.ips62c24g.d(((ips62c24bf)this).s);
      try
      {
        // Refused with error 212 while connecting or connected; the new mode takes effect at the
        // next connect, when l copies it.
        if ((iState == stateConnecting) || (iState == stateConnected))
        {
          throw new ips62c24an(212);
        }

        iSSLMode = byVal;
      }
      finally
      {
        j2cs.ips62c24g.c(((ips62c24bf)this).s);
      }
    }

    public int c9()
    {
      return iSSLMode;
    }

    internal virtual void l()
    {
      // Called at the start of each connect in dv; automatic becomes implicit, so SSL starts as
      // soon as the plain or proxied connection completes.
      iSSLSocketMode = (iSSLMode == SSLModeAutomatic ? SSLModeImplicit : iSSLMode);
    }

    public bool an()
    {
      return bSSLClientMode;
    }

    public void g(bool bNewValue)
    {
      bSSLClientMode = bNewValue;
    }

    public bool ao()
    {
      return bUseDefaultCredentials;
    }

    public void b(bool bNewValue)
    {
      bUseDefaultCredentials = bNewValue;
    }

    public void ap(ips62c24a sNewValue)
    {
      j2cs.ips62c24g.d(((ips62c24bf)this).s);
      try
      {
        // Stored as text; the value "*" is replaced by a fixed provider name.
        strSSLProvider = ips62c24a.l(ips62c24p.d(sNewValue));
        if (strSSLProvider.Equals("*"))
        {
          strSSLProvider = "Microsoft Unified Security Protocol Provider";
        }
      }
      finally
      {
        j2cs.ips62c24g.c(((ips62c24bf)this).s);
      }
    }

    public ips62c24a ar()
    {
      return ips62c24a.d(strSSLProvider);
    }

    public void af(byte[] newVal)
    {
      // Expected server certificate; fireServerAuthentication pre-accepts a certificate that
      // ips62c24p.q matches with this value, or any certificate when this is "*".
      _bAcceptServerCert = ips62c24p.af(newVal);
    }

    public void dz(byte[] buffer, int off, int len)
    {
      _bAcceptServerCert = ips62c24p.k(buffer, off, len);
    }

    public byte[] cu()
    {
      return _bAcceptServerCert;
    }

    private void setServerCert(byte[] newVal)
    {
      _bServerCert = newVal;
    }

    public byte[] c7()
    {
      return _bServerCert;
    }

    private void setServerCertStatus(ips62c24a newVal)
    {
      _strServerCertStatus = ips62c24a.l(newVal);
    }

    public ips62c24a c3()
    {
      return ips62c24a.d(_strServerCertStatus);
    }

    public void @as(int iNewValue)
    {
      iSSLCypherStrength = iNewValue;
    }

    public int at()
    {
      return iSSLCypherStrength;
    }

    public void au(int iNewValue)
    {
      iSSLProtocol = iNewValue;
    }

    public int av()
    {
      return iSSLProtocol;
    }

    public void aw(int iNewValue)
    {
      iSecurityFlags = iNewValue;
    }

    public int ax()
    {
      return iSecurityFlags;
    }

    public bool ay()
    {
      return false;
    }

    /// <summary>
    /// Clears the subject, frees any held context and stores a duplicate of certContext, so at most
    /// one context is held. A null argument leaves pvSSLCert null and the subject empty. Otherwise
    /// the subject is read into a 1001-char buffer and stays empty when CertNameToStr returns 0.
    /// </summary>
    public unsafe void bb(Object certContext)
    {
      strCertSubject = ips62c24a.l(ips62c24bf.d);
      if (pvSSLCert != null)
      {
        ips62c24a2.CertFreeCertificateContext((IntPtr) pvSSLCert);
      }
      pvSSLCert = (ips62c24j*)((certContext == null) ? null : (void*)ips62c24a2.CertDuplicateCertificateContext((IntPtr) certContext));
      if (pvSSLCert != null)
      {
        char[] suject = new char[1001];
        fixed (char* pSubject = &suject[0])
        {
          if (ips62c24a2.CertNameToStr(pvSSLCert->a, ref pvSSLCert->d->g, 536870915u, pSubject, 1001) != 0)
          {
            strCertSubject = new String(pSubject);
          }
        }
      }
    }

    public unsafe Object bc()
    {
      return (IntPtr)pvSSLCert;
    }

    public void az(byte[] newVal)
    {
      au(ips62c24p.aa(newVal));
    }

    public void dy(byte[] buffer, int off, int len)
    {
      au(ips62c24p.j(buffer, off, len));
    }

    public void au(ips62c24a newVal)
    {
      // A null store name becomes empty text; _certStore.g then runs again with the current
      // subject passed by ref, so g may rewrite strCertSubject.
      strCertStore = ips62c24a.l((newVal == null) ? ips62c24bf.d : newVal);

      _certStore.g(this, ips62c24a.d(strCertStore), ref strCertSubject, true);
    }

    public byte[] a0()
    {
      return ips62c24p.c(ips62c24a.d(strCertStore));
    }

    public void av(ips62c24a newVal)
    {
      _strSSLCertType = ips62c24a.l(newVal);
    }

    public ips62c24a ba()
    {
      return ips62c24a.d(_strSSLCertType);
    }

    public void bb(int iNewValue)
    {
      _iSSLCertValidateResult = iNewValue;
    }

    public int a9()
    {
      return _iSSLCertValidateResult;
    }

    public void a1(ips62c24a newVal)
    {
      // Same pattern as the store setter: a null subject becomes empty and _certStore.g runs with
      // the current store, possibly rewriting the subject.
      strCertSubject = ips62c24a.l((newVal == null) ? ips62c24bf.d : newVal);

      _certStore.g(this, ips62c24a.d(strCertStore), ref strCertSubject, true);
    }

    public ips62c24a a2()
    {
      return ips62c24a.d(strCertSubject);
    }

    /// <summary>
    /// Encodes the held context by loading it into a temporary ips62c24b2; returns the empty array
    /// when no context is held.
    /// </summary>
    public byte[] cz()
    {
      if (bc() != null)
      {
        ips62c24b2 pCert = new ips62c24b2(null, ((ips62c24bf)this).s);
        pCert.dr(bc());
        return pCert.bu();
      }
      else
      {
        return ips62c24bf.b;
      }
    }

    public void ad(byte[] value)
    {
      if (value != null)
      {
        dx(value, 0, value.Length);
      }
      else
      {
        bb(null);
      }
    }

    /// <summary>
    /// Loads encoded bytes into a temporary ips62c24b2 and hands its context to bb; a null buffer
    /// clears the held certificate instead.
    /// </summary>
    public void dx(byte[] buffer, int offset, int count)
    {
      if (buffer != null)
      {
        ips62c24b2 pCert = new ips62c24b2(null, ((ips62c24bf)this).s);
        pCert.dx(buffer, offset, count);
        bb(pCert.bp());
      }
      else
      {
        bb(null);
      }
    }

    public void dr(Object newval)
    {
      j2cs.ips62c24g.d(((ips62c24bf)this).s);
      try
      {
        // A socket handle can be attached only while idle, and c0 below returns it only while
        // connected, null otherwise.
        if (iState != stateIdle)
        {
          throw new ips62c24an(211);
        }
        iSocket.ds(newval);
      }
      finally
      {
        j2cs.ips62c24g.c(((ips62c24bf)this).s);
      }
    }

    public Object c0()
    {
      j2cs.ips62c24g.d(((ips62c24bf)this).s);
      try
      {
        return (iState == stateConnected) ? iSocket.bs() : null;
      }
      finally
      {
        j2cs.ips62c24g.c(((ips62c24bf)this).s);
      }
    }

    public ips62c24a c8()
    {
      return iFirewallHost;
    }

    public void at(ips62c24a val)
    {
      j2cs.ips62c24g.d(((ips62c24bf)this).s);
      try
      {
        // Firewall host, port, type and credentials share one rule: they change only while idle or
        // disconnecting, error 211 otherwise. A null host becomes empty.
        if ((iState == stateIdle) || (iState == stateDisconnecting))
        {
          iFirewallHost = val != null ? val : ips62c24bf.d;
        }
        else
        {
          throw new ips62c24an(211);
        }
      }
      finally
      {
        j2cs.ips62c24g.c(((ips62c24bf)this).s);
      }
    }

    public int de()
    {
      return iFirewallPort;
    }

    public void bc(int val)
    {
      j2cs.ips62c24g.d(((ips62c24bf)this).s);
      try
      {
        if ((iState == stateIdle) || (iState == stateDisconnecting))
        {
          iFirewallPort = val;
        }
        else
        {
          throw new ips62c24an(211);
        }
      }
      finally
      {
        j2cs.ips62c24g.c(((ips62c24bf)this).s);
      }
    }

    public int dh()
    {
      return iFirewallType;
    }

    /// <summary>
    /// Sets the proxy type. If no port was set yet, it becomes 80 for tunnel and 1080 for any other
    /// value, firewallNone included. A port set earlier stays when the type changes.
    /// </summary>
    public void ba(int val)
    {
      j2cs.ips62c24g.d(((ips62c24bf)this).s);
      try
      {
        if ((iState == stateIdle) || (iState == stateDisconnecting))
        {
          iFirewallType = val;

          if (iFirewallPort == 0)
          {
            iFirewallPort = (val == firewallTunnel) ? 80 : 1080;
          }
        }
        else
        {
          throw new ips62c24an(211);
        }
      }
      finally
      {
        j2cs.ips62c24g.c(((ips62c24bf)this).s);
      }
    }

    /// <summary>
    /// Builds the Basic credential from "user:password", as the tunnel request needs. With both
    /// parts empty, proxyAuth stays empty. ips62c24l failures from a3 are ignored, and proxyAuth
    /// takes whatever bw then returns.
    /// </summary>
    private void computeProxyAuth()
    {
      if ((iFirewallUser.p() == 0) && (iFirewallPassword.p() == 0))
      {
        proxyAuth = ips62c24bf.d; return;
      }

      //RFC 1945 (HTTP/1.0) on Basic authentication
      ips62c24a1 authEncoder = new ips62c24a1(null, new Object());
      authEncoder.k = 1;
      authEncoder.ab(ips62c24p.c(ips62c24a.k(ips62c24a.k(iFirewallUser, ips62c24a.d(":")), iFirewallPassword)));
      try
      {
        authEncoder.a3(4);
      }
      catch (ips62c24l)
      {
      }
      proxyAuth = ips62c24p.z(authEncoder.bw());
    }

    public ips62c24a cw()
    {
      return iFirewallUser;
    }

    public void ar(ips62c24a value)
    {
      j2cs.ips62c24g.d(((ips62c24bf)this).s);
      try
      {
        if ((iState == stateIdle) || (iState == stateDisconnecting))
        {
          iFirewallUser = value != null ? value : ips62c24bf.d;
          // Recomputed on each user or password change, so the next tunnel request uses the
          // current pair.
          computeProxyAuth();
        }
        else
        {
          throw new ips62c24an(211);
        }
      }
      finally
      {
        j2cs.ips62c24g.c(((ips62c24bf)this).s);
      }
    }

    public ips62c24a dg()
    {
      return iFirewallPassword;
    }

    public void aq(ips62c24a value)
    {
      j2cs.ips62c24g.d(((ips62c24bf)this).s);
      try
      {
        if ((iState == stateIdle) || (iState == stateDisconnecting))
        {
          iFirewallPassword = value != null ? value : ips62c24bf.d;
          computeProxyAuth();
        }
        else
        {
          throw new ips62c24an(211);
        }
      }
      finally
      {
        j2cs.ips62c24g.c(((ips62c24bf)this).s);
      }
    }

    public void @as(ips62c24a val)
    {
      j2cs.ips62c24g.d(((ips62c24bf)this).s);
      try
      {
        if ((iState == stateIdle) || (iState == stateDisconnecting))
        {
          // The local host binding goes straight to iSocket; it is refused with error 1119 while
          // connecting or connected.
          iSocket.bi(ips62c24a.l(ips62c24p.d(val)));
        }
        else
        {
          throw new ips62c24an(1119);
        }
      }
      finally
      {
        j2cs.ips62c24g.c(((ips62c24bf)this).s);
      }
    }

    public ips62c24a cx()
    {
      j2cs.ips62c24g.d(((ips62c24bf)this).s);
      try
      {
        // While connected, a nonempty _strLocalHost from a SOCKS5 bind reply wins over the address
        // iSocket reports.
        return (iState == stateConnected && _strLocalHost.p() > 0 ? _strLocalHost : iSocket.bq());
      }
      finally
      {
        j2cs.ips62c24g.c(((ips62c24bf)this).s);
      }
    }

    public void a9(int val)
    {
      j2cs.ips62c24g.d(((ips62c24bf)this).s);
      try
      {
        if ((iState == stateIdle) || (iState == stateDisconnecting))
        {
          iSocket.a5(val);
        }
        else
        {
          throw new ips62c24an(106);
        }
      }
      finally
      {
        j2cs.ips62c24g.c(((ips62c24bf)this).s);
      }
    }

    public int dd()
    {
      j2cs.ips62c24g.d(((ips62c24bf)this).s);
      try
      {
        return ((iState == stateConnected && _iLocalPort != 0) ? _iLocalPort : iSocket.bv());
      }
      finally
      {
        j2cs.ips62c24g.c(((ips62c24bf)this).s);
      }
    }

    public void ao(ips62c24a val)
    {
      j2cs.ips62c24g.d(((ips62c24bf)this).s);
      try
      {
        // Remote host and port change only while idle or disconnecting (errors 101 and 100). With
        // a proxy, dv connects to the firewall, and these values go into the tunnel or SOCKS
        // request instead.
        if ((iState == stateIdle) || (iState == stateDisconnecting))
        {
          iRemoteHost = ips62c24p.d(val);
        }
        else
        {
          throw new ips62c24an(101);
        }
      }
      finally
      {
        j2cs.ips62c24g.c(((ips62c24bf)this).s);
      }
    }

    public ips62c24a a3()
    {
      return iRemoteHost;
    }

    public void bd(int val)
    {
      j2cs.ips62c24g.d(((ips62c24bf)this).s);
      try
      {
        if ((iState == stateIdle) || (iState == stateDisconnecting))
        {
          iRemotePort = val;
        }
        else
        {
          throw new ips62c24an(100);
        }
      }
      finally
      {
        j2cs.ips62c24g.c(((ips62c24bf)this).s);
      }
    }

    public int dc()
    {
      return iRemotePort;
    }

    /// <summary>
    /// Runs the base step, passes the current thread to d6 when events are synchronized, and resets
    /// SSL progress so a new connect does not reuse it.
    /// </summary>
    internal void bn()
    {
      base.bn();
      if (_bSynchronizeEvents)
      {
        d6(Thread.CurrentThread);
      }
      iSSLStartState = sslStartNone;
    }

    protected internal void c(bool bValue)
    {
      _bSynchronizeEvents = bValue;
    }

    protected internal bool c6()
    {
      return _bSynchronizeEvents;
    }

    /// <summary>
    /// True connects and false disconnects. Connecting is refused while connecting (1105) or
    /// connected (104). pendingStart is true when base.c is positive and base.e is zero; then bn
    /// runs first, and whether dv throws or not, base.e is reset to 0 and cb runs for synchronized
    /// events. dv waits only when base.c is nonzero.
    /// </summary>
    public void e(bool value)
    {
      j2cs.ips62c24g.d(((ips62c24bf)this).s);
      try
      {
        bool pendingStart = (base.c > 0 && base.e == 0L);
        if (value)
        {
          if (iState == stateConnecting)
          {
            throw new ips62c24an(1105);
          }
          else if (iState == stateConnected)
          {
            throw new ips62c24an(104);
          }
          else if (pendingStart)
          {
            bn();
          }
          else
          {
            // Without a pending start, only the SSL progress is reset, which bn would otherwise
            // do.
            iSSLStartState = sslStartNone;
          }
        }
        try
        {
          dv(value, base.c != 0);
        }
        finally
        {
          if (pendingStart)
          {
            base.e = 0L;
            if (_bSynchronizeEvents)
            {
              cb();
            }
          }
        }
      }
      finally
      {
        j2cs.ips62c24g.c(((ips62c24bf)this).s);
      }
    }
    
    /// <summary>
    /// Connect path: l fixes the SSL mode, iSocket is aimed at the firewall when one is set or else
    /// at the remote host, and iState becomes connecting. Disconnect path: iState becomes
    /// disconnecting, unless it is idle.
    /// </summary>
    internal void dv(bool value, bool bWait)
    {
      if (value)
      {
        l();
        if (iFirewallType != firewallNone)
        {
          iSocket.bj(ips62c24a.l(iFirewallHost));  
          iSocket.a3(iFirewallPort);
        }
        else
        {
          iSocket.bj(ips62c24a.l(iRemoteHost));  
          iSocket.a3(iRemotePort);
        }
        iState = stateConnecting;
        s(null);
        // iSocket.c gets the same kind of flag that h applies from bAcceptData; it is switched on
        // here for the handshake, and completeConnection turns it off before its SSL step.
        iSocket.c(true);
      }
      else
      {
        // Disconnecting while idle only closes iSocket and returns; no callback would change
        // iState, so waiting would never end.
        if (iState == stateIdle)
        {
          //Non connected, just close the socket
          iSocket.dv(false, false);
          return;
        }
        else
        {
          iState = stateDisconnecting;
          if (bAcceptData)
          {
            iSocket.b0();
          }
        }
      }

      _bWaitForState = bWait;

      // Records the state just set; the loop below runs until a callback moves iState away from
      // it. Example: a connect sets 1, and the loop ends when q sets 2 on success or 0 on failure.
      int connectid = iState;

      try
      {
        iSocket.dv(value, bWait);
      } 
      catch (ips62c24l e)
      {
        // Reset to idle so a later connect is not refused with 1105 for a connect that never
        // started.
        iState = stateIdle;
        throw e;
      }

      if (_bWaitForState == true)
      {
        //sync
        while (connectid == iState)
        {
          try
          {
            dl();
          }
          catch (ips62c24l ex)
          {
            // A failure while waiting resets to idle and closes the socket before rethrowing.
            iState = stateIdle;
            iSocket.dv(false, false);
            throw ex;
          }
        }
      }
    }

    public bool c5()
    {
      return iState == stateConnected;
    }

    public void h(bool bNewValue)
    {
      j2cs.ips62c24g.d(((ips62c24bf)this).s);
      try
      {
        // Applied to iSocket right away only while connected; otherwise completeConnection applies
        // it when the connection opens.
        bAcceptData = bNewValue;
        if (iState == stateConnected)
        {
          iSocket.c(bNewValue);
        }
      }
      finally
      {
        j2cs.ips62c24g.c(((ips62c24bf)this).s);
      }
    }

    public void ae(byte[] newVal)
    {
      j2cs.ips62c24g.d(((ips62c24bf)this).s);
      try
      {
        // Applied right away only while connected; completeConnection passes _bEOL to iSocket.aa
        // when a connection opens.
        _bEOL = ips62c24p.af(newVal);
        if (iState == stateConnected) 
        {
          iSocket.ad(_bEOL);
        }
      }
      finally
      {
        j2cs.ips62c24g.c(((ips62c24bf)this).s);
      }
    }

    public byte[] c4()
    {
      return _bEOL;
    }

    /// <summary>
    /// Sends count bytes in pieces of at most blocksize and checks before each piece that the
    /// connection is still open (error 1117). Example: 150000 bytes through y go out as 65536,
    /// 65536 and 18928. A count of zero or less sends nothing.
    /// </summary>
    internal void el(byte[] buffer, int off, int count, int options, int blocksize)
    {
      j2cs.ips62c24g.d(((ips62c24bf)this).s);
      try
      {
        while (count > 0)
        {
          if (iState != stateConnected)
          {
            throw new ips62c24an(1117);
          }
          int send = count > blocksize ? blocksize : count;
          iSocket.z(buffer, off, send, options);
          off += send;
          count -= send;
        }
      }
      finally
      {
        j2cs.ips62c24g.c(((ips62c24bf)this).s);
      }
    }

    internal void y(byte[] buffer, int off, int count, int options)
    {
      el(buffer, off, count, options, 65536);
    }

    public void a8(int value)
    {
      j2cs.ips62c24g.d(((ips62c24bf)this).s);
      try
      {
        iMaxLineLength = value;
        if (iState == stateConnected) 
        {
          iSocket.a1(value);
        }
      }
      finally
      {
        j2cs.ips62c24g.c(((ips62c24bf)this).s);
      }
    }

    public int c2()
    {
      return iMaxLineLength;
    }

    public void f(bool value)
    {
      j2cs.ips62c24g.d(((ips62c24bf)this).s);
      try
      {
        // TCP no-delay and the buffer sizes below go straight to iSocket in any state.
        iSocket.b(value);
      }
      finally
      {
        j2cs.ips62c24g.c(((ips62c24bf)this).s);
      }
    }

    public bool da()
    {
      return iSocket.br();
    }

    public virtual void be(int value)
    {
      j2cs.ips62c24g.d(((ips62c24bf)this).s);
      try
      {
        iSocket.a0(value);
      }
      finally
      {
        j2cs.ips62c24g.c(((ips62c24bf)this).s);
      }
    }

    public int cy()
    {
      return iSocket.b4();
    }

    public virtual void bf(int value)
    {
      j2cs.ips62c24g.d(((ips62c24bf)this).s);
      try
      {
        iSocket.a2(value);
      }
      finally
      {
        j2cs.ips62c24g.c(((ips62c24bf)this).s);
      }
    }

    public int db()
    {
      return iSocket.bw();
    }

    public override void a4(int value)
    {
      j2cs.ips62c24g.d(((ips62c24bf)this).s);
      try
      { 
        // base.c is what e reads to decide whether dv waits and whether a start is pending.
        base.c = value; 
        j2cs.ips62c24g.b(((ips62c24bf)this).s);
      }
      finally
      {
        j2cs.ips62c24g.c(((ips62c24bf)this).s);
      }
    }

    public override int a5()
    {
      return base.c;
    }

    /* send the tunnel request to the firewall */
    private void sendTunnelRequest()
    {
      // Builds "CONNECT host:port HTTP/1.0" followed by ips62c24bf.g, plus a Proxy-authorization
      // line when proxyAuth is nonempty; _bFirewallOptions and ips62c24bf.fv follow it as separate
      // writes. Example: host example.org and port 443 give "CONNECT example.org:443 HTTP/1.0".
      ips62c24a sToSend = ips62c24a.k(
            ips62c24a.k(
              ips62c24a.k(ips62c24a.d(ips62c24a.l(ips62c24a.k(ips62c24a.k(ips62c24a.d("CONNECT "), iRemoteHost), ips62c24a.d(":"))) + iRemotePort + " "), _strHTTPVersion),
              ips62c24bf.g),
            proxyAuth.p() > 0 ? ips62c24a.k(ips62c24a.k(ips62c24a.d("Proxy-authorization: basic "), proxyAuth), ips62c24bf.g) : ips62c24bf.d);
      
      iSocket.ac(ips62c24p.c(ips62c24a.d(sToSend.ToString())));
      if (_bFirewallOptions.Length > 0)
      {
        iSocket.ac(_bFirewallOptions);
      }
      iSocket.ac(ips62c24bf.fv);
    }

    /// <summary>
    /// Reads the proxy reply piece by piece. Until the status line is known, undelimited pieces are
    /// buffered and the first delimited piece completes the line. After that, delimited lines are
    /// skipped until an empty one or one starting with a carriage return ends the headers, and then
    /// the status is checked.
    /// </summary>
    private void processTunnelResponse(byte[] response, bool delimited)
    {
      //append..
      if (_bFirewallStatusLine == null)
      {
        if (delimited)
        {
          int lf = response.Length;
          // A trailing carriage return is dropped. Example: a delimited piece "HTTP/1.0 200 OK\r"
          // gives the status line "HTTP/1.0 200 OK", whose byte 9 is '2'.
          if (response[response.Length - 1] == (byte) '\r')
          {
            lf--;
            _bFirewallStatusLine = _bufferFirewallResponse.d(response, 0, lf).y();
          }
          else
          {
            _bFirewallStatusLine = (_bufferFirewallResponse.u() == 0) 
                 ? response 
                 : _bufferFirewallResponse.q(response).y();
          }
        }
        else
        {
          _bufferFirewallResponse.q(response);
        }
      }
      else
      {
        if (delimited)
        {
          if ((response.Length == 0) || response[0] == (byte) '\r')
          {
            try 
            {
              // The status line starts "HTTP/x.y ", so byte 9 is the first digit of the status
              // code. Only a 2xx code completes the tunnel and any other code fails it. A status line
              // shorter than 10 bytes throws, and the catch below reports that as a firewall error
              // too.
              if (_bFirewallStatusLine[9] == (byte) '2')
              {
                completeConnection();
              }
              else
              {
                throw new ips62c24an(118, ips62c24a.k(ips62c24a.k(ips62c24a.d("Firewall error. "), ips62c24p.ad(_bFirewallStatusLine)), ips62c24a.d(".")));
              }
            } 
            catch (Exception)
            {
              throw new ips62c24an(118, ips62c24a.k(ips62c24a.k(ips62c24a.d("Firewall error. "), ips62c24p.ad(_bFirewallStatusLine)), ips62c24a.d(".")));
            }
          }
        }
      }
    }

    /* SOCKS4 Connection */
    private void sendSocks4Connect()
    {
      // SOCKS4 carries only an IPv4 address, so a host that ip2bin does not return as type 1 is
      // looked up in DNS, and iRemoteHost is replaced with the first address found. A failed
      // lookup becomes error 118, which sendSocks4aConnect checks for.
      byte[] ipaddr = ip2bin(iRemoteHost);
      if (ipaddr[0] != _iAddrTypeIP)
      {
        try
        {
          iRemoteHost = ips62c24a.d(System.Net.Dns.GetHostByName(ips62c24a.l(iRemoteHost)).AddressList[0].ToString());
          ipaddr = ip2bin(iRemoteHost);
        } 
        catch (Exception)
        {
          throw new ips62c24an(118, ips62c24a.d("Firewall error. Only resolved ip addresses are accepted."));
        }
      }

      byte[] username = ips62c24p.c(iFirewallUser);
      
      // Layout: version, command, port high and low byte, four address bytes, the user name, and a
      // zero byte. Example: user "bob" gives 8 + 3 + 1 = 12 bytes, with the zero at index 11.
      byte[] socksRequest = new byte[8 + username.Length + 1];
      
      socksRequest[0] = (byte)SOCKS4_VERSION_NO;
      socksRequest[1] = (byte)SOCKS4_REQCONNECT;
      socksRequest[2] = (byte)(iRemotePort >> 8);
      socksRequest[3] = (byte)(iRemotePort & 0xff);
      Array.Copy(ipaddr, 1, socksRequest, 4, 4);
      username.CopyTo(socksRequest, 8);
      socksRequest[socksRequest.Length - 1] = (byte) 0x00;
      iSocket.ac(socksRequest);
    }

    private void processSocks4Response(byte[] response, bool delimited)
    {
      // The second byte of the eight-byte reply is the result; 90 completes the connection.
      // Example: code 92 reads entry 2, while code 50 gives a negative index, so the not-known
      // text is used; both raise error 118.
      if (response[1] != (byte) SOCKS4_GRANTED)
      {
        ips62c24a message;
        
        try 
        {
          message = ips62c24a.k(ips62c24a.d(Convert.ToString((int) response[1]) + ": "), socks4Messages[(int) response[1] - SOCKS4_GRANTED]);
        } 
        catch (Exception)
        {
          message = ips62c24a.d(Convert.ToString((int) response[1]) + ": <not known>");
        }
        throw new ips62c24an(118, ips62c24a.k(ips62c24a.k(ips62c24a.d("Firewall error. "), message), ips62c24a.d(".")));
      }
      else
      {
        completeConnection();
      }
    }

    /* SOCKS4a connection */
    private void sendSocks4aConnect()
    {
      try
      {
        sendSocks4Connect();
      }
      catch (ips62c24l e)
      {
        if (e.b() == 118)
        {
          byte[] username = ips62c24p.c(iFirewallUser);
          /* the host could not be resolved locally, so the firewall is
           * asked to resolve it. */
            
          byte[] remotehost = ip2bin(iRemoteHost);
          int rhlen = remotehost.Length;

          // ip2bin puts a type byte and a length byte before the name, so rhlen - 2 is the name
          // length. Example: user "bob" and host "db.local" (ip2bin length 10) give 8 + 3 + 1 + 8
          // + 1 = 21 bytes.
          byte[] socksRequest = new byte[8 + username.Length + 1 + (rhlen - 2) + 1];

          socksRequest[0] = (byte)SOCKS4_VERSION_NO;
          socksRequest[1] = (byte)SOCKS4_REQCONNECT;
          socksRequest[2] = (byte) (iRemotePort >> 8);
          socksRequest[3] = (byte) (iRemotePort & 0xff);
          socksRequest[4] = (byte) 0x00;
          socksRequest[5] = (byte) 0x00;
          socksRequest[6] = (byte) 0x00;
          socksRequest[7] = (byte) 0x01;
          username.CopyTo(socksRequest, 8);
          socksRequest[8 + username.Length] = (byte) 0x00;
          Array.Copy(remotehost, 2, socksRequest, 9 + username.Length, rhlen - 2);
          socksRequest[socksRequest.Length - 1] = (byte) 0x00;

          iSocket.ac(socksRequest);
        }
        else
        {
          throw e;
        }
      }
    }

    private void sendSocks5Greeting()
    {
      // Offers two methods, no authentication and user name/password; the server's two-byte answer
      // is handled at socksAwaitAuthMethod.
      byte[] authmessage = new byte[4];
      authmessage[0] = (byte) SOCKS5_VERSION_NO;
      authmessage[1] = (byte) 2;
      authmessage[2] = (byte) SOCKS5_AUTH_NONE;
      authmessage[3] = (byte) SOCKS5_AUTH_USERNAME;
      iSocket.ac(authmessage);
    }

    private void sendSocks5Credentials()
    {
      byte[] username = ips62c24p.c(iFirewallUser);
      byte[] password = ips62c24p.c(iFirewallPassword);

      // Version 1, then the user name and the password, each after a one-byte length. Example:
      // "bob" and "pw" give 1 + 1 + 3 + 1 + 2 = 8 bytes.
      byte[] suauth = new byte[1 + 1 + username.Length + 1 + password.Length];
      suauth[0] = (byte) SOCKS5_AUTH_USERNAME_VER;                 /* version */
      suauth[1] = (byte) username.Length;                          /* username length */
      username.CopyTo(suauth, 2);
      suauth[2 + username.Length] = (byte) password.Length;                   /* password length */
      password.CopyTo(suauth, 3 + username.Length);
      iSocket.ac(suauth);
    }

    private byte[] ip2bin(ips62c24a ipaddr)
    {
      j2cs.ips62c24m tok = new j2cs.ips62c24m(ipaddr, ips62c24a.d("."));
      byte[] addr = new byte[5];
      addr[0] = _iAddrTypeIP;
      int count = 1;
      while (tok.e())
      {
        try
        {
          if (count > 4)
          {
            count = 6;
            break;
          }
          addr[count++] = (byte) Int32.Parse(ips62c24a.l(tok.d()));
        }
        catch (FormatException)
        {
          count = 6;
        }
      }
      byte size;
      if ((count == 1) || (count == 6) /*not an ip address*/)
      {
        size = (byte) ipaddr.p();
        addr = new byte[size + 2];
        addr[0] = _iAddrTypeHostname;
        addr[1] = size;
        Array.Copy(ips62c24p.c(ipaddr), 0, addr, 2, size);
      }
      return addr;
    }

    private void sendSocks5Request()
    {
      socksBoundHost = null;

      // Like the counts r passes before earlier replies, 5 matches the reply head: version, reply
      // code, reserved, address type and the first address byte, which processSocks5AddressType
      // reads.
      iSocket.a1(5);

      // In listener mode, both endpoints are cleared so the two bind replies can fill them in
      // order, as processSocks5BoundAddress expects.
      if (bFirewallListener)
      {
        _strLocalHost = ips62c24bf.d;
        _iLocalPort = 0;
        iRemoteHost = ips62c24bf.d;
        iRemotePort = 0;
        sendSocks5Bind();
      }
      else
      {
        sendSocks5Connect();
      }
    }

    private void sendSocks5Connect()
    {
      byte[] hostname = ip2bin(iRemoteHost);
      int size = hostname.Length;
      byte[] socksRequest = new byte[size + 5];
      socksRequest[0] = (byte) SOCKS5_VERSION_NO;
      socksRequest[1] = (byte) SOCKS5_REQCONNECT;
      socksRequest[2] = (byte) 0x00;
      hostname.CopyTo(socksRequest, 3);
      socksRequest[3 + size] = (byte) (iRemotePort >> 8);
      socksRequest[4 + size] = (byte) (iRemotePort & 0xff);
      iSocket.ac(socksRequest);
    }

    /* ask the firewall to listen for an incoming connection */
    private void sendSocks5Bind()
    {
      // The empty host makes ip2bin return 3,0, so the BIND request is 5,2,0,3,0,0,0 with port 0.
      byte[] remote = ip2bin(ips62c24bf.d);
      int size = remote.Length;
      byte[] socksRequest = new byte[size + 5];
      socksRequest[0] = (byte) SOCKS5_VERSION_NO;
      socksRequest[1] = (byte) SOCKS5_REQBIND;
      socksRequest[2] = (byte) 0x00;
      remote.CopyTo(socksRequest, 3);
      socksRequest[3 + size] = (byte) 0x00;
      socksRequest[4 + size] = (byte) 0x00;
      iSocket.ac(socksRequest);
    }

    /// <summary>
    /// Sets dlen to the bytes still to read, the rest of the address plus two port bytes, and moves
    /// to socksAwaitBoundAddress. IPv4 needs 3 more octets + 2 = 5. For a name, oct1 is its length,
    /// so it needs oct1 + 2. IPv6 needs 15 more bytes + 2 = 17. Unknown types raise error 118.
    /// </summary>
    private void processSocks5AddressType(byte atype, byte oct1)
    {
      int dlen;
      ips62c24a boundaddr;

      switch (atype) 
      {
        case _iAddrTypeIP: 
          boundaddr = ips62c24a.d(Convert.ToString(oct1 & 0xff) + ".");
          dlen = 5;
          break;
        
        case _iAddrTypeHostname: 
          boundaddr = ips62c24bf.d;
          dlen = (byte)(oct1 + 2);
          break;
        
        case _iAddrTypeIP6: 
          boundaddr = ips62c24a.k(ips62c24p.u(oct1), ips62c24a.d(":"));
          dlen = 17;
          break;
        
        default: 
          throw new ips62c24an(118, ips62c24a.k(ips62c24a.k(ips62c24a.d("Firewall error. "), ips62c24p.ad(_bFirewallStatusLine)), ips62c24a.d(".")));
      }

      // The started address text is kept only in listener mode; otherwise socksBoundHost stays
      // null, and the next reply just completes the connection.
      if (bFirewallListener)
      {
        socksBoundHost = boundaddr;
      }

      socksState = socksAwaitBoundAddress;
      iSocket.a1(dlen);
    }

    /// <summary>
    /// In listener mode the proxy answers twice. The first bound address fills _strLocalHost and
    /// _iLocalPort and returns to socksAwaitReply. The second carries the peer, becomes the remote
    /// endpoint and completes the connection. sendSocks5Request cleared _strLocalHost, so the empty
    /// check tells the two apart.
    /// </summary>
    private void processSocks5BoundAddress(byte[] reply)
    {
      if (socksBoundHost == null)
      {
        completeConnection();
      }
      else
      {
        int rp;

        try
        {
          int index;

          // The three branches follow the three prefixes set in processSocks5AddressType: the IPv4
          // prefix ends with a dot, the name prefix is empty, and the IPv6 prefix holds one byte
          // and a colon.
          if (socksBoundHost.e("."))
          {
            index = 3;
            socksBoundHost = ips62c24a.k(socksBoundHost, ips62c24a.d((reply[0] & 0xff) + "." + (reply[1] & 0xff) + "." + (reply[2] & 0xff)));
          }
          else if (socksBoundHost.p() == 0)
          {
            index = reply.Length - 2;
            socksBoundHost = ips62c24p.i(reply, 0, index);
          }
          else
          {
            index = 0;
            for(; index < 15; index++) 
            {
              socksBoundHost = ips62c24a.k(socksBoundHost, ips62c24p.u(reply[index]));
              if (index < 14)
              { 
                socksBoundHost = ips62c24a.k(socksBoundHost, ips62c24a.d(":"));
              }
            }
          }
          rp = ((reply[index] & 0xff) << 8) | (reply[index + 1] & 0xff);
        } 
        catch (Exception)
        {
          // A reply too short for its address type throws in the indexing above and is reported as
          // error 118.
          throw new ips62c24an(118, ips62c24a.k(ips62c24a.k(ips62c24a.d("Firewall error. "), ips62c24p.ad(_bFirewallStatusLine)), ips62c24a.d(".")));
        }

        if (_strLocalHost.p() == 0)
        {
          _strLocalHost = socksBoundHost;
          _iLocalPort = rp;
          socksState = socksAwaitReply;
        }
        else
        {
          iRemoteHost = socksBoundHost;
          iRemotePort = rp;
          completeConnection();
        }
        socksBoundHost = null;
      }
    }

    private void processSocks5Response(byte[] response, bool delimited)
    {
      switch (socksState)
      {
        case socksAwaitAuthMethod:
          // The server picked a method from the greeting. User name/password sends credentials,
          // none goes straight to the request, and 255 or any other value fails with 118; only the
          // 255 case also resets socksState.
          if (response[1] == (byte) SOCKS5_AUTH_USERNAME)
          {
            socksState = socksAwaitUserAuth;
            sendSocks5Credentials();
          }
          else if (response[1] == (byte) SOCKS5_AUTH_NONE)
          {
            socksState = socksAwaitReply;
            sendSocks5Request();
          }
          else if (response[1] == (byte) SOCKS5_AUTH_NOTACCEPTED)
          {
            socksState = socksInitial;
            throw new ips62c24an(118, ips62c24a.d("Firewall error. Authentication method not accepted by server."));
          }
          else 
          {
            throw new ips62c24an(118, ips62c24a.d("Firewall error. Authentication method not accepted by server."));
          }
          break;

        case socksAwaitUserAuth:
          if (response[1] == (byte) SOCKS5_AUTH_OK)
          {
            socksState = socksAwaitReply;
            sendSocks5Request();
          }
          else
          {
            socksState = socksInitial;
            throw new ips62c24an(118, ips62c24a.k(ips62c24a.k(ips62c24a.d("Firewall error. User "), iFirewallUser), ips62c24a.d(" not accepted.")));
          }
          break;

        case socksAwaitReply:
          // A zero code passes the address type and first address byte on. A nonzero code is
          // looked up, so 5 gives "5: Connection refused.", and codes above 8 give "Unassigned".
          if (response[1] == (byte) SOCKS5_REP_SUCCESS)
          {
            processSocks5AddressType(response[3], response[4]);
          }
          else
          {
            ips62c24a message;
            
            try 
            {
              message = ips62c24a.k(ips62c24a.d(Convert.ToString((int) response[1]) + ": "), socks5Messages[(int) response[1]]);
            } 
            catch (Exception)
            {
              message = ips62c24a.d(Convert.ToString((int) response[1]) + ": Unassigned");
            }
            
            socksState = socksInitial;
            throw new ips62c24an(118, ips62c24a.k(ips62c24a.k(ips62c24a.d("Firewall error."), message), ips62c24a.d(".")));
          }
          break;

        case socksAwaitBoundAddress:
          processSocks5BoundAddress(response);
          break;
      }
    }

    /* methods */
    internal void r(ips62c24l e)
    {
      if (e != null) 
      {
        em(ips62c24a.d("Connection status"), e);
        s(e);
        q(base.a);
      }
      else
      {
        if (iFirewallType != firewallNone)
        {
          em(ips62c24a.d("Firewall connection status"), null);
        }

        try
        {
          switch (iFirewallType)
          {
            case firewallNone:
              //no firewall. Connect with plain socket
              completeConnection();
              break;

            case firewallTunnel:
              // Tunnel replies are read as lines: ips62c24bf.j goes to iSocket.ad, as ae does with
              // _bEOL, and the buffer and status line are reset before the request.
              iSocket.ad(ips62c24bf.j);
              _bufferFirewallResponse.v();   //clear buffer
              _bFirewallStatusLine = null;
              sendTunnelRequest();
              break;

            case firewallSocks4:
              iSocket.a1(8);   //only expect 8 byte response
              sendSocks4Connect();
              break;

            case firewallSocks4a:
              iSocket.a1(8);   //only expect 8 byte response
              sendSocks4aConnect();
              break;

            case firewallSocks5:
              socksState = socksAwaitAuthMethod;   //await authentication response
              iSocket.a1(2);           //await 2 byte response
              sendSocks5Greeting();
              break;
          }
        }
        catch (ips62c24l ae)
        {
          s(ae);

          if (_bWaitForState == true)
          {
            iState = stateIdle;
          }

          try
          {
            iSocket.dv(false, false);
          }
          catch (ips62c24l) {}
        }
      }
    }
    
    /// <summary>
    /// Receives data from iSocket and does nothing once base.a is set. While connected, data goes
    /// to m for the parent, or, while bufferRemote is null, is captured into it and further
    /// delivery is turned off. Before that, data feeds explicit SSL negotiation or the proxy
    /// handshake.
    /// </summary>
    internal void ee(byte[] source, bool delimited)
    {
      if (base.a != null)
      {
        return;
      }

      if (iState == stateConnected)
      {
        if (bufferRemote == null)
        {
          bufferRemote = base.q.ah(source);
          h(false);
        }
        else
        {
          m(source, delimited);
        }
      }
      else
      {
        try
        {
          if (iSSLStartState == sslStartNegotiating)
          {
            // bufferPtr lets h hand back bytes to send; they go out before completeConnection,
            // which runs startSSL when h reports the exchange done.
            byte[][] bufferPtr = new byte[][] {null};
            bool handled = h(source, delimited, bufferPtr);
            if (bufferPtr[0] != null)
            {
              iSocket.ac(bufferPtr[0]);
            }
            if (handled) 
            {
              completeConnection();
            }
            return;
          }

          switch (iFirewallType)
          {
            case firewallNone:
              // With no proxy, data can arrive before completeConnection marks the connection
              // open. The loop calls ips62c24g.a(s, 100) while iSocket.bt() returns the same
              // object and no disconnect has begun, and it delivers the data through ee again once
              // iState becomes connected.
              object pending = iSocket.bt();
              while (pending == (Object) iSocket.bt() && iState != stateDisconnecting)
              {
                j2cs.ips62c24g.a(((ips62c24bf)this).s, 100);
                if (iState == stateConnected)
                {
                  ee(source, delimited);
                  break;
                }
              }
              break;

            case firewallTunnel:
              processTunnelResponse(source, delimited);
              break;

            case firewallSocks4:
            case firewallSocks4a:
              processSocks4Response(source, delimited);
              break;

            case firewallSocks5:
              processSocks5Response(source, delimited);
              break;
          }
        }
        catch (ips62c24l e)
        {
          s(e);
          
          if (_bWaitForState)
          {
            iState = stateIdle;
          }

          try
          {
            iSocket.dv(false, false);
          }
          catch (ips62c24l) {}
        }
      }
    }

    /// <summary>
    /// A close while still connecting is reported to q as a failed connect, with a new ips62c24l
    /// when base.a is null; a later close is reported as a disconnect through n. Nothing is
    /// reported when already idle.
    /// </summary>
    internal void o(ips62c24l e)
    {
      if (e != null)
      {
        s(e);
      }
      
      if (iState == stateConnecting)
      {
        q((base.a == null) ? new ips62c24l() : base.a);
      }
      else if (iState != stateIdle)
      {
        n(base.a);
      }
    }

    internal void m(ips62c24l e)
    {
      // Forwarded to p only while connected; p dereferences e, so it must not be null.
      if (iState == stateConnected)
      {
        p(e);
      }
    }

    internal void df()
    {
      if (iState == stateConnected)
      {
        o();
      }
    }

    /// <summary>
    /// Default used during explicit SSL negotiation: the first data piece counts as finishing the
    /// exchange, and nothing is sent back. It is virtual, so a subclass may replace it.
    /// </summary>
    internal virtual bool h(byte[] data, bool delimited, byte[][] reOpenSendData)
    {
      return true;
    }

    /// <summary>
    /// Returns true at once when iSocket.je.a() is true or when the waiting object is already an
    /// ips62c24ay. Otherwise it wraps the waiting object in an ips62c24ay, installs it in iSocket,
    /// starts it with syncDelegate, and loops on dl until eg sets sslStartDone. The result tells
    /// whether the holder is still iSocket's waiting object, with an ips62c24aq unwrapped first.
    /// </summary>
    private bool startSSL(bool blocking)
    {
      j2cs.ips62c24g.d(((ips62c24bf)this).s);
      try
      {
        if (iSocket.je != null && iSocket.je.a())
        {
          return true;
        }
        iState = stateConnecting;
        ips62c24b4 pAstWait = iSocket.bt();
        if (pAstWait is ips62c24ay)
        {
          return true;
        }
        if (sslOwner == null)
        {
          sslOwner = this;
        }
        ips62c24ay pHolder = new ips62c24ay(pAstWait, sslOwner, this, ((ips62c24bf)this).s);
        
        pHolder.u((ips62c24v) new ips62c24aw(this));

        if (dj())
        {
          pHolder.q(this);
        }

        iSocket.dw(pHolder);
        
        try 
        {
          pHolder.r(null, syncDelegate, pHolder);
        }
        catch (Exception exc)
        {
          throw new ips62c24l(exc);
        }

        // Only non-blocking calls time out, with error 201 once ips62c24f.a has advanced past
        // 20000 from the start; completeConnection always passes true.
        long startTime = blocking ? 0L : j2cs.ips62c24f.a();
        while (iSSLStartState != sslStartDone)
        {
          if (!blocking && j2cs.ips62c24f.a() - startTime > 20000L)
          {
            throw new ips62c24l(201);
          }
          dl();
        }

        // A failure reported meanwhile leaves iState idle; otherwise the connection is marked open
        // here.
        iState = (iState != stateIdle) ? stateConnected : stateIdle;

        Object objectWaiting = iSocket.bt();

        if (objectWaiting is ips62c24aq)
        {
          objectWaiting = ((ips62c24aq)objectWaiting).a;
        }

        return ( (Object) pHolder ==  objectWaiting);
      }
      finally
      {
        j2cs.ips62c24g.c(((ips62c24bf)this).s);
      }
    }

    /// <summary>
    /// SSL completion callback: the holder in AsyncState finishes the operation through its own s,
    /// and an exception is passed to this object's s wrapped in ips62c24l. eg then uses base.a to
    /// install the SSL layer or close the connection.
    /// </summary>
    private void socketReady(IAsyncResult pAst)
    {
      j2cs.ips62c24g.d(((ips62c24bf)this).s);
      try
      {
        ips62c24ay pTunnel = (ips62c24ay) pAst.AsyncState;
        Object pAttached = ((ips62c24b4) pTunnel).b;

        try
        {
          ((ips62c24b4) pTunnel).s(pAst);
        }
        catch (Exception e)
        {
          s(new ips62c24l(e));
        }
        
        eg(base.a, pAttached, pTunnel);
        j2cs.ips62c24g.b(((ips62c24bf)this).s);
      }
      finally
      {
        j2cs.ips62c24g.c(((ips62c24bf)this).s);
      }
    }

    /// <summary>
    /// Runs once the plain or proxied connection is ready. On success, line handling gets _bEOL and
    /// iMaxLineLength, q(null) marks the connection open and reading follows bAcceptData. An error
    /// is reported through q and closes the socket.
    /// </summary>
    private void completeConnection()
    {
      em(ips62c24a.d("Plain connection status"), null);

      try 
      {
        iSocket.c(false);
        bool success = true;

        switch (iSSLSocketMode)
        {
          case SSLModeNone: 
            break;
          
          case SSLModeImplicit: 
            success = startSSL(true);
            break;
          
          case SSLModeExplicit: 
            switch (iSSLStartState)
            {
              // Explicit mode with no SSL request yet opens a plain connection.
              case sslStartNone: 
                break;
              
              // The first call after a request switches to negotiating, sets delimiter
              // ips62c24bf.fv and returns with reads on, so ee can feed h; the call made after h
              // finishes then runs startSSL.
              case sslStartRequested:
                iSSLStartState = sslStartNegotiating;
                iSocket.ad(ips62c24bf.fv);
                iSocket.c(true);
                return;
              
              case sslStartNegotiating:
                success = startSSL(true);
                break;
            }
            break;
        }

        if (success)
        {
          iSocket.aa(_bEOL, iMaxLineLength, iSocket.bu());
          q(null);
          iSocket.c(bAcceptData);
        }
      }
      catch (ips62c24l e)
      {
        s(e);
        q(e);

        try
        {
          iSocket.dv(false, false);
        }
        catch (ips62c24l) {}
      }
    }

    /// <summary>
    /// Calls ips62c24g.b on s, then waits in steps of ips62c24g.a(s, 100) until eventSync.c() is
    /// true or base.a holds an exception.
    /// </summary>
    internal void cv()
    {
      j2cs.ips62c24g.b(((ips62c24bf)this).s);
      while (base.a == null && !eventSync.c()) 
      {
        j2cs.ips62c24g.a(((ips62c24bf)this).s, 100);
      }
    }

    internal override void a6()
    {
      j2cs.ips62c24g.d(((ips62c24bf)this).s);
      try
      {
        // After the base step, disconnects without waiting and ignores ips62c24l failures.
        base.a6();

        try
        {
          dv(false, false);
        }
        catch (ips62c24l) {}
      }
      finally
      {
        j2cs.ips62c24g.c(((ips62c24bf)this).s);
      }
    }

    internal override void bk(bool throwable)
    {
      base.bk(throwable);
      // Releases the held certificate context after the base step.
      bb(null);
    }

    /* Sync events */
    internal void aw(ips62c24a description)
    {
      // Dispatch pattern shared by eo, eg, q and n: off the thread in base.f, the event goes to
      // eventSync and cv waits; on that thread, or when base.f is null, it runs directly.
      if ((base.f != null) && (Thread.CurrentThread != base.f))
      {
        eventSync.h(description);
        cv();
      }
      else
      {
        a7(description);
      }
    }

    public virtual void a7(ips62c24a description)
    {
      if ((_plainSocketHandler != null))
      {
        _plainSocketHandler.a7(description);
      }
    }

    internal void eo(byte[] data, ips62c24a description, ips62c24a a, ips62c24a b, bool[] accept)
    {
      if ((base.f != null) && (Thread.CurrentThread != base.f))
      {
        eventSync.g(data, description, a, b, accept);
        cv();
      }
      else
      {
        fireServerAuthentication(data, ips62c24a.l(description), ips62c24a.l(a), ips62c24a.l(b), accept);
      }
    }

    private void fireServerAuthentication(byte[] data, String description, String a, String b, bool[] accept)
    {
      // accept[0] is shared with the handler: a matching certificate is pre-accepted, the handler
      // in a8 may change that, and only an accepted certificate is stored, with b as its status.
      if (accept[0] == false && _bAcceptServerCert.Length > 0)
      {
        accept[0] = (ips62c24p.q(_bAcceptServerCert, data) || ips62c24p.q(_bAcceptServerCert, bAcceptAnyCert));
      }

      a8(data, ips62c24a.d(description), ips62c24a.d(a), ips62c24a.d(b), accept);

      if (accept[0])
      {
        setServerCert(data);
        setServerCertStatus(ips62c24a.d(b));
      }
    }

    public virtual void a8(byte[] certEncoded, ips62c24a description, ips62c24a a, ips62c24a b, bool[] accept)
    {
      if (_plainSocketHandler != null)
      {
        _plainSocketHandler.a8(certEncoded, description, a, b, accept);
      }
    }

    internal void eg(ips62c24l e, Object ssl, Object pHolder)
    {
      if ((base.f != null) && (Thread.CurrentThread != base.f))
      {
        eventSync.f(e, ssl, pHolder);
        cv();
      }
      else
      {
        // Returns early when iSocket.bs() is not the object attached to the holder. Without an
        // error the holder is installed into iSocket; with an error the connection is closed. Both
        // paths set sslStartDone, ending startSSL's wait.
        if (iSocket.bs() != ssl)
        {
          return;
        }

        if (e != null)
        {
          s(e);
        }

        em(ips62c24a.d("SSL connection status"), base.a);
        
        if (base.a == null)
        {
          ips62c24b4 pHandle = (ips62c24b4) pHolder;
          iSocket.az(pHandle, false);
          iSocket.bm(pHandle);
          iSocket.jw = true;
          iSocket.by();
        }
        else
        {
          try
          {
            dv(false, false);
          }
          catch (ips62c24l) {}
        }
        
        iSSLStartState = sslStartDone;
      }
    }
        
    public void em(ips62c24a description, ips62c24l e)
    {
      // Goes through eventSync only when hf13FireConnectionStatusFromMainThread was set; it
      // reports code 0 and "OK" on success, or the exception's code and text.
      if (_bStatusFromMainThread && (base.f != null) && (Thread.CurrentThread != base.f))
      {
        eventSync.e(description, e);
        cv();
      }
      else if (e == null)
      {
        i(description, 0, ips62c24a.d("OK"), ips62c24bf.d);
      }
      else
      {
        i(description, e.b(), e.al(), ips62c24bf.d);
      }
    }

    public virtual void q(ips62c24l e)
    {
      if ((base.f != null) && (Thread.CurrentThread != base.f))
      {
        eventSync.a(e);
        cv();
      }
      else
      {
        // On the event thread, an error sets idle and success sets connected; either one changes
        // iState from connecting and ends dv's wait loop before the parent is told through j.
        iState = (e != null) ? stateIdle : stateConnected;
        if (e != null) 
        {
          j(e.b(), e.al());
        }
        else
        {
          j(0, ips62c24a.d("OK"));
        }
      }
    }

    public virtual void n(ips62c24l e)
    {
      if ((base.f != null) && (Thread.CurrentThread != base.f))
      {
        eventSync.b(e);
        cv();
      }
      else
      {
        // On the event thread, sets idle before the parent hears of the disconnect through k.
        iState = stateIdle;
        if (e != null)
        {
          k(e.b(), e.al());
        }
        else
        {
          k(0, ips62c24a.d("OK"));
        }
      }
    }

    public virtual void j(int a, ips62c24a description)
    {
      // Parent notifications forward to _parentControl when the constructor received one and do
      // nothing otherwise.
      if (_parentControl != null)
      {
        _parentControl.n(a, description);
      }
    }

    public virtual void i(ips62c24a connectionEvent, int statusCode, ips62c24a description, ips62c24a eventParams)
    {
      if (_parentControl != null)
      {
        _parentControl.n(connectionEvent, statusCode, description);
      }
    }

    public virtual void m(byte[] b, bool a)
    {
      if (_parentControl != null)
      {
        _parentControl.n(b, a);
      }
    }

    public virtual void n(int a, byte[] v)
    {
    }
    
    public virtual void p(ips62c24l e)
    {
      if (_parentControl != null)
      {
        _parentControl.p(e.b(), e.al());
      }
    }

    public virtual void o()
    {
      if (_parentControl != null)
      {
        _parentControl.n();
      }
    }

    public virtual void k(int a, ips62c24a description)
    {
      if (_parentControl != null)
      {
        _parentControl.o(a, description);
      }
    }
  }
}
