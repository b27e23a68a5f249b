/*
 * Sends signed, form-encoded payment requests over HTTP through a COM-visible client and returns
 * the server's form-encoded reply. Initialise reads a name=value configuration string and sets up
 * several things: a daily log file, the endpoint URL, the timeout, an optional proxy, and the RSA
 * public key taken from a certificate. ProcessCreditCard answers with an error response until that
 * has succeeded. Each request body is hashed with SHA-1, and that digest is encrypted with the
 * public key and sent base64-encoded in an X-Signature header. Everything logged first passes
 * through a masking step, and all parsing and formatting share one URL encoder using UTF-8.
 */
using System;
using System.IO;
using System.Reflection;
using System.Net;
using System.Text;
using System.Collections;
using System.Runtime.InteropServices;
using System.Security.Principal;
using System.Security;
using System.Security.Permissions;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;

namespace Fendador.PayWay
{
    /// <summary>
    /// COM contract for the client; the fixed GUID is how COM callers identify the interface, so it
    /// must stay stable for callers already bound to it.
    /// </summary>
    [Guid("CEA6F01F-DAAE-4175-87BB-D7D5E80FF884")]
    [ComVisible(true)]
    public interface IPayWayAPI
    {
        [MTAThread]
        void Initialise(String parameters);

        [MTAThread]
        bool IsInitialised();

        [MTAThread]
        String FormatRequestParameters(IDictionary parametersDictionary);

        [MTAThread]
        IDictionary ParseResponseParameters(String parametersString);

        [MTAThread]
        String ProcessCreditCard(String parameters);
    }

    /// <summary>
    /// No automatic class interface is generated, so COM clients reach the object only through
    /// IPayWayAPI.
    /// </summary>
    [Guid("04B27DF6-8277-40ce-9FF4-3F4BA93D0F03")]
    [ComVisible(true), ClassInterface(ClassInterfaceType.None)]
	public class PayWayAPI : IPayWayAPI
	{
		/// <summary>
		/// One encoding is used for the request body, URL encoding and decoding, and the charset
		/// named in the Content-Type, so all of them agree.
		/// </summary>
		private readonly Encoding CHARACTER_ENCODING = Encoding.UTF8;

		private String myUrl;
		private WebProxy myProxy;
		private Log myLog;
		private int mySocketTimeout;
		/// <summary>
		/// Holds only the modulus and exponent taken from the certificate; it is imported into a
		/// fresh RSA provider for every request.
		/// </summary>
		private RSAParameters myKey;
		/// <summary>
		/// Key size in bits, derived from the modulus length with any leading zero byte left out.
		/// </summary>
		private int myKeyLength;
		/// <summary>
		/// Set only on the last step of Initialise, after every check and load has passed.
		/// </summary>
		private bool myInitialised;

		public PayWayAPI() 
		{
			myInitialised = false;
		}

		[MTAThread]
		public bool IsInitialised()
		{
			return myInitialised;
		}

