' Registers a sale with a remote SOAP service and hands the reply back to the caller. Callers set
' the seller ids, the certificate source and the amounts through properties, then call Trzba or
' one of its shortcuts. Trzba builds the header, data and control-code objects, signs a
' pipe-joined text with the certificate's RSA key, sends it through eetSer and unpacks the reply
' into fields that read-only properties expose. Setting any certificate source marks the key for
' reload, and the next signing loads it into _rsa256 and eetSer. HTTPS runs through a Rebex
' HttpRequestCreator, and Trzba, Crypto and InitCertificate share one lock.
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports System.Xml.Serialization
Imports GARMERIA.WebReference
Imports System.Reflection
Imports System.Globalization
Imports Rebex.Net
Imports Rebex
Imports System.Net

Namespace GARMERIA
Public Class EETXP
    ''' <summary>
    ''' The upper year is the current year, but never below 2019. The constructor later adds a
    ''' prefix, an edition tag and the OS name.
    ''' </summary>
    Private _version As String = "ver. 13.00 (c) 2016-" & Math.Max(2019, Year(Now)).ToString & " GARMERIA"
    Private _os As String = "OS: "
    Private _eetVer As String = "3.1"

    Private _IDProvoz As Integer = 1, _idpokl As String = "", _Overeni As Boolean = False
    ''' <summary>
    ''' Set in the constructor from whether the OS full name contains "Windows 10".
    ''' </summary>
    Private _JeTo10 = False
    ''' <summary>
    ''' Sent as rezim. In the QR string a value of 0 gives the digit "0", and any other value gives
    ''' "1".
    ''' </summary>
    Private _Rezim As Integer = 0
    ''' <summary>
    ''' Timeout in milliseconds, copied to eetSer in the constructor. The TimeOut setter raises any
    ''' value below 2000 to 2000.
    ''' </summary>
    Private _TimeOut As Integer = 5000
    Private _DIC As String = "", _DICzast As String = ""
    Private _CertCesta As String, _CertHeslo As String, _CertName As String

    Private _EETin As String = "", _EETout As String = ""
    Private _EEToutOff As DateTimeOffset
    Private _EETinOff As DateTimeOffset
    ''' <summary>
    ''' Results of the last Trzba or Crypto call. They stay as they are until the next call
    ''' overwrites them, and each failure branch of Trzba clears them.
    ''' </summary>
    Private _FIK As String = "", _PKPPlain As String = "", _Varovani As String = "", _Duvera As String = "",
            _BKP As String = "",
            _pkp As String = "",
            _UUID As String,
            _certb64 As String,
            _QRstr As String = ""
    Private _TLSVer = "1.2 + 1.3"

    'proměnné pro načtení odpovědi
    Private eetSer As New EETService
    ''' <summary>
    ''' Receives the response body from OdeslaniTrzby. Trzba casts it to the rejection type or the
    ''' confirmation type, depending on dat_odmitSpecified in the returned header.
    ''' </summary>
    Private Objekt = New Object
    Private _oHL As OdpovedHlavickaType
    Private _oPol As OdpovedPotvrzeniType
    Private _oCH As OdpovedChybaType
    Private _ChText As String
    Private _oVar() As OdpovedVarovaniType

    'částky
    Private _Zakl_DPH0 As String = 0,
       _Zakl_DPH1 As String = 0,
       _DPH1 As String = 0,
       _Zakl_DPH2 As String = 0,
       _DPH2 As String = 0,
       _Zakl_DPH3 As String = 0,
       _DPH3 As String = 0,
       _Pou_DPH1 As String = 0,
       _Pou_DPH2 As String = 0,
       _Pou_DPH3 As String = 0,
       _Cest_DPH As String = 0,
       _Urc_Cerp As String = 0,
       _Cerp_Zuct As String = 0
    ''' <summary>
    ''' _rsa256 gets the certificate's private-key parameters in InitCertificateSync and signs with
    ''' SHA256. _sha1Obj hashes that signature to build the BKP.
    ''' </summary>
    Private _rsa256 As New RSACryptoServiceProvider
    Private _sha1Obj As New SHA1CryptoServiceProvider
    ''' <summary>
    ''' _PoprCrypto True means the certificate must be loaded before the next signing. It starts
    ''' True and every certificate setter sets it again. _Vysl holds 0 on success, -1 on timeout, -2
    ''' on a communication error, -3 on a signing failure, or the server's error code.
    ''' </summary>
    Private _PoprCrypto As Boolean = True, _Vysl As Integer = 0, _Exception As Exception
    Private _CertExp As String = ""
    Private _CertByte() As Byte = Nothing
    Private _DTtoOffset As Boolean = False
    ''' <summary>
    ''' Taken by InitCertificate, Crypto and Trzba. InitCertificateSync and CryptoSync expect the
    ''' caller to hold it already.
    ''' </summary>
    Private ReadOnly _locker As New Locker()
    Private _storeLocation As CertStoreLocation = CertStoreLocation.Both

    Public ReadOnly Property Ver As String
        Get
            Return _version
        End Get
    End Property

    Public ReadOnly Property TLSVer As String
        Get
            Return _TLSVer
        End Get
    End Property

    Public ReadOnly Property GetUUID As String
        Get
            Return Guid.NewGuid.ToString
        End Get
    End Property

    ''' <summary>
    ''' Parses Datum with CDate in the current culture and formats it with its UTC offset. Only the
    ''' formatting sits in the Try, so text that CDate cannot parse raises out of the getter.
    ''' </summary>
    Public ReadOnly Property ToOffset(Datum As String) As String
        Get
            Dim dt As Date = CDate(Datum)
            Dim s As String = ""
            Try
                s = dt.ToString("yyyy-MM-ddTHH:mm:sszzz")
            Catch
            End Try
            Return s
        End Get
    End Property

    ''' <summary>
    ''' Loads the certificate first if a reload is pending. If loading fails, the getter returns the
    ''' error message with CR/LF removed instead of the expiration text, and records the exception.
    ''' </summary>
    Public ReadOnly Property CertExpiration As String
        Get
            If _PoprCrypto Then
                Try
                    InitCertificate()
                Catch ex As Exception
                    _Exception = ex
                    _ChText = ex.Message.Replace(vbCrLf, "")
                    Return _ChText
                End Try
            End If
            Return _CertExp

        End Get
    End Property

    ''' <summary>
    ''' Returns the full text of the last recorded exception. Before any exception is recorded,
    ''' ToString on Nothing throws and the getter returns "".
    ''' </summary>
    Public ReadOnly Property [Exception]() As String
        Get
            Try
                Return _Exception.ToString
            Catch
                Return ""
            End Try
        End Get
    End Property

    Public ReadOnly Property EETVer As String
        Get
            Return _eetVer
        End Get
    End Property

    Public ReadOnly Property Vysl As Integer
        Get
            Return _Vysl
        End Get
    End Property

    Public ReadOnly Property UUID As String
        Get
            Return _UUID
        End Get
    End Property

    Public ReadOnly Property Pkp As String
        Get
            Return _pkp
        End Get
    End Property

    Public ReadOnly Property Bkp As String
        Get
            Return _BKP
        End Get
    End Property

    Public ReadOnly Property QRString As String
        Get
            Return _QRstr
        End Get
    End Property

    ''' <summary>
    ''' Base64 of the certificate's raw DER bytes, loading it first if needed. Unlike
    ''' CertExpiration, loading errors propagate to the caller.
    ''' </summary>
    Public ReadOnly Property PubKey As String
        Get
            If _PoprCrypto Then
                InitCertificate()
            End If
            Return _certb64
        End Get
    End Property

    Public ReadOnly Property oHlav() As OdpovedHlavickaType
        Get
            Return _oHL
        End Get
    End Property
    Public ReadOnly Property oChyba() As OdpovedChybaType
        Get
            Return _oCH
        End Get
    End Property
    Public ReadOnly Property oVar() As OdpovedVarovaniType()
        Get
            Return _oVar
        End Get
    End Property

    Public ReadOnly Property Chyba_Text As String
        Get
            Return _ChText
        End Get
    End Property

    Public ReadOnly Property oPolo() As OdpovedPotvrzeniType
        Get
            Return _oPol
        End Get
    End Property

    Public Property TimeOut() As Integer
        Get
            Return _TimeOut
        End Get
        Set(ByVal Value As Integer)
            ' For example, 500 becomes 2000. The value is also pushed to eetSer at once, so it
            ' applies to the next request.
            _TimeOut = Math.Max(2000, Value)
            eetSer.Timeout = _TimeOut
        End Set
    End Property

    Public Property DIC() As String
        Get
            Return _DIC
        End Get
        Set(ByVal Value As String)
            _DIC = Value
        End Set
    End Property

    Public Property DICZast() As String
        Get
            Return _DICzast
        End Get
        Set(ByVal Value As String)
            _DICzast = Value
        End Set
    End Property

    Public Property DateToOffset() As Boolean
        Get
            Return _DTtoOffset
        End Get
        Set(ByVal lValue As Boolean)
            _DTtoOffset = lValue
        End Set
    End Property

    ''' <summary>
    ''' Setting any certificate source (bytes, store name, path or password) marks the key for
    ''' reload. InitCertificateSync chooses the store name first, then the bytes, then the file
    ''' path.
    ''' </summary>
    Public WriteOnly Property CertByte() As Byte()

        Set(ByVal Value As Byte())
            _CertByte = Value
            _PoprCrypto = True
        End Set
    End Property

    Public Property CertFrName() As String
        Get
            Return _CertName
        End Get
        Set(ByVal Sb As String)
            _CertName = Sb
            _PoprCrypto = True
        End Set
    End Property

    Public Property CertSb() As String
        Get
            Return _CertCesta
        End Get
        Set(ByVal Sb As String)
            _CertCesta = Sb
            _PoprCrypto = True
        End Set
    End Property

    Public Property CertHeslo() As String
        Get
            Return _CertHeslo
        End Get
        Set(ByVal Sb As String)
            _CertHeslo = Sb
            _PoprCrypto = True
        End Set
    End Property

    ''' <summary>
    ''' Exposed as a string, but the value must convert with CInt or the setter throws.
    ''' </summary>
    Public Property IDProvoz() As String
        Get
            Return _IDProvoz
        End Get
        Set(ByVal Value As String)
            _IDProvoz = CInt(Value)
        End Set
    End Property

    Public Property IDPokl() As String
        Get
            Return _idpokl
        End Get
        Set(ByVal Value As String)
            _idpokl = Value
        End Set
    End Property

    Public Property Rezim() As Integer
        Get
            Return _Rezim
        End Get
        Set(ByVal Sb As Integer)
            _Rezim = Sb
        End Set
    End Property

    Public Property Overeni() As Boolean
        Get
            Return _Overeni
        End Get
        Set(ByVal Sb As Boolean)
            _Overeni = Sb
        End Set
    End Property

    Public ReadOnly Property EETin() As String 'formát datumu na vstupu v režimu kontroly
        Get
            Return _EETin
        End Get
    End Property

    Public ReadOnly Property EETout() As String 'formát datumu na odpovědi
        Get
            Return _EETout
        End Get
    End Property

    Public ReadOnly Property EEToutOff() As String
        Get
            Return _EEToutOff.ToString("yyyy-MM-ddTHH:mm:sszzz")
        End Get
    End Property

    Public ReadOnly Property EETinOff() As String
        Get
            Return _EETinOff.ToString("yyyy-MM-ddTHH:mm:sszzz")
        End Get
    End Property

    Public ReadOnly Property PKPPlain() As String
        Get
            Return _PKPPlain
        End Get
    End Property

    Public ReadOnly Property Fik() As String
        Get
            Return _FIK
        End Get
    End Property

    ''' <summary>
    ''' The amount properties keep their values in String fields, which convert to and from Decimal
    ''' on access. Trzba_kr and Trzba_kr_string send these stored values, and SetT_ can set them by
    ''' name.
    ''' </summary>
    Public Property T_Zakl_DPH0() As Decimal
        Get
            Return _Zakl_DPH0
        End Get
        Set(ByVal Sb As Decimal)
            _Zakl_DPH0 = Sb
        End Set
    End Property
    Public Property T_Zakl_DPH1() As Decimal
        Get
            Return _Zakl_DPH1
        End Get
        Set(ByVal Sb As Decimal)
            _Zakl_DPH1 = Sb
        End Set
    End Property
    Public Property T_Zakl_DPH2() As Decimal
        Get
            Return _Zakl_DPH2
        End Get
        Set(ByVal Sb As Decimal)
            _Zakl_DPH2 = Sb
        End Set
    End Property
    Public Property T_Zakl_DPH3() As Decimal
        Get
            Return _Zakl_DPH3
        End Get
        Set(ByVal Sb As Decimal)
            _Zakl_DPH3 = Sb
        End Set
    End Property

    Public Property T_DPH1() As Decimal
        Get
            Return _DPH1
        End Get
        Set(ByVal Sb As Decimal)
            _DPH1 = Sb
        End Set
    End Property
    Public Property T_DPH2() As Decimal
        Get
            Return _DPH2
        End Get
        Set(ByVal Sb As Decimal)
            _DPH2 = Sb
        End Set
    End Property
    Public Property T_DPH3() As Decimal
        Get
            Return _DPH3
        End Get
        Set(ByVal Sb As Decimal)
            _DPH3 = Sb
        End Set
    End Property

    Public Property T_Pou_DPH1() As Decimal
        Get
            Return _Pou_DPH1
        End Get
        Set(ByVal value As Decimal)
            _Pou_DPH1 = value
        End Set
    End Property
    Public Property T_Pou_DPH2() As Decimal
        Get
            Return _Pou_DPH2
        End Get
        Set(ByVal value As Decimal)
            _Pou_DPH2 = value
        End Set
    End Property
    Public Property T_Pou_DPH3() As Decimal
        Get
            Return _Pou_DPH3
        End Get
        Set(ByVal value As Decimal)
            _Pou_DPH3 = value
        End Set
    End Property
    Public Property T_Cest_DPH() As Decimal
        Get
            Return _Cest_DPH
        End Get
        Set(ByVal value As Decimal)
            _Cest_DPH = value
        End Set
    End Property
    Public Property T_Urc_Cerp() As Decimal
        Get
            Return _Urc_Cerp
        End Get
        Set(ByVal value As Decimal)
            _Urc_Cerp = value
        End Set
    End Property

    Public Property T_Cerp_Zuct() As Decimal
        Get
            Return _Cerp_Zuct
        End Get
        Set(ByVal value As Decimal)
            _Cerp_Zuct = value
        End Set
    End Property

    ''' <summary>
    ''' Reads or replaces the endpoint URL of the SOAP client directly.
    ''' </summary>
    Public Property SetURL() As String
        Get
            Return eetSer.Url
        End Get
        Set(ByVal value As String)
            eetSer.Url = value
        End Set
    End Property

    ''' <summary>
    ''' Nastavuje úložiště, ze kterého se načítají certifikáty, pokud se certifikáty načítají z úložiště.
    ''' </summary>
    Public Property StoreLocation As CertStoreLocation
        Get
            Return _storeLocation
        End Get
        Set(value As CertStoreLocation)
            _storeLocation = value
        End Set
    End Property

    ''' <summary>
    ''' Cachování certifikátů.
    ''' </summary>
    Public Property CertificateCacheTimeout As Integer
        Get
            ' CacheTimeout is read and written on the CertificateValidator type, not on
            ' _certValidator, so changing it here affects every instance.
            Return CertificateValidator.CacheTimeout
        End Get
        Set(value As Integer)
            CertificateValidator.CacheTimeout = value
        End Set
    End Property

    ''' <summary>
    ''' Carries the TLS, proxy, logging and validation settings for all HTTPS traffic of this
    ''' object.
    ''' </summary>
    Private ReadOnly creator As New HttpRequestCreator
    Private ReadOnly _certValidator As New CertificateValidator


    ''' <summary>
    ''' The order of steps matters here. Elliptic-curve support is registered with Rebex, the TLS
    ''' versions and log writer are set, and then the creator is either attached only to eetSer
    ''' (stand-alone) or registered as the WebRequest factory. Last, the validation event is sent to
    ''' _certValidator.
    ''' </summary>
    Public Sub New()
        _version = "EET.dll (XP+) " & _version
        Rebex.Security.Cryptography.AsymmetricKeyAlgorithm.Register(AddressOf Rebex.Security.Cryptography.EllipticCurveAlgorithm.Create)

        eetSer.Timeout = _TimeOut
        _oVar = Nothing

        _os &= My.Computer.Info.OSFullName

        ' SslAllowedVersions must be set before Register is called
        creator.Settings.SslAllowedVersions = TlsVersion.TLS12 Or TlsVersion.TLS13

        If Config.LogOn Then
            creator.LogWriter = New Rebex.FileLogWriter(Config.GetLogPath, Config.GetLogLevel)
        End If

        If Config.StandAlone Then
            eetSer.WebRequestCreator = creator
            LogXP("StandAlone.")
        Else
            creator.Register()
            LogXP("WebRequest factory.")
        End If

        If Config.AcceptAllRequests Then
            creator.Settings.SslAcceptAllCertificates = True ' NOTE: Pro run-time použití vůbec není doporučeno. Použité pouze pro debug účely.
        End If

        ' Making sure that we perform certificate validation based on our settings.
        AddHandler creator.ValidatingCertificate,
            Sub(s, e) _certValidator.Validate(e)

        _version &= " - Full"
        _version &= ", " & _os

        ' True when the OS name read above mentions Windows 10.
        _JeTo10 = _os.Contains("Windows 10")
    End Sub

    ''' <summary>
    ''' Writes at Debug level under the source "EET". It does nothing unless the constructor
    ''' attached a log writer because logging was on.
    ''' </summary>
    Private Sub LogXP(message As String)
        Dim writer = creator.LogWriter
        If writer IsNot Nothing Then
            writer.Write(LogLevel.Debug, Nothing, 0, "EET", message)
        End If
    End Sub

    ''' <summary>
    ''' An empty host leaves the proxy untouched. A port of 0 or less keeps the creator's default
    ''' port. Credentials are set only when a user name is given, and the password may then be
    ''' empty.
    ''' </summary>
    Public Sub SetProxy(proxyHost As String, proxyPort As Integer, proxyUser As String, proxyPwd As String)
        If Not String.IsNullOrEmpty(proxyHost) Then
            creator.Proxy.Host = proxyHost
            creator.Proxy.ProxyType = ProxyType.HttpConnect
            If proxyPort > 0 Then
                creator.Proxy.Port = proxyPort
            End If
            If Not String.IsNullOrEmpty(proxyUser) Then
                creator.Proxy.Password = proxyPwd
                creator.Proxy.UserName = proxyUser
            End If
        End If
    End Sub

    ''' <summary>
    ''' Takes the shared lock for callers outside it, such as the CertExpiration and PubKey getters.
    ''' </summary>
    Private Sub InitCertificate()
        Using (_locker.GetLock())
            InitCertificateSync()
        End Using
    End Sub

    Private Sub InitCertificateSync()
        ' Throws only when none of the three sources is usable. That means no store name, no bytes
        ' with a password, and no path with a password. For example, bytes set without a password
        ' and no path leads to this throw.
        If (String.IsNullOrEmpty(_CertName) And (_CertByte Is Nothing OrElse _CertHeslo Is Nothing) And
            (String.IsNullOrEmpty(_CertCesta) OrElse _CertHeslo Is Nothing)) Then

            Throw New InvalidOperationException("Certificate credentials (e.g. path/password) is not set.")
        End If

        Dim cert As X509Certificate2
        ' A non-empty store name wins even when bytes or a path are also set. The store location
        ' is passed to all three loaders.
        If _CertName <> "" Then
            cert = CertificateLoader.FromStore(_CertName, _storeLocation)
        Else
            If _CertByte IsNot Nothing Then
                cert = CertificateLoader.FromBytes(_CertByte, _CertHeslo, _storeLocation)
            Else
                cert = CertificateLoader.FromFile(_CertCesta, _CertHeslo, _storeLocation)
            End If
        End If

        Try
            ' The private key must be an RSACryptoServiceProvider that can export its private
            ' parameters. Any other key fails the cast or the export and is rethrown as "Bad
            ' certificate." with the cause attached.
            Dim rsapr As RSACryptoServiceProvider = CType(cert.PrivateKey, RSACryptoServiceProvider)
            _rsa256.ImportParameters(rsapr.ExportParameters(True)) 'soukromý klíč
        Catch ex As Exception
            _Exception = ex
            Throw New Exception("Bad certificate.", ex)
        End Try

        _certb64 = Convert.ToBase64String(cert.RawData)
        _CertExp = cert.GetExpirationDateString

        ' The SOAP layer signs the message with the same certificate whose key signs the PKP.
        eetSer.SigningCertificate = cert

        ' Cleared only after every step succeeds, so a failed load leaves the reload pending for
        ' the next call.
        _PoprCrypto = False
    End Sub

    ''' <summary>
    ''' Walks the InnerException chain and appends each message after " -&gt; ", unless the text
    ''' already contains it. For example, the chain "A", "A", "B" gives "A -&gt; B".
    ''' </summary>
    Private Function GetExceptionMessage(ex As Exception) As String
        Dim exMessage = ex.Message

        While ex.InnerException IsNot Nothing
            ex = ex.InnerException
            If Not exMessage.Contains(ex.Message) Then
                exMessage += " -> " + ex.Message
            End If
        End While

        Return exMessage
    End Function

    ''' <summary>
    ''' Public entry point for signing. It returns "0" on success or the error message, and it sets
    ''' BKP and PKP as side effects.
    ''' </summary>
    Public Function Crypto(lData As String) As String
        Using (_locker.GetLock())
            Return CryptoSync(lData)
        End Using
    End Function

    ''' <summary>
    ''' Expects the lock to be held. It signs the UTF-8 bytes with RSA/SHA256 (that signature in
    ''' base64 is the PKP), then hashes the signature with SHA1 to form the BKP. On failure it
    ''' clears BKP, PKP and the QR string and returns the message without CR/LF.
    ''' </summary>
    Private Function CryptoSync(lData As String) As String
        Try
            If _PoprCrypto Then
                InitCertificateSync()
            End If

            Dim data() As Byte = System.Text.Encoding.UTF8.GetBytes(lData)
            Dim signature() As Byte = _rsa256.SignData(data, "SHA256") 'podpis
            Dim hex As String = ""

            For Each b As Byte In _sha1Obj.ComputeHash(signature) 'v SHA1
                hex &= b.ToString("x2")
            Next

            ' The SHA1 hash is 20 bytes, which is 40 lowercase hex characters, split into five
            ' groups of eight joined by hyphens. For example, "0123456789abcdef..." starts
            ' "01234567-89abcdef-".
            _BKP = Left(hex, 8) & "-" & hex.Substring(8, 8) & "-" & hex.Substring(16, 8) & "-" & hex.Substring(24, 8) & "-" & hex.Substring(32, 8)

            _pkp = Convert.ToBase64String(signature)
        Catch ex As Exception
            _Exception = ex
            _BKP = ""
            _pkp = ""
            _QRstr = ""
            Return ex.Message.Replace(vbCrLf, "")
        End Try

        Return "0"
    End Function

    ''' <summary>
    ''' Finds a public instance property by name, ignoring case. A comma becomes a dot, so "12,50"
    ''' parses invariantly as 12.50. OVERENI and DATETOOFFSET parse as Boolean and every other name
    ''' as Decimal. An unknown name, a non-Decimal target or bad text is caught and returns -1.
    ''' </summary>
    Public Function SetT_(Prop As String, Hodnota As String) As Integer
        Dim p As PropertyInfo = Me.GetType.GetProperty(Prop, BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase), Chyb As Integer = 0
        Hodnota = Hodnota.Replace(",", ".")
        Try
            If Prop.ToUpper = "OVERENI" Or Prop.ToUpper = "DATETOOFFSET" Then p.SetValue(Me, Boolean.Parse(Hodnota), Nothing) Else p.SetValue(Me, Decimal.Parse(Hodnota, Globalization.CultureInfo.InvariantCulture), Nothing)
        Catch ex As Exception
            _Exception = ex
            Chyb = -1
        End Try
        Return Chyb
    End Function

    ''' <summary>
    ''' Decides by substring. "1.2+1.3" contains both digits and allows both versions. "1.3" has no
    ''' "2" and gives TLS 1.3 only. Anything else, including "", gives TLS 1.2.
    ''' </summary>
    Public Sub SetTLS(TlsVer As String)
        If TlsVer.Contains("2") And TlsVer.Contains("3") Then
            creator.Settings.SslAllowedVersions = TlsVersion.TLS12 Or TlsVersion.TLS13
            _TLSVer = "1.2 + 1.3"
        ElseIf TlsVer.Contains("3") Then
            creator.Settings.SslAllowedVersions = TlsVersion.TLS13
            _TLSVer = "1.3"
        Else
            creator.Settings.SslAllowedVersions = TlsVersion.TLS12
            _TLSVer = "1.2"
        End If
    End Sub

    ''' <summary>
    ''' Trzba_kr sends the stored amounts, so call this between sales to keep one sale's amounts
    ''' from carrying into the next.
    ''' </summary>
    Public Sub VynulDane()
        _Zakl_DPH0 = 0
        _Zakl_DPH1 = 0
        _DPH1 = 0
        _Zakl_DPH2 = 0
        _DPH2 = 0
        _Zakl_DPH3 = 0
        _DPH3 = 0
        _Pou_DPH1 = 0
        _Pou_DPH2 = 0
        _Pou_DPH3 = 0
        _Cest_DPH = 0
        _Urc_Cerp = 0
        _Cerp_Zuct = 0
    End Sub

    ''' <summary>
    ''' Number of warnings from the last reply, or 0 when there were none.
    ''' </summary>
    Public Function VarovaniLen() As Integer
        If IsNothing(_oVar) Then
            Return 0
        Else
            Return _oVar.Length
        End If
    End Function

    ''' <summary>
    ''' Returns 0 when there are no warnings and -1 for an index outside the array.
    ''' </summary>
    Public Function VarovaniKod(I As Integer) As Integer
        If IsNothing(_oVar) Then
            Return 0
        ElseIf I < 0 Or I >= _oVar.Length Then
            Return -1
        Else
            Return _oVar(I).kod_varov
        End If
    End Function

    ''' <summary>
    ''' Returns "" when there are no warnings and a message for an index out of range. Otherwise it
    ''' returns the first text node of that warning.
    ''' </summary>
    Public Function VarovaniText(I As Integer) As String
        If IsNothing(_oVar) Then
            Return ""
        ElseIf I < 0 Or I >= _oVar.Length Then
            Return "Dll: Index pole mimo rozsah."
        Else
            Return _oVar(I).Text(0).ToString
        End If

    End Function

    ''' <summary>
    ''' Short form of Trzba that takes every amount except the total from the fields set through the
    ''' T_ properties.
    ''' </summary>
    Public Function Trzba_kr(luuid As String, prvni As Boolean, CisDokl As String, DatDokl As String, DatPosl As String, Celkem As Decimal) As String
        Return Trzba(luuid, prvni, CisDokl, DatDokl, DatPosl, Celkem, _Zakl_DPH0, _Zakl_DPH1, _DPH1, _Zakl_DPH2, _DPH2, _Zakl_DPH3, _DPH3, _Pou_DPH1, _Pou_DPH2, _Pou_DPH3, _Cest_DPH, _Urc_Cerp, _Cerp_Zuct)
    End Function

    ''' <summary>
    ''' A comma becomes a dot before invariant parsing, so "1234,5" reads as 1234.5. Text with both
    ''' a thousands separator and a decimal separator, such as "1.234,50", fails to parse and throws
    ''' before Trzba runs.
    ''' </summary>
    Public Function Trzba_kr_string(luuid As String, prvni As Boolean, CisDokl As String, DatDokl As String, DatPosl As String, Celkem As String) As String
        Celkem = Celkem.Replace(",", ".") 'pro regionální settings
        Return Trzba(luuid, prvni, CisDokl, DatDokl, DatPosl, Decimal.Parse(Celkem, Globalization.CultureInfo.InvariantCulture), _Zakl_DPH0, _Zakl_DPH1, _DPH1, _Zakl_DPH2, _DPH2, _Zakl_DPH3, _DPH3, _Pou_DPH1, _Pou_DPH2, _Pou_DPH3, _Cest_DPH, _Urc_Cerp, _Cerp_Zuct)
    End Function

    ''' <summary>
    ''' Pomocná metoda pro uložení QR kódu.
    ''' </summary>
    Public Sub QRFile(lRozmer As String, Sb As String)
        Using wc As New System.Net.WebClient
            ' Does nothing without a QR string or a size. Only "&" is escaped before the text goes
            ' into the chart URL, and the image is saved to the path Sb.
            If _QRstr = "" Or lRozmer = "" Then Exit Sub
            wc.DownloadFile(My.Settings.QRChartUrl & "?cht=qr&chs=" & lRozmer & "&chl=" & _QRstr.Replace("&", "%26"), Sb)
        End Using
    End Sub

    ''' <summary>
    ''' Builds and sends one sale record under the shared lock. The result code, FIK, error text,
    ''' warnings and trust flag are left in fields, and a summary string is returned. The result is
    ''' one of a signing failure, a communication error, a timeout, a rejection or a success.
    ''' </summary>
    Public Function Trzba(luuid As String, prvni As Boolean, CisDokl As String, DatDokl As String, DatPosl As String,
                Celkem As Decimal, lZakl_DPH0 As Decimal, lZakl_DPH1 As Decimal, lDPH1 As Decimal, lZakl_DPH2 As Decimal, lDPH2 As Decimal, lZakl_DPH3 As Decimal, lDPH3 As Decimal,
                lPou_DPH1 As Decimal, lPou_DPH2 As Decimal, lPou_DPH3 As Decimal, lCest_DPH As Decimal, lUrc_Cerp As Decimal, lCerp_Zuct As Decimal) As String

        Using (_locker.GetLock())
            Dim tH As New TrzbaHlavickaType
            Dim tD As New TrzbaDataType
            Dim tK As New TrzbaKontrolniKodyType
            Dim lvar() As OdpovedVarovaniType

            Dim lIsTimeOut = False, lVysl = 0, cryptoResult = ""
            Dim dat As Date
            Dim lDatDokl As DateTimeOffset
            LogXP("Entering Trzba.")

            ' An empty DatDokl means the current time. In both branches the value ends as a local
            ' Date, and lDatDokl takes the machine's UTC offset from it.
            If String.IsNullOrEmpty(DatDokl) Then
                dat = Now.ToString("yyyy-MM-ddTHH:mm:sszzz")
            Else
                If _DTtoOffset Then
                    dat = CDate(DatDokl).ToString("yyyy-MM-ddTHH:mm:sszzz")
                Else
                    dat = CDate(DatDokl)
                End If
            End If
            lDatDokl = dat

            ' A blank uuid gets a new GUID. The value used is kept in _UUID, so the caller can
            ' read it and resend with prvni False.
            luuid = Trim(luuid)
            If luuid = "" Then luuid = Guid.NewGuid.ToString
            _UUID = luuid

            With tH
                .prvni_zaslani = prvni
                .uuid_zpravy = luuid
                ' The sending time is now unless DatPosl is given. It is then copied to EETin and
                ' EETinOff.
                If String.IsNullOrEmpty(DatPosl) Then
                    .dat_odesl = Now.ToString("yyyy-MM-ddTHH:mm:sszzz")
                Else
                    If _DTtoOffset Then
                        Dim datOdesl = CDate(DatPosl)
                        .dat_odesl = datOdesl.ToString("yyyy-MM-ddTHH:mm:sszzz")
                    Else
                        .dat_odesl = CDate(DatPosl)
                    End If

                End If
                _EETin = .dat_odesl
                _EETinOff = .dat_odesl
                ' With XmlSerializer's Specified pattern, the overeni element is written only when
                ' Overeni is True.
                .overeni = Overeni
                .overeniSpecified = Overeni
            End With

            With tD
                .id_provoz = IDProvoz
                .id_pokl = _idpokl
                .dic_popl = _DIC
                ' An empty DICzast is sent as Nothing, so that element is left out.
                .dic_poverujiciho = IIf(String.IsNullOrEmpty(_DICzast), Nothing, _DICzast)
                .porad_cis = CisDokl
                .dat_trzby = lDatDokl.ToString("yyyy-MM-ddTHH:mm:sszzz")
                .rezim = _Rezim
                ' Every amount is formatted as "F2" in the invariant culture. For example, 1234.5
                ' gives "1234.50", whatever the regional settings.
                .celk_trzba = Celkem.ToString("F2", Globalization.CultureInfo.InvariantCulture).Trim
                .zakl_dan1 = lZakl_DPH1.ToString("F2", Globalization.CultureInfo.InvariantCulture).Trim
                .zakl_dan2 = lZakl_DPH2.ToString("F2", Globalization.CultureInfo.InvariantCulture).Trim
                .zakl_dan3 = lZakl_DPH3.ToString("F2", Globalization.CultureInfo.InvariantCulture).Trim
                .zakl_nepodl_dph = lZakl_DPH0.ToString("F2", Globalization.CultureInfo.InvariantCulture).Trim
                .dan1 = lDPH1.ToString("F2", Globalization.CultureInfo.InvariantCulture).Trim
                .dan2 = lDPH2.ToString("F2", Globalization.CultureInfo.InvariantCulture).Trim
                .dan3 = lDPH3.ToString("F2", Globalization.CultureInfo.InvariantCulture).Trim
                .pouzit_zboz1 = lPou_DPH1.ToString("F2", Globalization.CultureInfo.InvariantCulture).Trim
                .pouzit_zboz2 = lPou_DPH2.ToString("F2", Globalization.CultureInfo.InvariantCulture).Trim
                .pouzit_zboz3 = lPou_DPH3.ToString("F2", Globalization.CultureInfo.InvariantCulture).Trim
                .cest_sluz = lCest_DPH.ToString("F2", Globalization.CultureInfo.InvariantCulture).Trim
                .urceno_cerp_zuct = lUrc_Cerp.ToString("F2", Globalization.CultureInfo.InvariantCulture).Trim
                .cerp_zuct = lCerp_Zuct.ToString("F2", Globalization.CultureInfo.InvariantCulture).Trim

                ' Each Specified flag is True only for a non-zero amount, so zero amounts are left
                ' out of the XML. celk_trzba has no flag set here.
                .zakl_dan1Specified = lZakl_DPH1 <> 0
                .dan3Specified = lDPH3 <> 0
                .dan2Specified = lDPH2 <> 0
                .dan1Specified = lDPH1 <> 0

                .zakl_dan2Specified = lZakl_DPH2 <> 0
                .zakl_dan3Specified = lZakl_DPH3 <> 0
                .zakl_nepodl_dphSpecified = lZakl_DPH0 <> 0
                .pouzit_zboz1Specified = lPou_DPH1 <> 0
                .pouzit_zboz2Specified = lPou_DPH2 <> 0
                .cest_sluzSpecified = lCest_DPH <> 0
                .pouzit_zboz3Specified = lPou_DPH3 <> 0
                .urceno_cerp_zuctSpecified = lUrc_Cerp <> 0
                .cerp_zuctSpecified = lCerp_Zuct <> 0
            End With

            ' Built from the same values and formats as tD: the "|" separator, field order, offset
            ' date format and two-decimal invariant amount. This keeps the signed text in line
            ' with the record sent.
            _PKPPlain = _DIC & "|" & IDProvoz & "|" & _idpokl & "|" & CisDokl & "|" & lDatDokl.ToString("yyyy-MM-ddTHH:mm:sszzz") & "|" & Celkem.ToString("F2", Globalization.CultureInfo.InvariantCulture).Trim
            ' The QR string and header are cleared before signing, so no branch can leave values
            ' from an earlier sale.
            _QRstr = ""
            _oHL = Nothing
            ' Calls the Sync variant because this method already holds the lock. Any non-"0"
            ' result is a signing failure.
            cryptoResult = CryptoSync(PKPPlain)
            If cryptoResult <> "0" Then
                lVysl = 1
            Else


                With tK
                    .bkp = New BkpElementType
                    .pkp = New PkpElementType
                    .pkp.Text = New String(0) {_pkp}
                    .bkp.Text = New String(0) {_BKP}
                End With

                Try
                    ' Cleared before each send, so the debug XML and the trust flag describe this
                    ' request only.
                    eetSer.SoapDO.Clear()

                    LogXP("Calling OdeslaniTrzby.")
                    _oHL = eetSer.OdeslaniTrzby(tH, tD, tK, Objekt, lvar)
                    LogXP("Return from OdeslaniTrzby.")

                Catch ex As Exception ' gen. exception
                    _Exception = ex
                    ' A timeout or a cancelled request counts as a timeout (-1). Any other
                    ' exception is a communication error (-2), and its inner messages are chained.
                    Dim webExc = TryCast(ex, WebException)
                    If (webExc IsNot Nothing AndAlso (webExc.Status = WebExceptionStatus.Timeout OrElse
                        webExc.Status = WebExceptionStatus.RequestCanceled)) Then

                        lIsTimeOut = True
                    Else
                        lVysl = 2
                        _ChText = "Communication error: " & GetExceptionMessage(ex)
                    End If
                End Try
            End If

            ' The branches are checked in priority order: signing failure (-3, with the signing
            ' error text), communication error (-2), timeout (-1), server rejection, then success.
            If lVysl = 1 Then 'sign 
                _oPol = Nothing
                _oCH = Nothing
                _oVar = Nothing
                _Varovani = ""
                _FIK = ""
                _Duvera = ""
                _EETout = ""
                _EEToutOff = Nothing
                _Vysl = -3
                _ChText = cryptoResult

            ElseIf lVysl = 2 Then 'komunikace
                _oPol = Nothing
                _oCH = Nothing
                _oVar = Nothing
                _Varovani = ""
                _FIK = ""
                _Duvera = ""
                _EETout = ""
                _EEToutOff = Nothing
                _Vysl = -2

            ElseIf lIsTimeOut Then 'timeout
                _oPol = Nothing
                _oCH = Nothing
                _oVar = Nothing
                _ChText = "Timeout"
                _Varovani = ""
                _FIK = ""
                _Duvera = ""
                _EETout = ""
                _EEToutOff = Nothing
                _Vysl = -1

            ElseIf _oHL.dat_odmitSpecified Then 'V envelope
                ' On rejection, Objekt holds the error body. _Vysl takes the server's error code
                ' and the first error text becomes Chyba_Text. Warnings are joined with ", ", and
                ' FIK stays empty.
                _oCH = CType(Objekt, OdpovedChybaType)
                _oPol = Nothing
                _ChText = _oCH.Text(0)
                _FIK = ""
                _Duvera = IIf(ResponseTrusted, "Ano", "Ne")
                _Varovani = ""
                _EETout = ""
                _EEToutOff = Nothing
                _Vysl = _oCH.kod
                _oVar = lvar
                If _oVar IsNot Nothing Then
                    For I = 0 To _oVar.Length - 1
                        _Varovani = _Varovani + IIf(_Varovani.Length > 0, ", ", "") + _oVar(I).Text(0).ToString
                    Next
                End If

            Else 'Success
                ' On success, Objekt holds the confirmation carrying the FIK. The QR string is
                ' built only on this path.
                _oPol = CType(Objekt, OdpovedPotvrzeniType)
                _oCH = Nothing
                _oVar = lvar
                _FIK = _oPol.fik
                ' QR payload: a space, "21", a mode digit (0 for Rezim 0, otherwise 1), the sale
                ' time as yyMMddHHmm, the first two BKP groups read as hex and written as 10-digit
                ' decimals, then 100 times the amount as a whole number. A group "0000ffff"
                ' becomes "0000065535"; the largest, "ffffffff", is 4294967295 and fills all 10
                ' digits. Substring(9, 8) skips the hyphen after the first group.
                _QRstr = " 21" + IIf(_Rezim = 0, "0", "1") + lDatDokl.ToString("yyMMddHHmm") +
                    Convert.ToInt64(Left(_BKP, 8), 16).ToString.PadLeft(10, "0"c) + Convert.ToInt64(_BKP.Substring(9, 8), 16).ToString.PadLeft(10, "0"c) + Decimal.Round(100 * Celkem).ToString.Replace(".", "").Replace(",", "").Trim

                ' "Ano" or "Ne", depending on whether the SOAP layer trusted the signature on the
                ' response. The receipt time is copied to both EETout and EEToutOff.
                _Duvera = IIf(ResponseTrusted, "Ano", "Ne")
                _EEToutOff = _oHL.dat_prij
                _EETout = _oHL.dat_prij
                _Varovani = ""
                If _oVar IsNot Nothing Then
                    For I = 0 To _oVar.Length - 1
                        _Varovani = _Varovani + IIf(_Varovani.Length > 0, ", ", "") + _oVar(I).Text(0).ToString
                    Next
                End If
                _ChText = ""
                _Vysl = 0
            End If

            ' The same shape is returned on every path. On failure FIK and Důvěryhodnost are empty
            ' and Chyba carries the reason, except after a communication error, where
            ' Důvěryhodnost still holds its previous value.
            Dim Vystup As String = String.Format("FIK: {0}, Chyba: {1}, Varování: {2}, Důvěryhodnost: {3}", _FIK, _ChText, _Varovani, _Duvera)
            LogXP("Leaving Trzba.")
            Return Vystup
        End Using
    End Function

    ''' <summary>
    ''' The certificate that signed the last response, as reported by the SOAP layer.
    ''' </summary>
    Private ReadOnly Property SoapCertificate As X509Certificate2
        Get
            Return eetSer.SoapDO.ResponseCertificate
        End Get
    End Property

    ''' <summary>
    ''' Describes only the most recent response, because SoapDO is cleared before each send.
    ''' </summary>
    Public ReadOnly Property ResponseTrusted As Boolean
        Get
            Return eetSer.SoapDO.ResponseTrusted
        End Get
    End Property

#Region "Ladící vlastnosti a metody"

    ''' <summary>
    ''' The request XML of the last call before signing. The next two properties give the signed
    ''' request and the raw response.
    ''' </summary>
    Public ReadOnly Property Zprava As String
        Get
            Return eetSer.SoapDO.RequestXml
        End Get
    End Property

    Public ReadOnly Property ZpravaPodepsana As String
        Get
            Return eetSer.SoapDO.RequestXmlSigned
        End Get
    End Property

    Public ReadOnly Property Odpoved As String
        Get
            Return eetSer.SoapDO.ResponseXml
        End Get
    End Property


#End Region

End Class
End Namespace
