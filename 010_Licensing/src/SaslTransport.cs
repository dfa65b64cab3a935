/*
 * Runs a SASL handshake over another transport, then exchanges length-prefixed data frames through
 * it. Open must succeed before Read or Write. It sends the mechanism name and the mechanism's
 * initial response, then trades status messages until the peer reports Complete. Handshake
 * messages are one status byte plus a four-byte big-endian length and the payload; data frames are
 * a four-byte big-endian length plus the payload. Writes collect in writeBuffer until Flush sends
 * them as one frame, and reads drain readBuffer, pulling one new frame when it is empty.
 */
using System;
using System.Text;

namespace Licensing
{
	internal class SaslTransport : ITransport
	{
		protected internal sealed class SaslResponse
		{
			public SaslStatus Status;

			public byte[] Payload;

			public SaslResponse(SaslStatus status, byte[] payload)
			{
				Status = status;
				Payload = payload;
			}
		}

		public static class Int32Codec
		{
			/// <summary>
			/// Four-byte big-endian codec: 258 is encoded as 00 00 01 02, and those bytes decode
			/// back to 258.
			/// </summary>
			public static int DecodeInt32(byte[] buffer)
			{
				int num = ReadInt32At(buffer, 0);
				return num;
			}

			public static void EncodeInt32(int value, byte[] buffer)
			{
				WriteInt32At(value, buffer, 0);
			}

			public static void WriteInt32At(int value, byte[] buffer, int offset)
			{
				buffer[offset] = (byte)((255 & (value >> 24)) & 0xFF);
				buffer[offset + 1] = (byte)((255 & (value >> 16)) & 0xFF);
				buffer[offset + 2] = (byte)((255 & (value >> 8)) & 0xFF);
				buffer[offset + 3] = (byte)(255 & value & 0xFF);
			}

			public static int ReadInt32At(byte[] buffer, int offset)
			{
				// Each byte is masked before shifting so it counts as unsigned. A first byte of
				// 0x80 or more gives a negative int.
				int num = (((((buffer[offset] & 0xFF) << 24) | ((buffer[offset + 1] & 0xFF) << 16)) | ((buffer[offset + 2] & 0xFF) << 8)) | (buffer[offset + 3] & 0xFF));
				return num;
			}
		}

		private ITransport underlyingTransport;

		private string serverName;

		private string mechanismName;

		private ISaslMechanism mechanism;

		private bool isOpen = false;

		/// <summary>
		/// Holds whatever remains of the last frame received.
		/// </summary>
		private ByteArrayTransport readBuffer = new ByteArrayTransport();

		private readonly GrowableByteBuffer writeBuffer = new GrowableByteBuffer(1024);

		/// <summary>
		/// Five-byte header reused by both SendMessage and ReceiveMessage, so it holds whichever of
		/// them ran last.
		/// </summary>
		private readonly byte[] messageHeader = new byte[5];

		public SaslTransport(string serverName, ITransport transport, ISaslMechanism mechanism)
		{
			this.mechanism = mechanism;
			this.serverName = serverName;
			underlyingTransport = transport;
			mechanismName = mechanism.GetMechanismName();
		}

		public override bool IsOpen()
		{
			bool flag = isOpen;
			return flag;
		}

		public void ReleaseResources()
		{
			Close();
		}

		protected override void Dispose(bool disposing)
		{
			ReleaseResources();
		}

