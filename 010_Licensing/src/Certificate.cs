using System;
using System.Collections;
using System.Text;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;

#if NET4
using System.Numerics; 
#endif


namespace Licensing
{
	/// <summary>
	/// Keeps structural information about the certificate.
	/// </summary>
    internal sealed class Certificate : ObjectBase, IStoreParameters, System.IDisposable
    {
        /// <summary>
        /// Returns a list of the property attribute names in the properties element.
        /// </summary>
        /// <returns>Array of property names.</returns>
        string[] IStoreParameters.k() 
        {
            string[] names;

			string[] list = new string[] {"StoreType", "Store", "StorePassword", "Subject", };
			names = list;
			return names;
		}

		/// <summary>
		/// Always returns true.
		/// </summary>
		bool IStoreParameters.L()
		{
			bool result = true;
			return result;
		}

        /// <summary>
        /// Disposes of the object.
        /// </summary>
        public void Dispose()
        {
          if(store != null)
              store.Gy();
        }



        private byte[] keyData = Constants2.I;
        private byte[] storeData = StringUtil.jh("MY");
        private string keyPassword = "";
        private string sourceName = "";
        private string storePassword = "";
        private string subject = "";
        private int keyAlgorithm = -1;
        private int storeType = 0;
        private CertificateData certData = null;
        private AttributeList attributes = null;
        private IKeyStore store = null;
        private bool isNew = false;
        private bool initialized = false;
        private int dnFormat = 0;
        private bool useInternalApi = !Constants.l;
        private bool persistPfxKey = true;

        /// <summary>
        /// The raw configuration text.
        /// </summary>
        private string configuration = "";


        /// <summary>
        /// Creates a new, editable certificate.
        /// </summary>
        public Certificate()
        {
          isNew = true;
          certData = new CertificateData();
        }

        public Certificate(CertificateData data)
        {
          certData = data;
          isNew = false;
        }

        public Certificate(int storeType, byte[] storeData, string password, string subject, byte[] privateKey) : this(storeType, storeData, password, subject, privateKey, "")
        {
        }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="storeType">Cert Store Type</param>
        /// <param name="storeData">Cert Store Serialization: Binary</param>
        /// <param name="password">KeyStore password</param>
        /// <param name="subject">SubjectName</param>
        /// <param name="privateKey">Private Key</param>
        /// <param name="options">A set of configuration options</param>
        public Certificate(int storeType, byte[] storeData, string password, string subject, byte[] privateKey, string options) : this()
        {
          isNew = false;
          ApplyConfiguration(options, false);
          Initialize(storeType, storeData, password, subject, privateKey);
        }


        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="storeType">Cert Store Type</param>
        /// <param name="storePath">Cert Store Serialization: Filepath</param>
        /// <param name="password">KeyStore password</param>
        /// <param name="subject">SubjectName</param>
        public Certificate(int storeType, string storePath, string password, string subject) : this(storeType, StringUtil.js(storePath), password, subject, Constants2.I) { }
        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="data">Certificate data</param>
        public Certificate(byte[] data) : this(9, data, "", "*", Constants2.I) { }

        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="data">Certificate data as a string</param>
        public Certificate(string data) : this(8, StringUtil.js(data), "", "*", Constants2.I) { }

        /// <summary>
        /// Set properties file
        /// </summary>
        /// <param name="text">The properties file contents</param>
        /// <param name="reload">Whether to reload the store afterwards</param>
        private void ApplyConfiguration(string text, bool reload)
        {
            configuration = text;
            if (StringUtil.jE(text))
                return;

            string[] lines = StringUtil.n(text, "\n", true, false);
            for (int index = 0; index < lines.Length; ++index)
            {
                string line = lines[index];
                if (line.EndsWith("\r"))
                    line = StringUtil.X(line, 0, line.Length - 1);

                ConfigLine entry = new ConfigLine(line);
                if (entry.q("PersistPFXKey"))
                    persistPfxKey = entry.Y();
                else if (entry.q("UseInternalSecurityAPI"))
                    useInternalApi = entry.Y();
                else if (entry.q("DNFormat"))
                    dnFormat = entry.g();
            }
            // Update the stored configuration
            if (reload)
                Initialize(storeType, storeData, storePassword, subject, keyData);
        }