		/// <summary>
		/// Every failure goes through handleInitialisationFailure, which always throws, so each
		/// later step can rely on the earlier checks having passed; logDirectory and
		/// certificateFile are required, and the other keys fall back to defaults or are skipped.
		/// </summary>
		[MTAThread]
		public void Initialise(String parameters) 
		{
			// ensure idempotency
			if (myInitialised)
				handleInitialisationFailure("This client object has already been initialised");

			// ParseParameters swallows duplicate-key errors from Hashtable.Add, so if a key
			// repeats, its first value wins.
			Hashtable props = new Hashtable();
			ParseParameters(parameters, CHARACTER_ENCODING, props);

			// validate the configuration
			if (!props.ContainsKey("logDirectory"))
				handleInitialisationFailure("Check config file (logDirectory) - You must specify the log directory");

			if (!props.ContainsKey("certificateFile"))
				handleInitialisationFailure("Check config file (certificateFile) - You must specify the certificate file");

			// configure logging
			String logDirectory = GetProperty(props, "logDirectory");
			if (!Directory.Exists(logDirectory))
				Directory.CreateDirectory(logDirectory);
			// Re-checked after creation, so a path that still does not name a directory fails
			// through the handler with a clear message.
			if (!Directory.Exists(logDirectory))
				handleInitialisationFailure("Specified log directory '" + logDirectory + "' is not a directory");
			// Log adds the date and extension, giving files named ccapi.yyyyMMdd.log inside the
			// log directory.
			myLog = new Log(logDirectory + '\\' + "ccapi");

			myLog.Info("<Init> Initialising CCAPI Client");
			myLog.Info("<Init> API Version: " + Assembly.GetExecutingAssembly().GetName().Version);
			myLog.Info("<Init> Current User: " + WindowsIdentity.GetCurrent().Name);
			// The current directory is logged only when unrestricted file I/O permission is
			// granted.
			if (SecurityManager.IsGranted(new FileIOPermission(PermissionState.Unrestricted)))
				myLog.Info("<Init> Current Directory: " + Environment.CurrentDirectory);
			myLog.Info("<Init> Operating System: " + Environment.OSVersion);
			myLog.Info("<Init> .NET Version: " + Environment.Version);

			// load URL
			myUrl = GetProperty(props, "url", "https://ccapi.gateway.example/payway/ccapi");

			// load socket timeout
			try 
			{
				// Defaults to 60000 ms; a non-numeric value fails initialisation and keeps the
				// parse exception as the inner exception.
				mySocketTimeout = Int32.Parse(GetProperty(props, "socketTimeout", "60000"));
			} 
			catch (Exception e) 
			{
				handleInitialisationFailure("Specified socket timeout '" + GetProperty(props, "socketTimeout") + "' is not a number", e);
			}
			myLog.Info("<Init> URL = " + myUrl);
			myLog.Info("<Init> socketTimeout = " + mySocketTimeout + "ms");

			// handle proxy details
			String hostName = GetProperty(props, "proxyHost");
			String proxyPort = GetProperty(props, "proxyPort");
			String user = GetProperty(props, "proxyUser");
			String password = GetProperty(props, "proxyPassword");
			// A proxy is set up only when proxyHost is given, and then proxyPort is required; the
			// port is parsed only to validate it, because WebProxy receives the raw "host:port"
			// text.
			if (hostName != null) 
			{
				if (proxyPort == null)
					handleInitialisationFailure("Check config file (proxyPort) - If you specify a proxy host, you must also specify a proxy port number");

				int portNumber = -1;
				try
				{
					portNumber = Int32.Parse(proxyPort);
				}
				catch (Exception e) 
				{
					handleInitialisationFailure("Specified proxy port number '" + proxyPort + "' is not a number: ", e);
				}

				myLog.Info("<Init> proxy = " + hostName + ":" + proxyPort);
				myProxy = new WebProxy(hostName + ":" + proxyPort);
				if (user != null) 
				{
					myLog.Info("<Init> proxyUser = " + user);
					if (password != null)
						myLog.Info("<Init> proxyPassword = " + GetStarString(password.Length));
					// Credentials are attached whenever a user is given, even when no password is
					// configured.
					myProxy.Credentials = new NetworkCredential(user, password);
				}
			}

			// load cert
			String certFileName = GetProperty(props, "certificateFile");
			myLog.Info("<Init> Loading certificate from file " + certFileName);
			if (!File.Exists(certFileName))
				handleInitialisationFailure("Certificate from file does not exist: " + certFileName);

			X509Certificate cert = null;
			try 
			{
				cert = LoadCertFromFile(certFileName);
			} 
			catch (Exception e) 
			{
				handleInitialisationFailure("Certificate file format error when loading certificate from file '" + certFileName + "' - check that the correct certificate file is being referenced", e);
			}

			if (cert == null)
				handleInitialisationFailure("Certificate file format error when loading certificate from file '" + certFileName + "' - check that the correct certificate file is being referenced");

			myLog.Info("<Init> Using certificate " + cert.GetName());

			try 
			{
				// GetPublicKey yields the DER-encoded RSA public key, and PublicKeyInfo pulls the
				// modulus and exponent out of it.
				PublicKeyInfo pubKey = new PublicKeyInfo(cert.GetPublicKey());

				myKey = new RSAParameters();
				myKey.Exponent = pubKey.Exponent;
				myKey.Modulus = pubKey.Modulus;

				// A DER integer whose top bit is set carries a leading zero byte; for example, a
				// 2048-bit modulus arrives as 257 bytes starting with 0, and 8 * 256 gives 2048.
				if (myKey.Modulus[0] == 0)
					myKeyLength = 8 * (myKey.Modulus.Length - 1);
				else
					myKeyLength = 8 * (myKey.Modulus.Length);

				myLog.Info("<Init> Using key length " + myKeyLength);
			} 
			catch (Exception e) 
			{
				handleInitialisationFailure("Certificate file format error when loading certificate from file '" + certFileName + "' - check that the correct certificate file is being referenced", e);
			}

			myInitialised = true;
			myLog.Info("<Init> Initialisation complete");
		}

