' Builds a sale record, signs it with an RSA certificate, sends it through a SOAP client and keeps
' the reply for the caller. Callers set identity, certificate and tax amounts through properties,
' then call Trzba or one of its short forms. Trzba builds header, data and control-code objects,
' has CryptoSync compute the signature (PKP) and its SHA-1 digest (BKP), sends them, and stores
' the outcome in fields read back through properties such as Vysl, Fik, Chyba_Text and QRString.
' The certificate is loaded lazily: setting any certificate property raises _PoprCrypto, and the
' next signing, PubKey or CertExpiration read reloads it. Loading, signing and sending run under
' _locker, and within this class the Sync variants are only reached while it is held.
Imports GARMERIA.WebReference
Imports Microsoft.VisualBasic.FileIO
Imports System.Net
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web.Services.Protocols

Namespace GARMERIA
''' <summary>
''' All request and reply state lives in instance fields, so the result properties describe the most
''' recent Trzba call on this instance; they are read without taking the lock.
''' </summary>
Public Class EET10
	'Version 11.87 added StoreLocation properties to define X509 certificate store location
	Private _version As String = "ver. 11.87 (c) 2016-2019 GARMERIA"
	''' <summary>
	''' New appends the full OS name here, and the Windows 10 test that gates Trzba reads this text.
	''' </summary>
	Private _os As String = "OS: "
	Private _eetVer As String = "3.1"

	'Hodnoty musí nastavit uživatel aplikace:
	Private _IDProvoz As Integer = 1
	Private _idpokl As String = ""
	Private _Overeni As Boolean = False 'overeni
	''' <summary>
	''' Holds the Boolean from the OS name test in New; when it is False, Trzba returns at once with
	''' Vysl = -4.
	''' </summary>
	Private _JeTo10 As Object = False
	Private _Rezim As Integer = 0
	''' <summary>
	''' Milliseconds; New copies it into the service, and the TimeOut setter updates both.
	''' </summary>
	Private _TimeOut As Integer = 5000
	Private _DIC As String = ""
	Private _DICzast As String = ""
	Private _CertCesta As String
	Private _CertHeslo As String
	Private _CertName As String

	Public ReadOnly Property Ver() As String
		Get
			Return _version
		End Get
	End Property
	''' <summary>
	''' Each read yields a new random GUID; Trzba makes one the same way when it is given a blank
	''' uuid.
	''' </summary>
	Public ReadOnly Property GetUUID() As String
		Get
			Return Guid.NewGuid.ToString
		End Get
	End Property

	Default Public ReadOnly Property ToOffset(ByVal Datum As String) As String
		Get
			' CDate parses with the current culture and sits outside the Try, so an unparsable
			' Datum throws to the caller; only the formatting is guarded.
			Dim llDatum As Date = CDate(Datum)
			Dim lRetVal As String = ""

			Try
				lRetVal = llDatum.ToString("yyyy-MM-ddTHH:mm:sszzz")
			Catch
			End Try

			Return lRetVal
		End Get
	End Property
	''' <summary>
	''' When a pending certificate load fails, this returns the error message in place of an expiry
	''' date and also leaves that text in Chyba_Text.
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
	Public ReadOnly Property Exception As String
		Get
			Try
				' _Exception stays Nothing until something fails, so this ToString throws and the
				' Catch turns it into an empty string.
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
	''' Base64 of the certificate's raw data, loading the certificate first if a certificate
	''' property changed.
	''' </summary>
	Public ReadOnly Property PubKey As String
		Get
			If _PoprCrypto Then InitCertificate()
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
	Public ReadOnly Property Chyba_Text() As String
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
		Set(ByVal value As Integer)
			' Values below 2000 are raised: setting 500 stores and applies 2000.
			_TimeOut = Math.Max(2000, value)
			eetSer.Timeout = _TimeOut
		End Set
	End Property
	Public Property DIC() As String
		Get
			Return _DIC
		End Get
		Set(ByVal value As String)
			_DIC = value
		End Set
	End Property

	Public Property DICZast() As String
		Get
			Return _DICzast
		End Get
		Set(ByVal value As String)
			_DICzast = value
		End Set
	End Property
	Public Property DateToOffset As Boolean
		Get
			Return _DTtoOffset
		End Get
		Set(ByVal value As Boolean)
			_DTtoOffset = value
		End Set
	End Property

	''' <summary>
	''' This and the other three certificate setters only mark the certificate stale, so they can be
	''' set in any order; loading waits for the next use.
	''' </summary>
	Public WriteOnly Property CertByte() As Byte()
		Set(ByVal value As Byte())
			_CertByte = value
			_PoprCrypto = True
		End Set
	End Property
	Public Property CertFrName() As String
		Get
			Return _CertName
		End Get
		Set(ByVal value As String)
			_CertName = value
			_PoprCrypto = True
		End Set
	End Property
	Public Property CertSb() As String
		Get
			Return _CertCesta
		End Get
		Set(ByVal value As String)
			_CertCesta = value
			_PoprCrypto = True
		End Set
	End Property
	Public Property CertHeslo() As String
		Get
			Return _CertHeslo
		End Get
		Set(ByVal value As String)
			_CertHeslo = value
			_PoprCrypto = True
		End Set
	End Property
	''' <summary>
	''' The setter stores the value through CInt, so non-numeric text throws; the getter returns the
	''' Integer widened back to a string.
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
		Set(ByVal value As String)
			_idpokl = value
		End Set
	End Property
	Public Property Rezim() As Integer
		Get
			Return _Rezim
		End Get
		Set(ByVal value As Integer)
			_Rezim = value
		End Set
	End Property
	Public Property Overeni() As Boolean
		Get
			Return _Overeni
		End Get
		Set(ByVal value As Boolean)
			_Overeni = value
		End Set
	End Property
	Public ReadOnly Property EETin() As String
		Get
			Return _EETin
		End Get
	End Property
	Public ReadOnly Property EETout() As String
		Get
			Return _EETout
		End Get
	End Property
	Public ReadOnly Property EEToutOff() As String
		Get
			' After a failed or rejected call the field is reset to Nothing, which formats as the
			' minimum DateTimeOffset rather than an empty string.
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

	'Výnosy celkem jsou rozdělené dle sazeb DPH:
	Private _Zakl_DPH0 As String = 0 'Částka nepodléhající DPH
	''' <summary>
	''' The amounts are kept as strings; the T_ properties convert them with CStr and CDec under the
	''' current culture, and Trzba_kr passes them to Trzba's Decimal parameters, which converts them
	''' back.
	''' </summary>
	Private _Zakl_DPH1 As String = 0 'Základ základní
	Private _DPH1 As String = 0 'DPH základní
	Private _Zakl_DPH2 As String = 0 'Základ daně první snížené
	Private _DPH2 As String = 0 'DPH první snížená
	Private _Zakl_DPH3 As String = 0 'Základ daně druhé snížené
	Private _DPH3 As String = 0 'DPH druhá snížená
	Private _Pou_DPH1 As String = 0 'Použití zboží nebo poskytnuté službz s DPH v základní sazsbě
	Private _Pou_DPH2 As String = 0 'Použití zboží nebo poskytnuté služby z první sníženým
	Private _Pou_DPH3 As String = 0 'Použití zboží nebo poskytnuté služby s druhou sníženou
	Private _Cest_DPH As String = 0 'Cestovní služba
	Private _Urc_Cerp As String = 0 'Určeno k následnému čerpání nebo zúčtování
	Private _Cerp_Zuct As String = 0 'Následné čerpání nebo zúčtování

	''' <summary>
	''' Receives the certificate's private key parameters in InitCertificateSync; CryptoSync signs
	''' with this object, not with the certificate.
	''' </summary>
	Private _rsa256 As New RSACryptoServiceProvider
	Private _sha1Obj As New SHA1CryptoServiceProvider
	''' <summary>
	''' Starts True so the first signing, PubKey or CertExpiration read loads the certificate.
	''' </summary>
	Private _PoprCrypto As Boolean = True
	Private _Vysl As Integer = 0

	Private _Exception As Exception
	Private _CertExp As String = ""
	Private _CertByte As Byte() = Nothing
	Private _DTtoOffset As Boolean = False
	''' <summary>
	''' Shared by InitCertificate, Crypto and Trzba; each acquisition is scoped by a Using block.
	''' </summary>
	Private ReadOnly _locker As New Locker
	Public Property T_Zakl_DPH0() As Decimal
		Get
			Return CDec(_Zakl_DPH0)
		End Get
		Set(ByVal value As Decimal)
			' Example: setting 12.5 stores "12.5" under the current culture's decimal separator,
			' and the getter reads it back with the same culture.
			_Zakl_DPH0 = CStr(value)
		End Set
	End Property
	Public Property T_Zakl_DPH1() As Decimal
		Get
			Return CDec(_Zakl_DPH1)
		End Get
		Set(ByVal value As Decimal)
			_Zakl_DPH1 = CStr(value)
		End Set
	End Property
	Public Property T_Zakl_DPH2() As Decimal
		Get
			Return CDec(_Zakl_DPH2)
		End Get
		Set(ByVal value As Decimal)
			_Zakl_DPH2 = CStr(value)
		End Set
	End Property
	Public Property T_Zakl_DPH3() As Decimal
		Get
			Return CDec(_Zakl_DPH3)
		End Get
		Set(ByVal value As Decimal)
			_Zakl_DPH3 = CStr(value)
		End Set
	End Property
	Public Property T_DPH1() As Decimal
		Get
			Return CDec(_DPH1)
		End Get
		Set(ByVal value As Decimal)
			_DPH1 = CStr(value)
		End Set
	End Property
	Public Property T_DPH2() As Decimal
		Get
			Return CDec(_DPH2)
		End Get
		Set(ByVal value As Decimal)
			_DPH2 = CStr(value)
		End Set
	End Property
	Public Property T_DPH3() As Decimal
		Get
			Return CDec(_DPH3)
		End Get
		Set(ByVal value As Decimal)
			_DPH3 = CStr(value)
		End Set
	End Property
	Public Property T_Pou_DPH1() As Decimal
		Get
			Return CDec(_Pou_DPH1)
		End Get
		Set(ByVal value As Decimal)
			_Pou_DPH1 = CStr(value)
		End Set
	End Property
	Public Property T_Pou_DPH2() As Decimal
		Get
			Return CDec(_Pou_DPH2)
		End Get
		Set(ByVal value As Decimal)
			_Pou_DPH2 = CStr(value)
		End Set
	End Property
	Public Property T_Pou_DPH3() As Decimal
		Get
			Return CDec(_Pou_DPH3)
		End Get
		Set(ByVal value As Decimal)
			_Pou_DPH3 = CStr(value)
		End Set
	End Property
	Public Property T_Cest_DPH() As Decimal
		Get
			Return CDec(_Cest_DPH)
		End Get
		Set(ByVal value As Decimal)
			_Cest_DPH = CStr(value)
		End Set
	End Property
	Public Property T_Urc_Cerp() As Decimal
		Get
			Return CDec(_Urc_Cerp)
		End Get
		Set(ByVal value As Decimal)
			_Urc_Cerp = CStr(value)
		End Set
	End Property
	Public Property T_Cerp_Zuct() As Decimal
		Get
			Return CDec(_Cerp_Zuct)
		End Get
		Set(ByVal value As Decimal)
			_Cerp_Zuct = CStr(value)
		End Set
	End Property
	Private Property SetURL() As String
		Get
			Return eetSer.Url
		End Get
		Set(ByVal value As String)
			eetSer.Url = value
		End Set
	End Property

	''' <summary>
	''' Passed to CertificateLoader for all three certificate sources: store name, byte array and
	''' file.
	''' </summary>
	Public Property StoreLocation As CertStoreLocation = CertStoreLocation.Both

	Private ReadOnly Property SoapCertificate() As System.Security.Cryptography.X509Certificates.X509Certificate2
		Get
			Return eetSer.SoapDO.ResponseCertificate
		End Get
	End Property
	Public ReadOnly Property ResponseTrusted() As Boolean
		Get
			' Read from the SOAP helper after a call; Trzba turns it into "Ano" or "Ne" for the
			' summary.
			Return eetSer.SoapDO.ResponseTrusted
		End Get
	End Property
	Public ReadOnly Property Zprava() As String
		Get
			Return eetSer.SoapDO.RequestXml
		End Get
	End Property
	Public ReadOnly Property ZpravaPodepsana() As String
		Get
			Return eetSer.SoapDO.RequestXmlSigned
		End Get
	End Property
	Public ReadOnly Property Odpoved() As String
		Get
			Return eetSer.SoapDO.ResponseXml
		End Get
	End Property

	Private eetSer As New EETService

	''' <summary>
	''' Filled by OdeslaniTrzby with either a confirmation or an error object; Trzba picks the cast
	''' by the header's dat_odmitSpecified flag.
	''' </summary>
	Private Objekt As Object = New Object
	Private _oHL As OdpovedHlavickaType

	Private _oPol As OdpovedPotvrzeniType
	Private _oCH As OdpovedChybaType
	Private _ChText As String
	Private _oVar() As OdpovedVarovaniType
	Private _Varovani As String = ""
	Private _Duvera As String = ""
	Private _FIK As String = ""
	Private _BKP As String = ""
	Private _pkp As String = ""
	Private _UUID As String
	Private _certb64 As String
	Private _PKPPlain As String = ""
	Private _EETin As String = ""
	Private _EETinOff As DateTimeOffset
	Private _EETout As String = ""
	Private _EEToutOff As DateTimeOffset
	Private _QRstr As String = ""
	Private Sub LogXP(ByVal message As String)
		' Use this for debug XP
	End Sub
	''' <summary>
	''' Setting ServicePointManager.SecurityProtocol to TLS 1.2 applies to the whole process, not
	''' only to this client.
	''' </summary>
	Public Sub New()
		eetSer.Timeout = _TimeOut
		_oVar = Nothing
		_os += My.Computer.Info.OSFullName
		ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12

		Me._version = "EET10.dll (10) " & Me._version
		'Updated 11.8.7.0 Complete new release SHA256.
		Me._version &= " - Demo"

		Me._version = Me._version & ", " & Me._os
		Me._JeTo10 = Me._os.Contains("Windows 10")
	End Sub

	''' <summary>
	''' An empty host leaves the current proxy in place, and credentials are set on whatever proxy
	''' is current, so a host must be given in this or an earlier call.
	''' </summary>
	Public Sub SetProxy(proxyHost As String, proxyPort As Integer, proxyUser As String, proxyPwd As String)
		If Not String.IsNullOrEmpty(proxyHost) Then
			If proxyPort > 0 Then
				eetSer.Proxy = New WebProxy(proxyHost, proxyPort)
			Else
				eetSer.Proxy = New WebProxy(proxyHost)
			End If
		End If

		If Not String.IsNullOrEmpty(proxyUser) Then
			eetSer.Proxy.Credentials = New NetworkCredential(proxyUser, proxyPwd)
		End If
	End Sub

	Private Sub InitCertificate()
		Using _locker.GetLock
			InitCertificateSync()
		End Using
	End Sub

	''' <summary>
	''' The guard throws only when there is no store name, no byte array with a password, and no
	''' path with a password. A store name wins over bytes, and bytes win over a file path.
	''' _PoprCrypto is cleared only at the end, so a failed load is retried on next use.
	''' </summary>
	Private Sub InitCertificateSync()
		If (String.IsNullOrEmpty(_CertName) And _
			(_CertByte Is Nothing OrElse _CertHeslo Is Nothing) And _
			(String.IsNullOrEmpty(_CertCesta) OrElse _CertHeslo Is Nothing)) Then
			Throw New InvalidOperationException("Certificate credentials (e.g. path/password) is not set.")
		End If

		Dim cert As System.Security.Cryptography.X509Certificates.X509Certificate2

		If _CertName <> "" Then
			cert = CertificateLoader.FromStore(_CertName, _storeLocation)
		ElseIf _CertByte IsNot Nothing Then
			cert = CertificateLoader.FromBytes(_CertByte, _CertHeslo, _storeLocation)
		Else
			cert = CertificateLoader.FromFile(_CertCesta, _CertHeslo, _storeLocation)
		End If

		Try
			' The cast and the export with private parameters fail for keys of another type or
			' ones that can't be exported; both cases surface as "Bad certificate." with the cause
			' kept as the inner exception.
			Dim pk As RSACryptoServiceProvider = cert.PrivateKey
			_rsa256.ImportParameters(pk.ExportParameters(True))
		Catch ex As Exception
			_Exception = ex
			Throw New Exception("Bad certificate.", ex)
		End Try

		_certb64 = Convert.ToBase64String(cert.RawData)
		_CertExp = cert.GetExpirationDateString()

		eetSer.SigningCertificate = cert
		_PoprCrypto = False

	End Sub
	''' <summary>
	''' Walks the inner-exception chain and skips any message already in the text. Example: "A"
	''' wrapping "B" wrapping "A" gives "A -&gt; B".
	''' </summary>
	Private Function GetExceptionMessage(ByVal ex As Exception) As String
		Dim lRetval As String = ex.Message
		While ex.InnerException IsNot Nothing
			ex = ex.InnerException
			If Not lRetval.Contains(ex.Message) Then
				lRetval &= " -> " & ex.Message
			End If
		End While
		Return lRetval
	End Function
	Private Function Crypto(ByVal lData As String) As String
		Using _locker.GetLock
			Return CryptoSync(lData)
		End Using
	End Function
	''' <summary>
	''' Returns "0" on success or the error message with line breaks removed; Trzba tests for "0",
	''' so no error text may be exactly that string. BKP and PKP are stored in fields rather than
	''' returned.
	''' </summary>
	Private Function CryptoSync(ByVal lData As String) As String

		Try
			'Ak vlastnosti nie su nastavene
			If _PoprCrypto Then InitCertificateSync()

			'Vypocet BKP kodu
			Dim data As Byte() = Encoding.UTF8.GetBytes(lData)

			' RSACryptoServiceProvider.SignData with "SHA256" produces a PKCS#1 v1.5 signature
			' over the UTF-8 bytes of the PKP plaintext.
			Dim signature As Byte() = _rsa256.SignData(data, "SHA256")

			' The SHA-1 digest is taken over the signature, not over the plaintext.
			Dim hash1 As Byte() = _sha1Obj.ComputeHash(signature)

			'Computes the hex value for each byte in the hash value, and add this value to a string
			Dim hash1s As String = ""
			For Each b In hash1
				hash1s += b.ToString("x2")
			Next

			' SHA-1 gives 20 bytes, or 40 lowercase hex characters, which are cut into five groups
			' of 8 joined by dashes, 44 characters in all.
			_BKP = Left(hash1s, 8) & "-" & hash1s.Substring(8, 8) & "-" & hash1s.Substring(16, 8) & "-" & hash1s.Substring(24, 8) & "-" & hash1s.Substring(32, 8)
			_pkp = Convert.ToBase64String(signature)

		Catch ex As Exception
			' BKP, PKP and the QR text are cleared, so a failed signing doesn't leave codes from
			' an earlier sale.
			_Exception = ex

			_BKP = ""
			_pkp = ""
			_QRstr = ""
			Return ex.Message.Replace(vbCrLf, "")
		End Try
		Return "0"
	End Function
	''' <summary>
	''' Sets a public property by name, ignoring case. Commas become dots before an invariant parse,
	''' so "12,50" sets 12.50. Overeni and DateToOffset are parsed as Boolean. An unknown name
	''' leaves lprop Nothing, so SetValue throws inside the Try and the result is -1, with the
	''' exception kept in _Exception.
	''' </summary>
	Public Function SetT_(ByVal Prop As String, ByVal Hodnota As String) As Integer
		Dim lRetVal As Integer = 0
		Dim lprop As PropertyInfo = Me.GetType().GetProperty(Prop, System.Reflection.BindingFlags.IgnoreCase Or System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public)

		Hodnota = Hodnota.Replace(",", ".")
		Try
			If Prop.ToUpper = "OVERENI" Or Prop.ToUpper = "DATETOOFFSET" Then
				lprop.SetValue(Me, Boolean.Parse(Hodnota), Nothing)
			Else
				lprop.SetValue(Me, Decimal.Parse(Hodnota, System.Globalization.CultureInfo.InvariantCulture), Nothing)
			End If
		Catch ex As Exception
			_Exception = ex
			lRetVal = -1
		End Try

		Return lRetVal
	End Function

	''' <summary>
	''' Each zero is stored as the string "0", the same as the initial field values.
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
	''' Counts the warnings from the last reply; 0 when there were none.
	''' </summary>
	Public Function VarovaniLen() As Integer
		If IsNothing(_oVar) Then Return 0
		Return _oVar.Length
	End Function
	Public Function VarovaniKod(I As Integer) As Integer
		If IsNothing(_oVar) Then Return 0
		' An index outside the array gives -1; with no warnings at all the result is 0.
		If I < 0 Or I >= _oVar.Length Then Return -1
		Return _oVar(I).kod_varov
	End Function
	Public Function VarovaniText(I As Integer) As String
		If IsNothing(_oVar) Then Return ""
		If I < 0 Or I >= _oVar.Length Then Return "Dll: Index pole mimo rozsah."
		' Returns only the first text fragment of the warning.
		Return _oVar(I).Text(0).ToString
	End Function
	'Konstantní vlastnosti nastavit před voláním
	Public Function Trzba_kr(ByVal luuid As String, ByVal prvni As Boolean, ByVal CisDokl As String, ByVal DatDokl As String, ByVal DatPosl As String, ByVal Celkem As Decimal) As String
		' The stored amounts are the string fields, converted to Decimal here under the current
		' culture.
		Return Trzba(luuid, prvni, CisDokl, DatDokl, DatPosl, Celkem, _Zakl_DPH0, _Zakl_DPH1, _DPH1, _Zakl_DPH2, _DPH2, _Zakl_DPH3, _DPH3, _Pou_DPH1, _Pou_DPH2, _Pou_DPH3, _Cest_DPH, _Urc_Cerp, _Cerp_Zuct)
	End Function
	Public Function Trzba_kr_string(ByVal luuid As String, ByVal prvni As Boolean, ByVal CisDokl As String, ByVal DatDokl As String, ByVal DatPosl As String, ByVal Celkem As String) As String
		' The comma becomes a dot before an invariant parse, so "99,90" parses as 99.90;
		' unparsable text throws to the caller before anything is sent.
		Celkem = Celkem.Replace(",", ".")
		Return Trzba(luuid, prvni, CisDokl, DatDokl, DatPosl, Decimal.Parse(Celkem, System.Globalization.CultureInfo.InvariantCulture), _Zakl_DPH0, _Zakl_DPH1, _DPH1, _Zakl_DPH2, _DPH2, _Zakl_DPH3, _DPH3, _Pou_DPH1, _Pou_DPH2, _Pou_DPH3, _Cest_DPH, _Urc_Cerp, _Cerp_Zuct)
	End Function

	''' <summary>
	''' Downloads an image built from the QR text to the path Sb, using lRozmer as the chs size
	''' value. Only "&amp;" is escaped in the data. The method does nothing when there is no QR text
	''' from a successful call or no size is given.
	''' </summary>
	Public Sub QRFile(ByVal lRozmer As String, ByVal Sb As String)
		Using webClient = New WebClient()

			If _QRstr = "" Or lRozmer = "" Then Exit Sub
			webClient.DownloadFile(My.Settings.QRChartUrl & "?cht=qr&chs=" & lRozmer & "&chl=" & _QRstr.Replace("&", "%26"), Sb)
		End Using
	End Sub
	''' <summary>
	''' Holds the lock for the whole call, network round trip included, so concurrent calls on one
	''' instance wait. Vysl afterwards is 0 on success, -1 on timeout, -2 on other communication
	''' errors, -3 when signing failed, -4 when the OS test failed, or the server's error code on
	''' rejection.
	''' </summary>
	Public Function Trzba(ByVal luuid As String, ByVal prvni As Boolean, ByVal CisDokl As String, ByVal DatDokl As String, ByVal DatPosl As String, ByVal Celkem As Decimal,
		  ByVal lZakl_DPH0 As Decimal, ByVal lZakl_DPH1 As Decimal, ByVal lDPH1 As Decimal, ByVal lZakl_DPH2 As Decimal, ByVal lDPH2 As Decimal,
		  ByVal lZakl_DPH3 As Decimal, ByVal lDPH3 As Decimal, ByVal lPou_DPH1 As Decimal, ByVal lPou_DPH2 As Decimal, ByVal lPou_DPH3 As Decimal,
		  ByVal lCest_DPH As Decimal, ByVal lUrc_Cerp As Decimal, ByVal lCerp_Zuct As Decimal) As String

		Using _locker.GetLock
			Dim tH As New TrzbaHlavickaType
			Dim tD As New TrzbaDataType
			Dim tK As New TrzbaKontrolniKodyType
			Dim tvar() As OdpovedVarovaniType
			Dim DT As DateTimeOffset
			Dim ld As Date
			Dim lRetVal As String
			Dim lIsTimeOut As Boolean = False
			Dim lVysl As Integer = 0
			Dim cryptoResult As String = ""

			If Not _JeTo10 Then
				_oPol = Nothing
				_oCH = Nothing
				_oVar = Nothing
				_Varovani = ""
				_FIK = ""
				_Duvera = ""
				_EETout = ""
				_EEToutOff = Nothing
				_Vysl = -4
				Return "Tato verze knihovny je pouze pro WIndows 10."
			End If

			LogXP("Entering Trzba.")

			'Ak bola v properties zvolena konverzia na offset, prekonvertuj.
			If String.IsNullOrEmpty(DatDokl) Then
				' A blank DatDokl uses the current time. With DateToOffset set, the text is parsed
				' and reformatted; either way the value is held as a Date.
				ld = Now.ToString("yyyy-MM-ddTHH:mm:sszzz")
			ElseIf _DTtoOffset Then
				ld = CDate(DatDokl).ToString("yyyy-MM-ddTHH:mm:sszzz")
			Else
				ld = CDate(DatDokl)
			End If
			' Turning the Date into a DateTimeOffset applies the machine's local offset, and this
			' DT feeds both dat_trzby and the signed plaintext.
			DT = ld

			luuid = Trim(luuid)
			' A blank or all-space uuid gets a new GUID; the trimmed value is what the UUID
			' property reports.
			If luuid = "" Then luuid = Guid.NewGuid.ToString
			_UUID = luuid

			With tH
				.prvni_zaslani = prvni
				.uuid_zpravy = luuid
				' Without DateToOffset, a non-empty DatPosl is sent exactly as given, so the
				' caller must already supply the offset format.
				If String.IsNullOrEmpty(DatPosl) Then
					.dat_odesl = Now.ToString("yyyy-MM-ddTHH:mm:sszzz")
				ElseIf _DTtoOffset Then
					Dim datOdesl As DateTime = DatPosl
					.dat_odesl = datOdesl.ToString("yyyy-MM-ddTHH:mm:sszzz")
				Else
					.dat_odesl = DatPosl
				End If
				_EETin = .dat_odesl
				_EETinOff = .dat_odesl
				.overeni = Overeni
				' Tying the Specified flag to the value means the verification element is emitted
				' only when Overeni is True.
				.overeniSpecified = Overeni
			End With

			With tD
				.id_provoz = IDProvoz
				.id_pokl = _idpokl
				.dic_popl = _DIC
				' An empty agent tax ID becomes Nothing, so the element is left out rather than
				' sent empty.
				.dic_poverujiciho = IIf(String.IsNullOrEmpty(_DICzast), Nothing, _DICzast)
				.porad_cis = CisDokl
				.dat_trzby = DT.ToString("yyyy-MM-ddTHH:mm:sszzz")
				.rezim = _Rezim
				' F2 with the invariant culture always gives two decimals and a dot: 1234.5
				' becomes "1234.50".
				.celk_trzba = Celkem.ToString("F2", System.Globalization.CultureInfo.InvariantCulture).Trim
				.zakl_dan1 = lZakl_DPH1.ToString("F2", System.Globalization.CultureInfo.InvariantCulture).Trim
				.zakl_dan2 = lZakl_DPH2.ToString("F2", System.Globalization.CultureInfo.InvariantCulture).Trim
				.zakl_dan3 = lZakl_DPH3.ToString("F2", System.Globalization.CultureInfo.InvariantCulture).Trim

				.zakl_nepodl_dph = lZakl_DPH0.ToString("F2", System.Globalization.CultureInfo.InvariantCulture).Trim

				.dan1 = lDPH1.ToString("F2", System.Globalization.CultureInfo.InvariantCulture).Trim
				.dan2 = lDPH2.ToString("F2", System.Globalization.CultureInfo.InvariantCulture).Trim
				.dan3 = lDPH3.ToString("F2", System.Globalization.CultureInfo.InvariantCulture).Trim

				.pouzit_zboz1 = lPou_DPH1.ToString("F2", System.Globalization.CultureInfo.InvariantCulture).Trim
				.pouzit_zboz2 = lPou_DPH2.ToString("F2", System.Globalization.CultureInfo.InvariantCulture).Trim
				.pouzit_zboz3 = lPou_DPH3.ToString("F2", System.Globalization.CultureInfo.InvariantCulture).Trim
				.cest_sluz = lCest_DPH.ToString("F2", System.Globalization.CultureInfo.InvariantCulture).Trim
				.urceno_cerp_zuct = lUrc_Cerp.ToString("F2", System.Globalization.CultureInfo.InvariantCulture).Trim
				.cerp_zuct = lCerp_Zuct.ToString("F2", System.Globalization.CultureInfo.InvariantCulture).Trim

				' Each optional amount is emitted only when nonzero; celk_trzba has no such flag
				' and is sent even when 0.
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

			' The fields are joined with "|" in this fixed order, with the same date and total
			' formatting as tD, for example DIC|1|pokl|doc|date|1234.50. The signature is computed
			' over this exact text.
			_PKPPlain = _DIC & "|" & IDProvoz & "|" & _idpokl & "|" & CisDokl & "|" & DT.ToString("yyyy-MM-ddTHH:mm:sszzz") + "|" + Celkem.ToString("F2", System.Globalization.CultureInfo.InvariantCulture).Trim
			_QRstr = ""
			_oHL = Nothing

			' Already inside the lock, so the Sync variant is used.
			cryptoResult = CryptoSync(PKPPlain)

			If cryptoResult <> "0" Then
				lVysl = 1
			Else
				With tK
					.bkp = New BkpElementType
					.pkp = New PkpElementType
					.pkp.Text = New String() {_pkp}
					.bkp.Text = New String() {_BKP}
				End With
				Try
					' Clearing the captured XML makes Zprava, ZpravaPodepsana and Odpoved describe
					' this call only.
					eetSer.SoapDO.Clear()

					LogXP("Calling OdeslaniTrzby.")
					_oHL = eetSer.OdeslaniTrzby(tH, tD, tK, Objekt, tvar)
					LogXP("Return from OdeslaniTrzby.")

				Catch ex As Exception
					_Exception = ex
					Dim wEx = TryCast(ex, WebException)

					' A timeout or a cancelled request goes to the -1 branch and keeps lVysl at 0;
					' any other failure is -2 with the message chain in Chyba_Text.
					If wEx IsNot Nothing AndAlso (wEx.Status = WebExceptionStatus.Timeout OrElse wEx.Status = WebExceptionStatus.RequestCanceled) Then

						lIsTimeOut = True
					Else
						lVysl = 2
						_ChText = "Communication error: " & GetExceptionMessage(ex)
					End If
				End Try
			End If

			' lVysl is nonzero only for a signing failure (1) or a communication error (2); both
			' clear the reply fields.
			If lVysl Then
				If lVysl = 1 Then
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
				ElseIf lVysl = 2 Then
					_oPol = Nothing
					_oCH = Nothing
					_oVar = Nothing
					_Varovani = ""
					_FIK = ""
					_Duvera = ""
					_EETout = ""
					_EEToutOff = Nothing
					_Vysl = -2
				End If
			Else

				If lIsTimeOut Then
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
				Else
					' A set rejection date marks a refusal: Objekt holds the error object, Vysl
					' takes the server's code, no FIK is kept, and the warning texts are joined
					' with ", ".
					If _oHL.dat_odmitSpecified Then
						_oCH = CType(Objekt, OdpovedChybaType)
						_oPol = Nothing
						_ChText = _oCH.Text(0)
						_FIK = ""
						_Duvera = IIf(ResponseTrusted, "Ano", "Ne")
						_Varovani = ""
						_EETout = ""
						_EEToutOff = Nothing
						_Vysl = _oCH.kod
						_oVar = tvar

						If _oVar IsNot Nothing Then
							For I = 0 To _oVar.Length - 1
								_Varovani += IIf(_Varovani.Length > 0, ", ", "") & _oVar(I).Text(0).ToString
							Next
						End If
					Else
						' On confirmation the FIK comes from the confirmation object, and the QR
						' text is built below from the BKP just computed.
						_oPol = CType(Objekt, OdpovedPotvrzeniType)
						_oCH = Nothing
						_oVar = tvar
						_FIK = _oPol.fik
						' On success the QR text is " 21", then 0 when Rezim is 0 or 1 for any
						' other mode, then the sale time as yyMMddHHmm. The first two BKP groups
						' follow, each turned from hex into a 10-digit decimal padded with zeros;
						' Substring(9, 8) skips the dash after group one. For example, group
						' "0000000a" becomes "0000000010". The last part is 100 * Celkem as a whole number,
						' so 1234.5 gives 123450.
						_QRstr = " 21" & IIf(_Rezim = 0, "0", "1") & DT.ToString("yyMMddHHmm") & Convert.ToInt64(Left(_BKP, 8), 16).ToString.PadLeft(10, "0") & Convert.ToInt64(_BKP.Substring(9, 8), 16).ToString.PadLeft(10, "0") & Decimal.Round(100 * Celkem).ToString.Replace(".", "").Replace(",", "").Trim

						_Duvera = IIf(ResponseTrusted, "Ano", "Ne")
						' The receipt time from the reply header fills both the text and the
						' offset forms read by EETout and EEToutOff.
						_EEToutOff = _oHL.dat_prij
						_EETout = _oHL.dat_prij
						_Varovani = ""

						If _oVar IsNot Nothing Then
							For I = 0 To _oVar.Length - 1
								_Varovani += IIf(_Varovani.Length > 0, ", ", "") & _oVar(I).Text(0).ToString
							Next
						End If
						_ChText = ""
						_Vysl = 0
					End If
				End If
			End If
			' The summary is built in every branch except the early OS refusal, so after a failure
			' it carries an empty FIK and the error text.
			lRetVal = String.Format("FIK: {0}, Chyba: {1}, Varování: {2}, Důvěryhodnost: {3}", _FIK, _ChText, _Varovani, _Duvera)

			LogXP("Leaving Trzba.")

			Trzba = lRetVal
		End Using
	End Function

End Class
End Namespace