        /// <summary>
        /// Loads the certificate from the given store.
        /// </summary>
        /// <param name="type">Cert Store Type</param>
        /// <param name="data">Cert Store Serialization: Binary</param>
        /// <param name="password">KeyStore password</param>
        /// <param name="subjectName">SubjectName</param>
        /// <param name="privateKey">Private Key</param>
        private void Initialize(int type, byte[] data, string password, string subjectName, byte[] privateKey)
        {


            storeType = type;	// store type
            storeData = StringUtil.q(data);	// store
            storePassword = password;	// store password
            subject = subjectName;	// subject
            this.keyData = StringUtil.q(privateKey); // private key

            keyPassword = password;
            CreateStore();

            certData = store.FindCertificate(subjectName, privateKey);
            this.sourceName = subjectName;
            initialized = true;
        }

        /// <summary>
        /// Creates and loads the certificate store for the store type.
        /// </summary>
        private void CreateStore()
        {
            if (storeType == 11 || storeType == 12)
            {
                store = new Pkcs7Store();
            }
            else if (!CanUseInternalApi())
            {
                store = new JksStore();
                ((JksStore)store).V(persistPfxKey);
            }
            else if (storeType == 0 || storeType == 1)
            {
                store = new DirectoryStore();
            }
            else if (storeType >= 6)
            {
                store = new PfxStore();
                if (storeData.Length > 0 && storeType != 6 && storeType != 8 && storeType != 13 && storeType != 14 && storeType != 16 && storeType != 18)
                {
                    keyData = StringUtil.q(storeData);
                }
            }
            else if (storeType == 3 || storeType == 2)
            {
                store = new Pkcs12Store();
            }
            else
            {
                throw (new Http2Exception(271, "Store type not supported."));
            }

            store.Load(storeType, storeData, storePassword);
        }

        /// <summary>
        /// Finds a specified certificate in the store.
        /// </summary>
        /// <param name="subjectName">Subject Name</param>
        /// <param name="privateKey">Private Key</param>
        public void LoadFromStore(string subjectName, string privateKey)
        {
          certData = store.FindCertificate(subjectName, privateKey);
        }

        /// <summary>
        /// Returns the certificate store.
        /// </summary>
        public IKeyStore GetStore()
        {
          IKeyStore result = store;
          return result;
        }

        /// <summary>
        /// Gets a collection of subject-value pairs for the certificate.
        /// </summary>
        /// <returns></returns>
        public System.Collections.Hashtable GetStoreProperties()
        {
            System.Collections.Hashtable properties = store == null ? new System.Collections.Hashtable() : store.GL();
            return properties;
        }

		/// <summary>
		/// Whether this instance represents a new, editable certificate.
		/// </summary>
		public bool IsNew()
		{
			bool result = isNew;
			return result;
		}

		/// <summary>
		/// Sets whether this instance represents a new, editable certificate.
		/// </summary>
		public void SetNew(bool value)
		{
			isNew = value;
		}



        /// <summary>
        /// Returns the certificate chain for the certificate being used.
        /// </summary>
        public Certificate[] GetChain(string extraCertificates)
        {
            Certificate[] chain;
            if ((store as JksStore) != null)
            {
                chain = GetChainFromStore();
            }
            else if (store == null)
            {
                chain = null;
            }
            else
            {
                try
                {
                    if (storeType == 2 || storeType == 3)
                    {
                        string[] pem = new string[] { "" };
                        CertificateHelper.r(StringUtil.jm(storeData), storePassword, pem);
                        if (!StringUtil.jE(extraCertificates))
                            pem[0] += extraCertificates;

                        pem[0] = pem[0].Replace("\r\n", "\n");
                        pem[0] = pem[0].Replace("\r", "\n");

                        AttributeList certificates = new AttributeList();
                        Certificate leaf = new Certificate(GetRawCertificate());
                        CertificateHelper.a(leaf, pem[0], certificates);
                        chain = (Certificate[])certificates.ToArray(typeof(Certificate));
                    }
                    else
                    {
                        chain = GetChainFromStore();
                    }
                }
                catch (System.Exception ex)
                {
                    throw (new Http2Exception(274, "Unable to retrieve certificate chain: " + Http2Exception.M(ex)));
                }
            }
            return chain;
        }
        /// <summary>
        /// Returns the certificate chain held by the store.
        /// </summary>
        public Certificate[] GetChainFromStore()
        {
          Certificate[] chain;
          if (store == null) { chain = null; }
          else
          {
            try
            {
                chain = store.GO(certData.J());
            }
            catch (Exception ex)
            {
                throw new Http2Exception(274, "Unable to retrieve certificate chain: " + Http2Exception.M(ex));
            }
          }
          return chain;
        }