		void handleInitialisationFailure(String message) 
		{
			handleInitialisationFailure(message, null);
		}

		/// <summary>
		/// Failures before the log exists are thrown without being logged; in every case this
		/// method throws, so a call to it ends Initialise.
		/// </summary>
		void handleInitialisationFailure(String message, Exception e) 
		{
			if (myLog != null) 
			{
				myLog.Info("<Init> CCAPI Client initialisation failed: " + message);
				if (e != null)
					myLog.Info("<Init> " + e.ToString() + "\r\n" + e.StackTrace);
			}

			if (e == null)
				throw new Exception("CCAPI Client initialisation failed: " + message);
			else
				throw new Exception("CCAPI Client initialisation failed: " + message, e);
		}

		/// <summary>
		/// Reads the file as a binary certificate first; if that throws, it looks for a PEM block
		/// and decodes the base64 between the first BEGIN and END markers, and otherwise rethrows
		/// the first error.
		/// </summary>
		X509Certificate LoadCertFromFile(String certFileName) 
		{
			// first try as an unencoded file (this is the normal case)
			try 
			{
				return X509Certificate.CreateFromCertFile(certFileName);
			} 
			catch (Exception e) 
			{
				// then try reading it as a PEM-encoded file

				StreamReader certFileReader = File.OpenText(certFileName);
				String certFileContents = certFileReader.ReadToEnd();
				certFileReader.Close();

				int pos1 = certFileContents.IndexOf("-----BEGIN CERTIFICATE-----");
				int pos2 = certFileContents.IndexOf("-----END CERTIFICATE-----");

				if (pos1 != -1) 
				{
					// strip out the header and footer
					certFileContents = certFileContents.Substring(0, pos2);
					certFileContents = certFileContents.Substring(pos1);
					StringBuilder strippedCertContents = new StringBuilder(certFileContents);
					strippedCertContents.Replace("-----BEGIN CERTIFICATE-----", "");

					// decode from base64, so standard cert-loading routines can handle it
					Byte[] rawCertContents = Convert.FromBase64String(strippedCertContents.ToString());
					return new X509Certificate(rawCertContents);
				} 
				else 
					throw e;
			}
		}

		/// <summary>
		/// Builds a hex dump with two spaces after each byte and a line break after every 16 bytes;
		/// for example, {0x0A, 0xFF} gives "0A  FF  ".
		/// </summary>
		String BytesToString(byte[] data) 
		{
			StringBuilder buf = new StringBuilder();
			for (int i = 1; i <= data.Length; i++) 
			{
				buf.AppendFormat("{0:X2}  ", data[i-1]);
				if (i % 16 == 0)
					buf.Append("\r\n");
			}
			return buf.ToString();
		}

		String GetStarString(int length) 
		{
			StringWriter buf = new StringWriter();
			for (int i = 0; i < length; i++)
				buf.Write('*');
			return buf.ToString();
		}

		/// <summary>
		/// Returns null when the key is absent, which the proxy checks rely on.
		/// </summary>
		String GetProperty(IDictionary props, String key) 
		{
			return (String)props[key];
		}

		/// <summary>
		/// The default applies only when the key is absent; a key present with an empty value
		/// returns "".
		/// </summary>
		String GetProperty(IDictionary props, String key, String defaultValue) 
		{
			if (props.Contains(key))
				return (String)props[key];
			else
				return defaultValue;
		}