		public override void Open()
		{
			// A second Open on the same instance throws AlreadyOpen.
			if (isOpen)
			{
				throw new TransportException(TransportException.ExceptionType.AlreadyOpen);
			}
			if (!underlyingTransport.IsOpen())
			{
				underlyingTransport.Open();
			}
			try
			{
				SendStart();
				SaslResponse response = null;
				// Each received message must be Ok or Complete, and the mechanism evaluates it.
				// Complete ends the handshake; otherwise the mechanism's reply is sent back with
				// status Ok, or Complete once the mechanism reports done.
				while (!mechanism.IsComplete())
				{
					response = ReceiveMessage();
					if (response.Status.GetValue() != SaslStatus.Complete && response.Status.GetValue() != SaslStatus.Ok)
					{
						throw new TransportException(TransportException.ExceptionType.Unknown, "unexpected sasl response status {" + response.Status + "}.");
					}
					byte[] array = mechanism.EvaluateResponse(response.Status, response.Payload);
					if (response.Status.GetValue() == SaslStatus.Complete)
					{
						isOpen = true;
						break;
					}
					SendMessage(SaslStatus.FromByte((!mechanism.IsComplete()) ? SaslStatus.Ok : SaslStatus.Complete), array);
				}
				// Returns here when the loop ended on Complete. If no message was received,
				// because the mechanism was complete after SendStart, or if the last one was Ok,
				// one more message must arrive with status Complete.
				if (response != null && response.Status.GetValue() != SaslStatus.Ok)
				{
					return;
				}
				response = ReceiveMessage();
				if (response.Status.GetValue() != SaslStatus.Complete)
				{
					throw new TransportException(TransportException.ExceptionType.Unknown, "unexpected COMPLETE status{" + response.Status + "}.");
				}
				if (response.Status.GetValue() == SaslStatus.Complete)
				{
					isOpen = true;
				}
			}
			catch (TransportException ex)
			{
				// Any TransportException during the handshake is rethrown as NotOpen with the
				// original message appended, and isOpen stays false.
				throw new TransportException(TransportException.ExceptionType.NotOpen, "Failed to open SASL Transport: " + ex.Message);
			}
		}

		public override void Close()
		{
			underlyingTransport.Close();
			isOpen = false;
		}

		public override void Flush()
		{
			byte[] array = writeBuffer.GetBuffer();
			// The length is read before Reset. An empty buffer still sends a frame of size 0.
			int length = writeBuffer.Length();
			writeBuffer.Reset();
			// The size prefix goes out first, then the data, then the underlying transport is
			// flushed.
			WriteFrameSize(length);
			underlyingTransport.Write(array, 0, length);
			underlyingTransport.Flush();
		}

		public override int Read(byte[] buffer, int offset, int length)
		{
			if (!IsOpen())
			{
				throw new TransportException(TransportException.ExceptionType.Unknown, "SASL authentication not complete");
			}
			// Bytes left in the current frame are returned first. Only when none remain is one new
			// frame read, so a call never spans frames and may return fewer than length bytes.
			int count = readBuffer.Read(buffer, offset, length);
			int result;
			if (count > 0)
			{
				result = count;
			}
			else
			{
				try
				{
					ReadFrame();
				}
				catch (TransportException)
				{
					// Errors while reading a frame are rethrown as a TransportException without
					// the original message.
					throw new TransportException(TransportException.ExceptionType.Unknown);
				}
				result = readBuffer.Read(buffer, offset, length);
			}
			return result;
		}

		public override void Write(byte[] buffer, int offset, int length)
		{
			if (!IsOpen())
			{
				throw new TransportException(TransportException.ExceptionType.NotOpen, "SASL authentication not complete");
			}
			// The bytes are only buffered here; nothing is sent until Flush.
			writeBuffer.Write(buffer, offset, length);
		}

		protected internal void SendMessage(SaslStatus status, byte[] payload)
		{
			if (payload == null)
			{
				// A null payload is sent with length 0.
				payload = new byte[0];
			}
			messageHeader[0] = status.GetValue();
			// The status goes at index 0 and the payload length, big-endian, at indexes 1 to 4. A
			// 3-byte payload with status Ok gives the header 02 00 00 00 03.
			Int32Codec.WriteInt32At(payload.Length, messageHeader, 1);
			underlyingTransport.Write(messageHeader);
			underlyingTransport.Write(payload);
			underlyingTransport.Flush();
		}