        /// <summary>
        /// Returns the encoded certificate data.
        /// </summary>
        /// <returns>Encoded data</returns>
        public byte[] GetEncodedBytes()
        {
            byte[] data;
            if (CertificateHelper.dwz == 1)
                data = GetEncodedKeyData();
            else
                data = GetCertificateBytes();
            return data;
        }

        /// <summary>
        /// Returns the certificate data on the store.
        /// </summary>
        /// <returns>Serialized bytes</returns>
        public byte[] GetCertificateBytes()
        {
            byte[] raw, result;

            if (keyData == null 
                || keyData.Length == 0)
            {
                raw = GetRawCertificate();
                if (storeType == 13 || storeType == 10)
                {
                    keyData = raw;
                }
                else if (raw.Length > 0)
                {
                    keyData = StringUtil.u(raw, "CERTIFICATE");
                }
			}
			result = keyData;
			return result;
		}

		/// <summary>
		/// Same as GetEncodedKey(true), including CA certificates.
		/// </summary>
		public byte[] GetEncodedKeyData()
		{
			// Includes CA certs
			byte[] data = GetEncodedKey(true);
			return data;
		}

		/// <summary>
		/// Returns the certificate encoded as text bytes.
		/// </summary>
		/// <param name="includeChain">With CA certs or not.</param>
		/// <returns>Encoded bytes</returns>
		public byte[] GetEncodedKey(bool includeChain)
		{
            byte[] raw;
			string text;
            byte[] result;

			if (certData == null)
				result = Constants2.I;
			else
			{
				raw = GetRawCertificate();
				text = ""; 
				if (certData.yM() || raw == null || raw.Length <= 0) 
				{
					if (includeChain)
						text = GetPemBundle();
					if (StringUtil.jE(text))
						text = this.GetPemCertificate();
				}
				else
				{
					text = "<X509Data><X509Certificate>";
					text += StringUtil.jf(StringUtil.X(raw, 0, raw.Length, true, 72));
					text += "</X509Certificate></X509Data>";
				}
				result = StringUtil.jh(text);
			}
			return result;

		}

		/// <summary>
		/// Returns the raw certificate bytes if applicable.
		/// </summary>
		/// <returns>Raw certificate bytes if applicable.</returns>
		public byte[] GetRawCertificate()
		{
            byte[] raw;
			if (certData == null)
				raw = Constants2.I;
			else
				raw = certData.q();
			return raw;
		}

		/// <summary>
		/// Returns the list of SANs for the certificate.
		/// </summary>
		/// <returns>List of SANs as appropriate</returns>
		public string GetSubjectAltName()
		{
            byte[] data = GetAttributeValue("2.5.29.17");
			string names;
            if (data != null && data.Length > 0)
            {
                names = CertificateHelper.mQ(data);
            }
            else
            {
                names = "";
            }
			return names;
        }
		/// <summary>
		/// Create an extension line given the comma delimited list of names.
		/// </summary>
		/// <param name="names">Comma delimited list of SANs.</param>
		public void SetSubjectAltName(string names)
		{
			GeneralNames generalNames = CertificateHelper.mu(names);
			SetAttributeValue("2.5.29.17", generalNames.u());
		}

		/// <summary>
		/// Returns the bytes for the requested extension.
		/// </summary>
		/// <param name="oid">OID string</param>
		/// <returns>Extension bytes</returns>
		public byte[] GetAttributeValue(string oid)
		{
            byte[] result = Constants2.I;
			if (attributes == null)
			{
				EnsureAttributes();
			}
			if (attributes != null)
			{
                for (int index = 0; index < attributes.CountItems(); index++)
				{
					CertificateAttribute attribute = (CertificateAttribute)attributes.ItemAt(index);
					if (oid.Equals(attribute.GetName()))
					{
						result = attribute.GetBytes();
						break;
					}
				}
			}
			return result;
		}

