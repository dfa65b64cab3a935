/*
 * Wraps a license key byte array as a License; LicenseKey returns "" when the array is null,
 * otherwise converts it through LicenseUtil.s.
 */
using System.ComponentModel;

namespace Licensing
{
    internal sealed class EmbeddedLicense : License
    {
		public byte[] KeyData = null;
		
		public EmbeddedLicense(byte[] keyData)
		{
			KeyData = keyData;
		}
		
		public override string LicenseKey {
			get {
				if (KeyData == null) {
					return "";
				}
				return LicenseUtil.s(KeyData, 0, KeyData.Length);
			}
		}

        public override void Dispose()
        {
            KeyData = null;
        }
	}
}