		protected internal SaslResponse ReceiveMessage()
		{
			underlyingTransport.ReadAll(messageHeader, 0, messageHeader.Length);
			byte statusByte = messageHeader[0];
			SaslStatus status = SaslStatus.FromByte(statusByte);
			if (status == null)
			{
				throw CreateError(SaslStatus.FromByte(SaslStatus.Error), "Invalid status " + statusByte);
			}
			int length = Int32Codec.ReadInt32At(messageHeader, 1);
			// Lengths outside 0..104857600 (100 × 1024 × 1024) are rejected before any allocation.
			// CreateError reports the problem to the peer with an Error message and throws.
			if (length < 0 || length > 104857600)
			{
				throw CreateError(SaslStatus.FromByte(SaslStatus.Error), "Invalid payload header length: " + length);
			}
			byte[] payload = new byte[length];
			underlyingTransport.ReadAll(payload, 0, payload.Length);
			// A Bad or Error status from the peer becomes a TransportException carrying the
			// payload decoded as UTF-8 text.
			if (status.GetValue() == SaslStatus.Bad || status.GetValue() == SaslStatus.Error)
			{
				string message;
				try
				{
					message = Encoding.UTF8.GetString(payload);
				}
				catch (Exception)
				{
					throw new TransportException(TransportException.ExceptionType.Unknown);
				}
				throw new TransportException(TransportException.ExceptionType.Unknown, "Peer indicated failure: " + message);
			}
			return new SaslResponse(status, payload);
		}

		protected internal int ReadFrameSize()
		{
			byte[] array = new byte[4];
			underlyingTransport.ReadAll(array, 0, array.Length);
			int num = Int32Codec.DecodeInt32(array);
			return num;
		}

		protected internal void WriteFrameSize(int size)
		{
			byte[] array = new byte[4];
			Int32Codec.EncodeInt32(size, array);
			underlyingTransport.Write(array);
		}

		private void ReadFrame()
		{
			int size = ReadFrameSize();
			if (size < 0)
			{
				throw new TransportException(TransportException.ExceptionType.Unknown, "Read a negative frame size (" + size + ")!");
			}
			// The buffer starts at no more than 65536 bytes and doubles, capped at size, as data
			// arrives, so a large declared size is not allocated before its bytes come in. For
			// size 200000 the buffer grows 65536, 131072, 200000.
			byte[] array = new byte[Math.Min(size, 65536)];
			int read = 0;
			while (read < size)
			{
				if (read == array.Length)
				{
					byte[] larger = new byte[(int)Math.Min((long)size, (long)array.Length * 2)];
					Buffer.BlockCopy(array, 0, larger, 0, read);
					array = larger;
				}
				int count = array.Length - read;
				// Each pass reads enough bytes to fill the current buffer. A size of 0 skips the
				// loop and loads an empty buffer.
				underlyingTransport.ReadAll(array, read, count);
				read += count;
			}
			// Replaces readBuffer's window with this frame.
			readBuffer.LoadBuffer(array);
		}

		protected internal TransportException CreateError(SaslStatus status, string message)
		{
			try
			{
				// Tries to send the message to the peer with the given status. If sending fails,
				// that failure is added to the text. The method then throws in every case; the
				// return type only lets callers write throw CreateError(...).
				SendMessage(status, Encoding.UTF8.GetBytes(message));
			}
			catch (Exception ex)
			{
				message = message + "\nAlso, could not send response: " + ex.ToString();
			}
			throw new TransportException(TransportException.ExceptionType.Unknown, message);
		}

		private void SendStart()
		{
			byte[] array = new byte[0];
			// A mechanism with an initial response evaluates an empty challenge here; otherwise an
			// empty payload is sent.
			if (mechanism.HasInitialResponse())
			{
				array = mechanism.EvaluateResponse(SaslStatus.FromByte(SaslStatus.Start), array);
			}
			byte[] bytes = Encoding.UTF8.GetBytes(mechanismName);
			SendMessage(SaslStatus.FromByte(SaslStatus.Start), bytes);
			// The second message carries status Complete if the mechanism already reports
			// complete, and Ok otherwise.
			SendMessage(SaslStatus.FromByte((!mechanism.IsComplete()) ? SaslStatus.Ok : SaslStatus.Complete), array);
			underlyingTransport.Flush();
		}
	}
}