		/// <summary>
		/// Pairs are joined with '&amp;' in the dictionary's enumeration order, which for a
		/// Hashtable is not insertion order; for example, {"a b": "1&amp;2"} becomes "a+b=1%262".
		/// </summary>
		[MTAThread]
		public String FormatRequestParameters(IDictionary parametersDictionary) 
		{
			StringBuilder requestParameters = new StringBuilder();
			foreach (Object param in parametersDictionary.Keys) 
			{
				Object val = parametersDictionary[param];
				String name = Convert.ToString(param);
				String value = Convert.ToString(val);

				if (requestParameters.Length > 0)
					requestParameters.Append('&');
				requestParameters.Append(URLEncoder.Encode(name, CHARACTER_ENCODING));
				requestParameters.Append('=');
				requestParameters.Append(URLEncoder.Encode(value, CHARACTER_ENCODING));
			}
			return requestParameters.ToString();
		}

		/// <summary>
		/// Any key that appears twice keeps its first value, as in ParseParameters.
		/// </summary>
		[MTAThread]
		public IDictionary ParseResponseParameters(String parametersString) 
		{
			Hashtable result = new Hashtable();
			ParseParameters(parametersString, CHARACTER_ENCODING, result);
			return result;
		}

		/// <summary>
		/// Expects an already form-encoded string such as FormatRequestParameters produces; instead
		/// of throwing, it returns a response string built here, with summary code 3/QA when
		/// uninitialised and 2/QI when the exchange fails.
		/// </summary>
		[MTAThread]
		public String ProcessCreditCard(String parameters) 
		{
			if (! myInitialised)
				return GetResponseString("3", "QA", "This client has not been initialised!");

			Stream stream = null;
			WebResponse response = null;
			String responseString = null;
			String orderNumber = null;
			try 
			{
				// Used only to label log lines, and it is null when the request has no
				// customer.orderNumber.
				orderNumber = GetOrderNumber(parameters);
				myLog.Info("<Request>  " + orderNumber + " " + GetMessageForLogging(parameters));

				HttpWebRequest request = (HttpWebRequest) WebRequest.Create(myUrl);
				request.KeepAlive = false;
				request.Method = "POST";
				request.Timeout = 60000;
				request.ContentType = "application/x-www-form-urlencoded; charset=" + CHARACTER_ENCODING.WebName;
				if (myProxy != null)
					request.Proxy = myProxy;
				request.Timeout = mySocketTimeout;

				// encode the post body
				byte[] requestBody = CHARACTER_ENCODING.GetBytes(parameters);

				// digitally sign the request
				RSACryptoServiceProvider.UseMachineKeyStore = true;
				byte[] encryptedMessageDigest;
				using (RSACryptoServiceProvider rsaProvider = new RSACryptoServiceProvider(myKeyLength))
				using (SHA1CryptoServiceProvider sha1 = new SHA1CryptoServiceProvider())
				{
					// Importing replaces the generated key with the certificate's public key, so
					// only public-key encryption is possible.
					rsaProvider.ImportParameters(myKey);
					byte[] messageDigest = sha1.ComputeHash(requestBody);
					// false selects PKCS#1 v1.5 padding, and the output length equals the modulus
					// size in bytes.
					encryptedMessageDigest = rsaProvider.Encrypt(messageDigest, false);
				}
				int offset = 0;
				// A leading zero byte is dropped only when the length is odd; for example, a
				// 257-byte result starting with 0 is encoded as 256 bytes.
				if (encryptedMessageDigest.Length % 2 != 0 && encryptedMessageDigest[0] == 0)
					offset = 1;
				String encodedEncryptedMessageDigest = Convert.ToBase64String(encryptedMessageDigest, offset, encryptedMessageDigest.Length - offset);
				request.Headers.Add("X-Signature", encodedEncryptedMessageDigest);

				// send the request
				stream = request.GetRequestStream();
				stream.Write(requestBody, 0, requestBody.Length);
				stream.Close();
				// Cleared after closing so the finally block does not close it again.
				stream = null;

				// receive the response
				response = request.GetResponse();
				Stream dataStream = response.GetResponseStream();

				StreamReader streamReader = new StreamReader(dataStream, CHARACTER_ENCODING);
				responseString = streamReader.ReadToEnd();

				myLog.Info("<Response> " + orderNumber + " " + GetMessageForLogging(responseString));
			} 
			catch (Exception e) 
			{
				// Confirm whether this transaction has completed by contacting your acquirer
				responseString = GetResponseString("2", "QI", "Transaction Incomplete - contact your acquiring bank to confirm reconciliation");
				myLog.Info("<Response> " + orderNumber + " Error during processing: " + GetMessageForLogging(responseString) + "\r\n" + e.ToString() + "\r\n" + e.StackTrace);
			}
			finally
			{
				// properly close the network connections
				try 
				{
					response.Close();
				}
				catch (Exception) 
				{
				}

				try 
				{
					stream.Close();
				}
				catch (Exception) 
				{
				}
			}

			return responseString;
		}