		/// <summary>
		/// Sets the bytes for the requested extension, replaces existing setting
		/// if applicable. Note, this setting may not be set when the certificate
		/// is loaded.
		/// </summary>
		/// <param name="oid">OID string</param>
		/// <param name="data">Extension bytes</param>
		public void SetAttributeValue(string oid, byte[] data)
		{
			if (! isNew)
			{
				throw(new Http2Exception(202, "This property may not be set when a certificate is loaded."));
			}
			if (attributes == null)
			{
				EnsureAttributes();
			}
			if (attributes != null)
			{
				bool found = false;
				for (int index = 0; index < attributes.CountItems(); index++)
				{
					CertificateAttribute attribute = (CertificateAttribute)attributes.ItemAt(index);
					if (oid.Equals(attribute.GetName()))
					{
						attribute.SetValue(data);
						found = true;
						break;
					}
                }
                if (!found)
                {
                    attributes.Add(new CertificateAttribute(oid, StringUtil.q(data), false));
                }
			}
		}

         /// <summary>
         /// Retrieves the certificate extensions.
         /// </summary>
         /// <returns>List of extensions</returns>
         public AttributeList EnsureAttributes()
        {
          AttributeList result;
          if (attributes == null && certData != null)
              attributes = certData.C();
          result = attributes;
          return result;
        }

        /// <summary>
        /// Returns the subject name for the certificate.
        /// </summary>
        public string GetSubjectName()
        {
            string name;
            if (certData == null)
            {
                name = "";
            }
            else
            {
                name = certData.yn();
            }
            return name;
        }


        /// <summary>
        /// Returns the date from which the certificate is valid.
        /// </summary>
        public string GetNotBefore()
        {
            string date;
            if (certData == null)
            {
                date = "";
            }
            else
            {
                date = certData.n();
            }
            return date;
        }

        /// <summary>
        /// Returns the date until which the certificate is valid.
        /// </summary>
        public string GetNotAfter()
        {
            string date;
            if (certData == null)
            {
                date = "";
            }
            else
            {
                date = certData.M();
            }
            return date;
        }

		/// <summary>
		/// Checks if a certificate is within the valid time range.
		/// </summary>
		/// <returns>-1 if not yet valid, 1 if expired, 0 if valid</returns>
		public int CheckValidity()
		{
			DateTime now = DateFormatter.ParseDate(DateFormatter.FormatNow("dd-MMM-yyyy HH:mm:ss"));
			DateTime notBefore = DateFormatter.ParseDate(GetNotBefore());
                DateTime notAfter = DateFormatter.ParseDate(GetNotAfter());

                int status;
                if (now.CompareTo(notBefore) < 0)
                {
                    status = -1;
                }
                else if (now.CompareTo(notAfter) > 0)
                {
                    status = 1;		//invalid
                }
                else
                {
                    status = 0;	//valid
                }
			return status;
		}

        /// <summary>
        /// Returns the certificate identifier in the configured format, or
        /// the requested subject when no certificate is loaded.
        /// </summary>
        public string GetKeyIdentifier()
        {
            string identifier;
            if (certData == null)
            {
                identifier = subject;
            }
            else if (dnFormat == 1)
            {
                identifier = certData.r();
            }
            else
            {
                identifier = certData.h();
            }
            return identifier;
        }

        /// <summary>
        /// Returns the subject the certificate was requested with.
        /// </summary>
        public string GetSourceName()
        {
          string name = this.sourceName;
          return name;
        }

        /// <summary>
        /// Returns the key name in the configured format.
        /// </summary>
        public string GetKeyName()
        {
            string name;
            if (certData == null)
            {
                name = "";
            }
            else if (dnFormat == 1)
            {
                name = certData.u();
            }
            else
            {
                name = certData.o();
            }
            return name;
        }


