/*
 * Decides whether a server certificate is accepted by comparing it with an "sslcert" setting, and
 * logs each decision. ValidateFromConfig reads the setting and a log name from a variable scope
 * and passes them to ValidateCertificate. A null, empty or "trusted" setting gives the caller's
 * default, and "*" accepts anything. Any other setting is tested against each certificate that
 * CertMatcher parses from the server bytes into a CertificateCapture list. Every return path of
 * ValidateCertificate logs through LogUserAuthorization first, and any exception during matching
 * becomes a rejection.
 */
using System;

namespace Licensing
{
	internal class CertificateValidator
	{
		protected internal NodeList OutputBuffer = new NodeList();

		protected internal byte[] CertData = null;

		protected internal bool Trusted = true;

		protected internal NodeList ErrorBuffer = new NodeList();

		protected internal IVariableScope Config = null;

		private string certStore = null;

		private string certSubject = null;

		private string certPassword = null;

		private string certStoreType = null;

		private string certFile = null;

		private bool enabled = true;

		public static void LogUserAuthorization(string logFile, string certificate, byte[] serverCertificate, bool accepted)
		{
			// The whole body is wrapped so that a logging failure is swallowed and never changes
			// the validation result.
			try
			{
				// Nothing is logged when ExpressionUtil.qV returns true for the log name or when
				// LogWriter.Find has no writer for it. Otherwise one line, with 4 as the first
				// argument, records the setting, the server bytes rendered by hc and the outcome.
				bool noLog = ExpressionUtil.qV(logFile);
				if (!noLog)
				{
					LogWriter logWriter = LogWriter.Find(logFile);
					bool found = logWriter != null;
					if (found)
					{
						string[] values = new string[3];
						values[0] = certificate;
						values[1] = ExpressionUtil.hc(serverCertificate);
						values[2] = ExpressionUtil.qm(accepted);
						logWriter.LogFormatted(4, "User Authorized SSL Cert: [{0}] Server Cert: [{1}] Accepted: {2}", values);
					}
				}
			}
			catch (Exception)
			{
			}
		}

		public static bool ValidateFromConfig(IVariableScope config, byte[] serverCertificate, bool defaultResult)
		{
			// A null scope skips both lookups and returns defaultResult without logging.
			bool noConfig = config == null;
			bool result;
			if (noConfig)
			{
				result = defaultResult;
			}
			else
			{
				string certSetting = config.OI("sslcert");
				string logFile = config.OI("logfile");
				result = CertificateValidator.ValidateCertificate(certSetting, logFile, serverCertificate, defaultResult);
			}
			return result;
		}