		private String GetOrderNumber(String message) 
		{
			Hashtable keyValues = new Hashtable();
			ParseParameters(message, CHARACTER_ENCODING, keyValues);
			return (String) keyValues["customer.orderNumber"];
		}

		/// <summary>
		/// Builds a reply in the same name=value form the server uses; the text is not URL-encoded,
		/// but it contains no '&amp;', '=', '+' or '%', so ParseResponseParameters reads it back
		/// unchanged.
		/// </summary>
		private String GetResponseString(String summaryCode, String responseCode, String responseText) 
		{
			return "response.summaryCode=" + summaryCode + 
				"&response.responseCode=" + responseCode + 
				"&response.text=" + responseText + 
				"&response.transactionDate=" + String.Format("{0:dd-MMM-yyyy HH:mm:ss}", DateTime.Now).ToUpper();
		}

		/// <summary>
		/// A SortedList lists fields alphabetically in the log line as "key=value;" with decoded
		/// values; sensitive fields are replaced before output, and blank keys are skipped.
		/// </summary>
		private String GetMessageForLogging(String message) 
		{
			SortedList keyValues = new SortedList();
			ParseParameters(message, CHARACTER_ENCODING, keyValues);

			// mask sensitive information

			// mask card number
			String cardNumber = (String)keyValues["card.PAN"];
			if (cardNumber != null)
				keyValues["card.PAN"] = FormatCardNumberForDisplay(cardNumber);

			// mask CVN
			String cvn = (String) keyValues["card.CVN"];
			if (cvn != null)
				keyValues["card.CVN"] = GetStarString(cvn.Length);

			// mask expiry month
			String expiryMonth = (String) keyValues["card.expiryMonth"];
			if (expiryMonth != null)
				keyValues["card.expiryMonth"] = GetStarString(expiryMonth.Length);

			// mask expiry year
			String expiryYear = (String) keyValues["card.expiryYear"];
			if (expiryYear != null)
				keyValues["card.expiryYear"] = GetStarString(expiryYear.Length);

			// mask the password
			String password = (String) keyValues["customer.password"];
			if (password != null)
				keyValues["customer.password"] = GetStarString(password.Length);

			// The capacity is only an estimate; the builder grows if masking or the separators
			// make the text longer.
			StringBuilder buf = new StringBuilder(message.Length + 10);
			foreach (String key in keyValues.Keys) 
			{
				if (key.Trim().Length > 0) 
				{
					buf.Append(key);
					buf.Append('=');
					buf.Append(keyValues[key]);
					buf.Append(';');
				}
			}
			return buf.ToString();
		}

		/// <summary>
		/// A card number of 16 or more digits keeps its first 6 and last 3 ("4111111111111111"
		/// gives "411111...111"), 14 or 15 digits keeps its first 4 and last 3, and shorter ones
		/// show only the last 3, or the whole number when it has fewer than 3.
		/// </summary>
		private String FormatCardNumberForDisplay(String cardNumber) 
		{
			if (cardNumber == null)
				return null;

			String result = null;
			if (cardNumber.Length >= 16) 
			{
				result = cardNumber.Substring(0, 6) + "..." + cardNumber.Substring(cardNumber.Length - 3);
			} 
			else if (cardNumber.Length >= 14) 
			{
				result = cardNumber.Substring(0, 4) + "..." + cardNumber.Substring(cardNumber.Length - 3);
			} 
			else 
			{
				result = "..." + cardNumber.Substring(Math.Max(cardNumber.Length - 3, 0));
			}
			return result;
		}