		/// <summary>
		/// Checks the loaded certificate against the store.
		/// </summary>
		/// <returns>The store's result, or false without a store.</returns>
		public bool IsChainValid()
		{
			bool result;
			if (store == null)
			{
				result = false;
			}
			else
			{
				result = store.HasKey(certData.J());
			}
			return result;
		}

		/// <summary>
		/// Retrieves the private key data from the store.
		/// </summary>
		/// <returns>The private key data if applicable</returns>
		public string GetPrivateKeyData()
		{
            string data;
			if (store == null)
			{
				data = "";
			}
			else
			{
				data = store.GetAlias(subject, keyData);
			}
			return data;
		}

		/// <summary>
		/// Retrieves the certificate together with its chain as a PEM string.
		/// </summary>
		/// <returns>The certificate chain text</returns>
		public string GetPemBundle()
		{
			string text;
			if (store == null || !IsChainValid())
			{
				text = "";
			}
			else
			{
				text = CertificateHelper.V(this, true);
			}
			return text;
		}

		/// <summary>
		/// Retrieves the certificate alone as a PEM string.
		/// </summary>
		/// <returns>The certificate text</returns>
		public string GetPemCertificate()
		{
			string text;
			if (store == null)
			{
				text = "";
			}
			else
			{
				text = CertificateHelper.V(this, false);
			}
			return text;
		}
		/// <summary>
		/// Retrieves the algorithm which the key uses.
		/// </summary>
		/// <returns>0 if unknown, 1 for RSA, 2 for DSA, 3 for EC, 4 for EdDSA, 255 for others</returns>
		public int GetKeyAlgorithmCode()
		{
			string name;
            int code;
			if (store == null)
				code = 0;
			else
			{
                if (keyAlgorithm == -1)
                {
                    keyAlgorithm = store.GetKeyType();
					if (keyAlgorithm == -1)
					{
						name = GetKeyAlgorithmName();
						if (name == null || name.Length == 0)
							keyAlgorithm = 0;
						else if (name.Equals("RSA_RSA"))
							keyAlgorithm = 1;
						else if (name.Equals("X957_DSA"))
							keyAlgorithm = 2;
						else if (name.Equals("IdEcPublicKey"))
							keyAlgorithm = 3;
						else if (name.Equals("EdDSA"))
							keyAlgorithm = 4;
						else
							keyAlgorithm = 255;
					}
				}
				code = keyAlgorithm;
			}
			return code;
		}

		/// <summary>
		/// Retrieves the name of the algorithm which the key uses.
		/// </summary>
		/// <returns>Algorithm name</returns>
		public string GetKeyAlgorithmName()
		{
			string name;
			if (certData == null)
				name = "";
			else
				name = certData.K();
			return name;
		}


		/// <summary>
		/// Retrieves the signature algorithm of the certificate.
		/// </summary>
		/// <returns></returns>
		public string GetSignatureAlgorithm()
		{
			string name;
			if (certData == null)
				name = "";
			else
				name = certData.V();
			return name;
		}
		/// <summary>
		/// Retrieves the key parameters for the key.
		/// </summary>
		/// <returns>Key parameters</returns>
		public string GetKeyType()
		{
			string value;
			if (certData == null)
				value = "";
			else
				value = certData.T();
			return value;
		}
		/// <summary>
		/// Retrieves the e-mail address from the certificate data.
		/// </summary>
		/// <returns></returns>
		public string GetEmailAddress()
		{
			string value = certData.yr();
			return value;
		}
		/// <summary>
		/// Retrieves the user principal name from the certificate data.
		/// </summary>
		/// <returns></returns>
		public string GetUserPrincipalName()
		{
			string value = certData.yu();
			return value;
		}
		/// <summary>
		/// Retrieves the distinguished name from the certificate data.
		/// </summary>
		/// <returns></returns>
		public string GetDistinguishedName()
		{
			string value = certData.yq();
			return value;
		}

		/// <summary>
		/// Returns the extension key usage as a readable string.
		/// </summary>
		public string GetKeyUsageText()
		{
		  int bits = this.GetKeyUsageBits();
			String text = "";
			
			if (bits != 0)
			{
                for (int index = 0; index < KeyUsageBits.Length; index++)
				{
					if (((bits & KeyUsageBits[index]) == KeyUsageBits[index]))
					{
						if (text.Length > 0)
							text += ", ";
						text += KeyUsageNames[index];
					}
					bits &= (~KeyUsageBits[index]);
				}
			}
			if (bits != 0)
			{
				// Unknowns.
				if (text.Length > 0)
					text += ", ";

				text = text + "Other Purposes: " + StringUtil.z((long) bits, 4); 
			}
			return text;
		} 

