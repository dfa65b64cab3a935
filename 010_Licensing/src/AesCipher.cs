/*
 * Sets up a SymmetricAlgorithm with a fixed 128-bit block, 128/192/256-bit keys, CBC mode and no
 * padding. It hands the key, IV, mode, padding and feedback size to separate encrypting and
 * decrypting transform types.
 */
using System.Security.Cryptography;

namespace Licensing
{
	internal class AesCipher : SymmetricCipherBase
	{
		public AesCipher()
		{
			AesCipher keyOwner = this;
			KeySizes[] sizes = new KeySizes[1];
			// Minimum 128, maximum 256 and step 64 allow keys of 128, 192 or 256 bits.
			sizes[0] = new KeySizes(128, 256, 64);
			keyOwner.LegalKeySizesValue = sizes;
			AesCipher blockOwner = this;
			sizes = new KeySizes[1];
			sizes[0] = new KeySizes(128, 128, 0);
			blockOwner.LegalBlockSizesValue = sizes;
			BlockSizeValue = 128;
			FeedbackSizeValue = 128;
			KeySizeValue = 256;
			ModeValue = CipherMode.CBC;
			PaddingValue = PaddingMode.None;
		}

		public override void GenerateKey()
		{
			// KeySizeValue is in bits, so the default 256 asks for 32 bytes, and SetKey stores a
			// clone of what J returns.
			SetKey(CryptoHelper.J(KeySizeValue / 8));
		}

		public override void GenerateIV()
		{
			SetIV(CryptoHelper.J(BlockSizeValue / 8));
		}

		public override ICryptoTransform CreateDecryptor(byte[] rgbKey, byte[] rgbIV)
		{
			// Mode, padding and feedback size are passed as values, so changing them later affects
			// only transforms created afterwards.
			ICryptoTransform transform = new CCw(rgbKey, rgbIV, ModeValue, PaddingValue, FeedbackSizeValue);
			return transform;
		}

		public override ICryptoTransform CreateEncryptor(byte[] rgbKey, byte[] rgbIV)
		{
			ICryptoTransform transform = new Cjr(rgbKey, rgbIV, ModeValue, PaddingValue, FeedbackSizeValue);
			return transform;
		}
	}
}