		/// <summary>
		/// Splits the string at '&amp;' and then at the first '=' in each segment; a segment
		/// without '=' gets an empty value, so "a=1&amp;b&amp;x=1=2" gives a="1", b="", x="1=2".
		/// </summary>
		private void ParseParameters(String s, Encoding enc, IDictionary parameters) 
		{
			// Null input leaves the dictionary untouched; an empty string still runs one pass and
			// adds an empty key with an empty value.
			if (s == null) 
				return;
			int num = 0;
			int len = s.Length;
			int ind = -1;

			do 
			{
				ind = s.IndexOf('&', num);
				if (ind == -1) 
					ind = len;
				int ind2 = s.IndexOf('=', num);
				if (ind2 == -1 || ind2 > ind) 
					ind2 = ind;

				String name = s.Substring(num, ind2 - num);
				String val = (ind2 == ind) ? "" : s.Substring(ind2 + 1, ind - (ind2 + 1));

				try 
				{
					// Pairs whose add or decode throws, such as duplicate keys or bad % escapes,
					// are dropped silently.
					parameters.Add(URLEncoder.Decode(name, enc), URLEncoder.Decode(val, enc));
				}
				catch (Exception) 
				{
				}
				num = ind + 1;
			} while (num < len);
		}
	}

	/// <summary>
	/// Reads a DER SEQUENCE of two INTEGERs, the modulus and then the exponent, and keeps each
	/// one's bytes exactly as encoded, including any leading zero.
	/// </summary>
	class PublicKeyInfo
	{
		private byte[] myModulus;
		private byte[] myPublicExponent;
		
		public PublicKeyInfo(byte[] encodedData) 
		{
			decodeASN1PublicKey(encodedData);
		}

		public byte[] Exponent 
		{
			get 
			{
				return myPublicExponent;
			}
		}
		
		public byte[] Modulus 
		{
			get 
			{
				return myModulus;
			}
		}
		
		private void decodeASN1PublicKey(byte[] encodedData) 
		{
			// Parse the modulus and exponent from the ASN.1 encoded public key.
			// Unfortunately there is no API to do this in .NET for both certs and PEM keys.

			// descend in to the outer container
			if (encodedData[0] != 0x30)
				throw new Exception("Expected 0x30 as first byte but found 0x" + Convert.ToString((encodedData[0] & 0xff), 16));
			int pos = 1;
			int outerLength = ReadLengthBytes(encodedData, pos);
			int lengthBytes = CountLengthBytes(encodedData, pos);
			pos = pos + lengthBytes;
			if (encodedData[pos] != 0x02) 
			{
				throw new Exception("Integer indentifier expected at position " + pos + " but found 0x" + Convert.ToString((encodedData[pos] & 0xff), 16));
			}
			pos = pos + 1;

			int modulusLength = ReadLengthBytes(encodedData, pos);
			lengthBytes = CountLengthBytes(encodedData, pos);
			pos = pos + lengthBytes;
			myModulus = new byte[modulusLength];
			Array.Copy(encodedData, pos, myModulus, 0, modulusLength);

			// next integer - the exponent
			pos = pos + modulusLength;
			if (encodedData[pos] != 0x02) 
			{
				throw new Exception("Integer indentifier expected at position " + pos + " but found 0x" + Convert.ToString((encodedData[pos] & 0xff), 16));
			}
			pos = pos + 1;
			int exponentLength = ReadLengthBytes(encodedData, pos);
			lengthBytes = CountLengthBytes(encodedData, pos);
			pos = pos + lengthBytes;
			myPublicExponent = new byte[exponentLength];
			Array.Copy(encodedData, pos, myPublicExponent, 0, exponentLength);

			// ignore the rest
			pos = pos + exponentLength;
		}
		
		/// <summary>
		/// In the short form (top bit clear), the byte itself is the length; in the long form, its
		/// low 7 bits count the big-endian length bytes that follow, so 0x82 0x01 0x01 gives 257.
		/// </summary>
		private int ReadLengthBytes(byte[] bytes, int off) 
		{
			if ((bytes[off] & 0x80) == 0x00)
				return bytes[off];

			int numBytes = bytes[off] & 0x7f;
			int result = 0;
			for (int count = 0; count < numBytes; count++) 
			{
				result <<= 8;
				result |= ((int) (bytes[off + count + 1] & 0xff));
			}
			return result;
		}

		/// <summary>
		/// Returns how many bytes the length field itself takes, counting its first byte; 0x82
		/// gives 3 and 0x7F gives 1.
		/// </summary>
		private int CountLengthBytes(byte[] bytes, int off) 
		{
			if (bytes[off] >= 0 && bytes[off] < 128) 
				return 1;
			else 
				return (bytes[off] & 0x7f) + 1;
		}
	}