		/// <summary>
		/// This setting may not be set upon loading the certificate.
		/// </summary>
		/// <param name="usage">Comma delimited list of key usage names.</param>
		public void SetKeyUsage(string usage)
		{
			int bits;
		    string[] names;
			
			if (! isNew)
			{
				throw (new Http2Exception(202, "This property may not be set when a certificate is loaded."));
			}
			bits = 0;
			names = StringUtil.s(usage, ",");
            for (int index = 0; index < names.Length; index++)
			{
				string name = names[index].Trim();
                for (int flag = 0; flag < KeyUsageNames.Length; flag++)
                {
                    if (StringUtil.qh(name, KeyUsageNames[flag]))
                        bits |= KeyUsageBits[flag];
                }
			}
			SetKeyUsageBits(bits);
		}

		/// <summary>
		/// Returns the extension key usage.
		/// </summary>
		public int GetKeyUsageBits()
		{
			byte[] data;
			KeyUsageExtension extension;
			int value, result;
			data = GetAttributeValue("2.5.29.15");
            if (data == null || data.Length == 0)
            {
                result = 0;
            }
            else
            {
                extension = new KeyUsageExtension();
                extension.V(data);
                value = StringUtil.e(extension.G, 0, extension.G.Length);
                result = value & 0xff;
            }

            return result;
		}

		/// <summary>
		/// Sets the extension key usage. This setting may not
		/// be set upon loading the certificate.
		/// </summary>
		/// <param name="bits">Key usage bits</param>
		public void SetKeyUsageBits(int bits)
		{
			KeyUsageExtension extension;
			/* First, check whether this is a loaded certificate or not. */
			if (! isNew)
			{
				throw (new Http2Exception(202, "This property may not be set when a certificate is loaded."));
			}
			if (bits > 0)
			{
				extension = new KeyUsageExtension();
				extension.G = StringUtil.g(bits, 2);
				SetAttributeValue("2.5.29.15", extension.u());
			}
            else
            {
                if (attributes == null)
                {
                    EnsureAttributes();
                }
                if (attributes != null)
                {
                    for (int index = 0; index < attributes.CountItems(); index++)
                    {
                        CertificateAttribute attribute = (CertificateAttribute)attributes.ItemAt(index);
                        if ("2.5.29.15".Equals(attribute.GetName()))
                        {
                            attributes.RemoveAtIndex(index);
                            break;
                        }
                    }
                }
            }
		}

		/// <summary>
            /// Returns the private key
		/// </summary>
        /// <returns></returns>
        public PrivateKeyInfo GetPrivateKey()
        {
            PrivateKeyInfo key;
            if (this.store == null)
            {
                key = null;
            }
            else
            {
                key = store.CreateAsymmetricKey(certData.J(), keyPassword);
            }
            return key;
        }

        /// <summary>
        /// Returns the key object for the certificate.
        /// </summary>
        /// <returns>Key object</returns>
        public CertificateObject GetKeyPair()
        {
            
            CertificateObject key;
			if (store == null)
			{
                key = null;
			}
			else
			{
                key = store.FindCertificateObject(subject, keyData);
			}
			return key;
		}

      public IntPtr GetNativeHandle()
      {
          IntPtr handle;
          if (store == null)
            handle = IntPtr.Zero;
          else
          {
            handle = store.GP();                  
          }
        return handle;
      }

		/// <summary>
		/// Returns the MD5 fingerprint for the certificate, or "" in any
		/// error case.
		/// </summary>
		/// <returns></returns>
		public string GetMd5Thumbprint()
		{
			string fingerprint = GetFingerprint("MD5");
			return fingerprint;
		}

