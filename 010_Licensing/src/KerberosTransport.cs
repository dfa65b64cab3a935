/*
 * Produces the tokens of a GSSAPI SASL exchange through settings held in configBuilder.
 * ProcessToken dispatches on the SASL status. At Start, Initialize passes credentials, the user
 * and service names, the retry count, the KDC and a checksum string to configBuilder, and returns
 * the token it yields. On Ok, CreateResponse parses the server's challenge and builds a reply. On
 * Complete, an empty array is returned. Start must come before Ok, since only Initialize
 * configures configBuilder, which CreateResponse then calls.
 */
using EvdeFen.Sql;
using System;
using System.IO;

namespace Licensing {
	class KerberosTransport : IStreamSource {
		/// <summary>
		/// Constructor
		/// </summary>
		public KerberosTransport(int maxRetry, string kdc, string realm, string serviceName, string userName, string password, string keytabFile) {
			this.maxRetry = maxRetry;
			this.kdc = kdc;
			this.serviceName = serviceName;
			this.realm = realm;
			this.userName = userName;
			this.password = password;
			this.keytabFile = keytabFile;
			configBuilder = new KerberosConfig();
		}

		public string GetMechanism() {
			return "GSSAPI";
		}

		public bool HasInitialResponse() {
			return true;
		}

		public byte[] ProcessToken(SaslStatus status, byte[] challenge) {
			if (status.GetValue() == SaslStatus.Start) {
				Initialize();
				return token;
			} else if (status.GetValue() == SaslStatus.Ok) {
				return CreateResponse(challenge);
			} else if (status.GetValue() == SaslStatus.Complete) {
				return new byte[0];
			}

			// Any other status returns null rather than throwing.
			return null;
		}

		public bool IsEstablished() {
			return this.isEstablished;
		}

		internal KerberosConfig configBuilder = null;
		internal bool isEstablished = false;
		private int maxRetry = 0;
		private string serviceName;
		private string realm;
		private string kdc;
		private string userName = null;
		private string password = null;
		private byte[] token = null;
		private string keytabFile = null;

		/// <summary>
		/// Init
		/// </summary>
		private void Initialize() {
			string serverName = this.userName;
			// The service name is joined to the realm as service@realm.
			string hostName = this.serviceName + "@" + realm;

			// A keytab path that qV does not flag takes priority, and the password is then never
			// passed to configBuilder.
			if (!ExpressionUtil.qV(keytabFile)) {
				configBuilder.J("KerberosKeytabFile=" + keytabFile);
			} else {
				configBuilder.g(this.password);
			}

			configBuilder.n(serverName);
			configBuilder.X(hostName);
			configBuilder.p(maxRetry);
			configBuilder.s(kdc);

			try {
				// The checksum payload is 24 bytes: a 4-byte little-endian value 16, then 16 and 4
				// zero bytes. It is encoded by jww.g and passed as text.
				BinaryWriterBase msg = new ByteBufferWriter();
				msg.WriteInt32LE(16);
				msg.WriteBytes(new byte[16]);
				msg.WriteBytes(new byte[4]);
				string checkSumStr = "GSSChecksum=" + System.Text.Encoding.UTF8.GetString(jww.g(msg.GetBytes(), false));
				configBuilder.J(checkSumStr);

				configBuilder.q();
				this.token = configBuilder.J();
			} catch (Exception e) {
				// Any failure is wrapped in ExceptionText, and token is left unset because it is
				// assigned last.
				throw new ExceptionText(e);
			}
		}

		/// <summary>
		/// Response
		/// </summary>
		/// <param name="challenge"></param>
		/// <returns></returns>
		private byte[] CreateResponse(byte[] challenge) {
			bool isClientFirstMessage = false;
			byte[] returnByteArray;

			try {
				BinaryReaderBase hear = new ByteArrayReader(challenge);
				// The header is read in order: a big-endian 16-bit id, a flags byte, one skipped
				// byte, a 16-bit checksum length and another 16-bit field. The id must be 1284 and
				// the flags byte must not have bit value 2 set.
				int tokId = hear.ReadInt16BE();
				int flags = hear.ReadUnsignedByte() & 2;
				if ((flags & 2) == 2) {
					isClientFirstMessage = true;
				}

				if (tokId != 1284 || isClientFirstMessage) {
					throw new ExceptionText("Unsupported GSS Token Type : [" + tokId + "]");
				}

				hear.ReadUnsignedByte();
				int checkSumLen = hear.ReadInt16BE();
				hear.ReadInt16BE();

				// checkSumStart counts the bytes between the 16-byte header and the trailing
				// checksum. For example, a 60-byte challenge with checkSumLen 12 gives 60 - 16 -
				// 12 = 32. checkSumData then gets 48 bytes: 32 copied from offset 16, and 16
				// filled by the new header below.
				int checkSumStart = challenge.Length - 16 - checkSumLen;
				byte[] checkSumData = new byte[(checkSumStart + 16)];
				ArrayCopier.Q(challenge, 16, checkSumData, 0, checkSumStart);

				BinaryWriterBase hear2 = new ByteBufferWriter();
				hear2.WriteInt16BE(1284);
				hear2.WriteByte(0);
				hear2.WriteByte(255);
				hear2.WriteInt32BE(0);
				long ms = ArrayCopier.e();
				hear2.WriteInt64BE(ms);
				ArrayCopier.Q(hear2.GetBytes(), 0, checkSumData, checkSumStart, hear2.GetSize());

				// configBuilder is given the payload plus the rebuilt header, together with the
				// value 24, as text. The string it returns is turned into bytes by jww.jP and
				// placed at the end of the reply.
				string mes = "GSSCalcChecksum=" + 24 + "," + System.Text.Encoding.UTF8.GetString(jww.g(checkSumData, false));
				string message = configBuilder.J(mes);

				byte[] data = jww.jP(System.Text.Encoding.UTF8.GetBytes(message));

				// The reply reuses the writer. It holds the same id and marker bytes, then the new
				// checksum's length, a zero field, the same ms value, the copied payload, and
				// finally the checksum bytes.
				hear2.Clear();
				hear2.WriteInt16BE(1284);
				hear2.WriteByte(0);
				hear2.WriteByte(255);
				hear2.WriteInt16BE(data.Length);
				hear2.WriteInt16BE(0);
				hear2.WriteInt64BE(ms);
				hear2.WriteRaw(checkSumData, 0, checkSumStart);
				hear2.WriteBytes(data);
				returnByteArray = hear2.GetBytes();
			} catch (IOException e) {
				throw new ExceptionText(e);
			}

			return returnByteArray;
		}

	}
}