	/// <summary>
	/// Opens the file, appends one timestamped line and closes it again on each call, so nothing
	/// stays open between calls.
	/// </summary>
	class Log
	{
		private String m_baseFileName = null;

		public Log(String fileName)
		{
			m_baseFileName = fileName;
		}

		public String BaseFileName 
		{
			get 
			{
				return m_baseFileName;
			}
			set 
			{
				m_baseFileName = value;
			}
		}

		public void Info(String message)
		{
			// Locking on the Type object serialises writes from every Log instance in the process,
			// not just this one.
			lock(this.GetType())
			{
				// The date is taken at write time, so lines written after midnight go to a new
				// file.
				FileInfo file = new FileInfo(m_baseFileName + "." + String.Format("{0:yyyyMMdd}", DateTime.Now) + ".log");
                StreamWriter streamWriter = null;
                try
                {
                    streamWriter = new StreamWriter(file.FullName, true);
                    String msgToLog = String.Format("{0:yyyy-MM-dd HH:mm:ss.fff}", DateTime.Now) + " " + message;
                    streamWriter.WriteLine(msgToLog);
                }
                finally
                {
                    if (streamWriter != null)
                    {
                        try
                        {
                            streamWriter.Close();
                        }
                        catch (Exception)
                        {
                        }
                    }
                }
			}
		}
	}

	class URLEncoder
	{
		/// <summary>
		/// A '+' becomes a space, and each run of %XX escapes is gathered into one byte buffer and
		/// decoded as a whole, so multi-byte UTF-8 decodes correctly; for example, "%C3%A9" gives
		/// "é".
		/// </summary>
		public static String Decode(String s, Encoding enc) 
		{
			int len = s.Length;
			StringBuilder result = new StringBuilder(len);
			int pos = 0;
			char ch;
			byte[] bytes = null;
			while (pos < len)
			{
				ch = s[pos];
				switch (ch)
				{
					case '+':
						result.Append(' ');
						pos++;
						break;
					case '%':
						if (bytes == null)
							bytes = new byte[(len - pos) / 3];
						int byteCount = 0;
						while (((pos + 2) < len) && (ch == '%')) 
						{
							// A non-hex pair throws here; ParseParameters catches that and drops
							// the pair.
							bytes[byteCount++] = Convert.ToByte(s.Substring(pos + 1, 2), 0x10);
							pos += 3;
							if (pos < len)
								ch = s[pos];
						}
                        result.Append(enc.GetString(bytes, 0, byteCount));
						// A '%' without two characters after it is kept literally, so a trailing
						// "%4" stays "%4".
						if (byteCount == 0)
						{
							result.Append(ch);
							pos++;
						}
						break;
					default:
						result.Append(ch);
						pos++;
						break;
				}
			}
			return result.ToString();
		}

		/// <summary>
		/// Letters, digits and "-_.*" are kept as they are, a space becomes '+', and every other
		/// character becomes its encoded bytes as uppercase %XX; for example, "é" gives "%C3%A9".
		/// </summary>
		public static String Encode(String s, Encoding enc) 
		{
			StringBuilder str = new StringBuilder(s.Length);
			for (int i = 0; i < s.Length; i++) 
			{
				char c = s[i];
				if ((((c >= 'a') && (c <= 'z')) || ((c >= 'A') && (c <= 'Z'))) || ((c >= '0') && (c <= '9'))) 
				{
					str.Append(c);
				} 
				else 
				{
					if (((c == '-') || (c == '_')) || ((c == '.') || (c == '*'))) 
					{
						str.Append(c);
					} 
					else if (c == ' ') 
					{
						str.Append('+');
					} 
					else 
					{
						byte[] bytes = enc.GetBytes(new Char[] { c });
						for (int j = 0; j < bytes.Length; j++) 
						{
							str.Append('%');
							String tempStr = Convert.ToString(bytes[j], 0x10).ToUpper();
                            // Pads single hex digits to two, so byte 0x0A is written as %0A.
                            if (tempStr.Length == 1)
                                str.Append('0');
                            str.Append(tempStr);
						}
					}
				}
			}
			return str.ToString();
		}
	}
}
