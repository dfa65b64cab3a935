/*
 * Wraps one status byte of the SASL message header. The static bytes 1 to 5 are the codes
 * SaslTransport compares against, always through GetValue, because FromByte creates a new instance
 * on every call.
 */
namespace Licensing
{
	internal class SaslStatus
	{
		private readonly byte value;

		public static byte Start = 1;

		public static byte Ok = 2;

		public static byte Bad = 3;

		public static byte Error = 4;

		public static byte Complete = 5;

		public SaslStatus(byte value)
		{
			this.value = value;
		}

		public byte GetValue()
		{
			byte result = value;
			return result;
		}

		public static SaslStatus FromByte(byte value)
		{
			SaslStatus status = new SaslStatus(value);
			return status;
		}
	}
}