		public static bool ValidateCertificate(string certSetting, string logFile, byte[] serverCertificate, bool defaultResult)
		{
			bool accepted = false;
			string text = certSetting;
			try
			{
				// Null, empty, or "trusted" in any letter case (for example "TRUSTED") counts as
				// unconfigured and yields defaultResult.
				bool configured = text != null && text.Length > 0 && !text.ToLower().Equals("trusted");
				if (configured)
				{
					bool specific = !text.Equals("*");
					if (specific)
					{
						CertificateValidator.CertificateCapture capture = new CertificateValidator.CertificateCapture();
						CertMatcher serverMatcher = new CertMatcher(capture);
						// The server bytes are parsed once, and the capture receives each
						// certificate the matcher reports, so serverCerts can hold several
						// entries. If none is reported the list stays null, the K() calls below
						// throw, and the catch rejects.
						serverMatcher.G(9);
						serverMatcher.b(serverCertificate);
						serverMatcher.abk();
						ColumnList<byte[]> serverCerts = capture.GetCertificates();
						string normalized = "";
						// Spaces and colons are dropped before comparing, so "AB:CD EF" becomes
						// "ABCDEF". The result is split on semicolons, so "AA11;BB22" is tried as
						// two values.
						normalized = text.Replace(" ", "").Replace(":", "");
						CertMatcher matcher = new CertMatcher();
						bool found = normalized.IndexOf(";") > -1;
						string[] parts;
						if (found)
						{
							parts = StringUtil2.r(normalized, ";");
						}
						else
						{
							string[] single = new string[1];
							single[0] = normalized;
							parts = single;
						}
						string[] thumbprints = parts;
						int i = 0;
						while (i < thumbprints.Length)
						{
							string thumbprint = thumbprints[i];
							for (int j = 0; j < serverCerts.K(); j++)
							{
								// The matcher is reset with X() for each certificate. An entry is
								// accepted if StringUtil2.e matches it to either o() or r() of any
								// server certificate.
								matcher.X();
								matcher.e(serverCerts.LN(j));
								found = StringUtil2.e(thumbprint, matcher.o());
								if (found)
								{
									CertificateValidator.LogUserAuthorization(logFile, text, serverCertificate, true);
									bool result = true;
									return result;
								}
								found = StringUtil2.e(thumbprint, matcher.r());
								if (found)
								{
									CertificateValidator.LogUserAuthorization(logFile, text, serverCertificate, true);
									bool result = true;
									return result;
								}
							}
							i++;
						}
						// These prefix checks use the raw setting, because removing spaces would
						// also strip them from the header text being looked for.
						found = text.StartsWith("-----BEGIN RSA PUBLIC KEY-----");
						if (found)
						{
							CertificateValidator.CertificateCapture configuredCapture = new CertificateValidator.CertificateCapture();
							matcher.X();
							// The reused matcher gets a fresh capture and is fed the configured
							// text. Every server certificate is then compared with every
							// configured one through ExpressionUtil.hx.
							matcher.Y(configuredCapture);
							matcher.G(9);
							matcher.w(text);
							matcher.abk();
							ColumnList<byte[]> configuredCerts = configuredCapture.GetCertificates();
							for (int j = 0; j < serverCerts.K(); j++)
							{
								for (int k = 0; k < configuredCerts.K(); k++)
								{
									found = ExpressionUtil.hx(serverCerts.LN(j), configuredCerts.LN(k));
									if (found)
									{
										CertificateValidator.LogUserAuthorization(logFile, text, serverCertificate, true);
										bool result = true;
										return result;
									}
								}
							}
						}
						else
						{
							found = text.StartsWith("-----BEGIN CERTIFICATE-----");
							if (found)
							{
								CertificateValidator.CertificateCapture configuredCapture = new CertificateValidator.CertificateCapture();
								matcher.X();
								matcher.Y(configuredCapture);
								matcher.G(9);
								matcher.w(text);
								matcher.abk();
								ColumnList<byte[]> configuredCerts = configuredCapture.GetCertificates();
								for (int j = 0; j < serverCerts.K(); j++)
								{
									for (int k = 0; k < configuredCerts.K(); k++)
									{
										found = ExpressionUtil.hx(serverCerts.LN(j), configuredCerts.LN(k));
										if (found)
										{
											CertificateValidator.LogUserAuthorization(logFile, text, serverCertificate, true);
											bool result = true;
											return result;
										}
									}
								}
							}
							else
							{
								// Any other text is loaded into the server matcher through I, and
								// its l() result is compared with each server certificate.
								matcher.X();
								serverMatcher.I(text);
								for (int j = 0; j < serverCerts.K(); j++)
								{
									found = ExpressionUtil.hx(serverCerts.LN(j), serverMatcher.l());
									if (found)
									{
										CertificateValidator.LogUserAuthorization(logFile, text, serverCertificate, true);
										bool result = true;
										return result;
									}
								}
							}
						}
					}
					else
					{
						// "*" accepts any server certificate without parsing it.
						CertificateValidator.LogUserAuthorization(logFile, text, serverCertificate, true);
						bool result = true;
						return result;
					}
				}
				else
				{
					CertificateValidator.LogUserAuthorization(logFile, text, serverCertificate, defaultResult);
					return defaultResult;
				}
			}
			catch (Exception)
			{
				accepted = false;
			}
			// Reached when no entry matched or after an exception, and the rejection is logged the
			// same way an acceptance is.
			CertificateValidator.LogUserAuthorization(logFile, text, serverCertificate, accepted);
			return accepted;
		}

		/// <summary>
		/// Subclasses can override this hook; the base version does nothing.
		/// </summary>
		protected virtual void Configure(IVariableScope config)
		{
		}

		/// <summary>
		/// Collects the raw bytes of each certificate reported by a CertMatcher and ignores every
		/// other callback. The list is created on the first CaptureCertificate call, so
		/// GetCertificates returns null until one arrives.
		/// </summary>
		private sealed class CertificateCapture : ResultHandler
		{
			private ColumnList<byte[]> certificates;

			public ColumnList<byte[]> GetCertificates()
			{
				ColumnList<byte[]> result = this.certificates;
				return result;
			}

			public void CaptureData(byte[] data, string subject, string issuer, string store, int index, int count)
			{
			}

			public void CaptureCertificate(byte[] data, string subject, string issuer, string store, bool isPrivate)
			{
				bool missing = this.certificates == null;
				if (missing)
				{
					this.certificates = new ColumnList<byte[]>();
				}
				this.certificates.Add(data);
			}

			public void OnStatus(int code, string message)
			{
			}

			public void OnMessage(string message, int code, string detail, int level)
			{
			}

			public void OnLine(string line)
			{
			}
		}
	}
}