		/// <summary>
		/// Returns the fingerprint for a given algorithm in a standard string.
		/// </summary>
		/// <param name="algorithm">The hash algorithm used (SHA1/MD5/SHA256)</param>
		/// <returns></returns>
		public string GetFingerprint(string algorithm)
		{
			string fingerprint = "";

			try
			{
              PacketBuffer buffer = new PacketBuffer();
              CertificateObject key = this.GetKeyPair();
              if (key == null && this.GetPrivateKeyData().Length > 0)
              {
                  Certificate other = new Certificate(StringUtil.jq(this.GetPrivateKeyData()));
                  key = other.GetKeyPair();
              }

              if (key != null)
              {
                if (GetKeyAlgorithmCode() == 1)
                {
                  RsaPublicKey rsaKey = key as RsaPublicKey;
                  if (rsaKey == null && this.GetPrivateKeyData().Length > 0)
                  {
                    Certificate other = new Certificate(StringUtil.jq(this.GetPrivateKeyData()));
                    rsaKey = other.GetKeyPair() as RsaPublicKey;
                  }

                  if (rsaKey != null)
                  {
                    buffer.WriteString("ssh-rsa");
                    buffer.WriteByteArray(rsaKey.xN().z());
                    buffer.WriteByteArray(rsaKey.xG().z());
                  }
                }
                else if (GetKeyAlgorithmCode() == 2)
                {
                  DsaPublicKey dsaKey = key as DsaPublicKey;
                  if (dsaKey != null)
                  {
                    buffer.WriteString("");
                    buffer.WriteByteArray(dsaKey.BI().By().z());
                    buffer.WriteByteArray(dsaKey.BI().BL().z());
                    buffer.WriteByteArray(dsaKey.BI().BU().z());
                    buffer.WriteByteArray(dsaKey.BO().z());
                  }
                }
                else if (GetKeyAlgorithmCode() == 3)
                {
                  EcPublicKey ecKey = key as EcPublicKey;
                  if (ecKey != null)
                  {
                    EcSshWriter.r(ecKey, buffer);
                  }
                }
                else if (GetKeyAlgorithmCode() == 4)
                {
                  EdPublicKey edKey = key as EdPublicKey;
                  if (edKey != null)
                  {
                    SshPublicKeyData sshData = new SshPublicKeyData();
                    sshData.j = edKey.J().o();
                    sshData.Y = edKey.u();

                    SshEdWriter.Y(sshData, buffer);
                  }
                }
              }

							if (buffer.GetLength() > 0)
							{
								byte[] blob = buffer.ToArray();
								int hashType;
								if (StringUtil.qh(algorithm, "SHA1"))
								{	
									hashType = 7; // SHA1
								}
								else if (StringUtil.qh(algorithm, "SHA256"))
								{
									hashType = 15; // SHA256
								}
                else
                {
                  hashType = 6; // MD5
                }

								byte[] hex = StringUtil.Y(8, StringUtil.Y(hashType, blob));
								for (int index = 0; index < hex.Length; /**/)
								{
									fingerprint = fingerprint + (char)hex[index++];
									fingerprint = fingerprint + (char)hex[index++];
									if (index < hex.Length)
									{
										fingerprint += ":";
									}
								}
							}
				}
				catch (Http2Exception)
				{
				}
				return fingerprint;
		}
		public bool HasPrivateKey()
		{
			bool result = certData != null && certData.yM();
			return result;
		}
		public bool CanUseInternalApi()
		{
			bool result = useInternalApi || !Constants.l;
			return result;
		}

        /// <summary>
        /// Creates a shallow copy.
        /// </summary>
        /// <returns>Object value as an object.</returns>
        public override object Clone()
        {
            object copy;
            copy = MemberwiseClone();
            return copy;
        }
        #region Constants

        /// <summary>Key usage bit values.</summary>
        protected internal static int[] KeyUsageBits = new int[] { 128, 64, 32, 16, 8, 4, 2, 1 };

        /// <summary>
        /// Key usage names, indexed like KeyUsageBits.
        /// </summary>
        protected internal static string[] KeyUsageNames = new string[] {
		"Digital Signatures", 
		"Key Authentication", 
		"Key Encryption", 
		"Data Encryption", 
		"Key Agreement", 
		"Certificate Signing", 
		"Key Signing", 
		"Encryption Only"
    };

        #endregion
	}
}
