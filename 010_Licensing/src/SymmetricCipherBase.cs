/*
 * Adds get/set methods over SymmetricAlgorithm's KeySize, BlockSize, FeedbackSize, IV and Key. It
 * overrides Mode so that the defined CipherMode values bypass the base setter.
 */
using System.Security.Cryptography;

namespace Licensing
{
	internal abstract class SymmetricCipherBase : SymmetricAlgorithm
	{
		public virtual int GetKeySize()
		{
			int size = KeySize;
			return size;
		}

		public virtual void SetKeySize(int size)
		{
			KeySize = size;
		}

		public virtual int GetBlockSize()
		{
			int size = BlockSize;
			return size;
		}

		public virtual void SetBlockSize(int size)
		{
			BlockSize = size;
		}

		public virtual int GetFeedbackSize()
		{
			int size = FeedbackSize;
			return size;
		}

		public virtual void SetFeedbackSize(int size)
		{
			FeedbackSize = size;
		}

		public virtual byte[] GetIV()
		{
			byte[] iv = IV;
			return iv;
		}

		public virtual void SetIV(byte[] iv)
		{
			// Cloned before assignment so later edits to the caller's array leave the stored IV
			// unchanged; a null argument throws NullReferenceException.
			IV = (byte[])iv.Clone();
		}

		public virtual byte[] GetKey()
		{
			byte[] key = Key;
			return key;
		}

		public virtual void SetKey(byte[] key)
		{
			Key = (byte[])key.Clone();
		}

		public override CipherMode Mode
		{
			get
			{
				CipherMode mode = base.Mode;
				return mode;
			}
			set
			{
				// CBC through CFB plus CTS are all five defined CipherMode values; they skip
				// base.Mode and go straight to ModeValue, so only other values reach the base
				// setter.
				bool known = value == CipherMode.CTS || (value >= CipherMode.CBC && value <= CipherMode.CFB);
				if (!known)
				{
					base.Mode = value;
				}
				ModeValue = value;
			}
		}
	}
}
