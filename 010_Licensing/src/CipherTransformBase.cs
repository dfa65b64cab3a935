/*
 * Holds the ICryptoTransform plumbing shared by the block transforms, while subclasses implement
 * the abstract per-mode routines. The constructor fixes a key copy, block sizes, mode, padding and
 * feedback size. TransformBlock checks bounds, trims input to whole blocks, and calls
 * TransformByMode, which routes to one routine. CTS is built here on top of TransformCbc: trailing
 * input waits in carryBuffer between calls, so that carry state belongs to the instance and
 * persists across successive TransformBlock calls.
 */
using System;
using System.Security.Cryptography;
using System.Diagnostics.Eventing;

namespace Licensing
{
	internal abstract class CipherTransformBase : ICryptoTransform, IDisposable
	{
		public abstract byte[] TransformFinalBlock(byte[] inputBuffer, int inputOffset, int inputCount);
		protected abstract void TransformEcb(byte[] input, int inputOffset, int inputCount, byte[] output, int outputOffset);
		protected abstract void TransformCbc(byte[] input, int inputOffset, int inputCount, byte[] output, int outputOffset);
		protected abstract void TransformOfb(byte[] input, int inputOffset, int inputCount, byte[] output, int outputOffset);
		protected abstract void TransformOfb8(byte[] input, int inputOffset, int inputCount, byte[] output, int outputOffset);
		protected abstract void TransformCfb(byte[] input, int inputOffset, int inputCount, byte[] output, int outputOffset);
		protected abstract void TransformCfb8(byte[] input, int inputOffset, int inputCount, byte[] output, int outputOffset);
		protected abstract void TransformDirect(byte[] input, int inputOffset, int inputCount, byte[] output, int outputOffset);
		protected abstract byte[] FinalizeBuffer(byte[] input, int inputOffset, int inputCount);

		protected bool reusable = false;
		protected bool multipleBlocks = false;
		protected int inputBlockSize = 0;
		protected int outputBlockSize = 0;
		protected int feedbackSize = 0;
		protected byte[] blockBuffer = null;
		protected byte[] key = null;
		protected CipherMode mode = CipherMode.ECB;
		protected PaddingMode padding = PaddingMode.None;
		/// <summary>
		/// When true, TransformBlock skips mode dispatch and whole-block trimming and gives the
		/// full input to TransformDirect.
		/// </summary>
		protected bool pendingTransform = false;
		/// <summary>
		/// Input held back by TransformCts; carryLength counts the valid bytes at the start of this
		/// array.
		/// </summary>
		protected byte[] carryBuffer = null;
		protected int carryLength = 0;

		private bool disposed = false;

		protected CipherTransformBase(byte[] keyBytes, int inputSize, int outputSize, CipherMode cipherMode, PaddingMode paddingMode, int feedback)
		{
			inputBlockSize = inputSize;
			outputBlockSize = outputSize;
			feedbackSize = feedback;
			mode = cipherMode;
			padding = paddingMode;
			// The key is cloned, so later edits to the caller's array do not reach this transform;
			// a null key stays null.
			key = keyBytes != null ? (byte[])keyBytes.Clone() : null;
			blockBuffer = new byte[inputBlockSize];
			// Two blocks are enough because TransformCts never leaves more than 2 * inputBlockSize
			// bytes pending.
			carryBuffer = new byte[inputBlockSize * 2];
			carryLength = 0;
		}

		public virtual bool GetReusable()
		{
			bool value = reusable;
			return value;
		}

		public virtual bool GetMultipleBlocks()
		{
			bool value = multipleBlocks;
			return value;
		}

		public virtual int GetInputBlockSize()
		{
			int value = inputBlockSize;
			return value;
		}

		public virtual int GetOutputBlockSize()
		{
			int value = outputBlockSize;
			return value;
		}

		public virtual bool CanReuseTransform
		{
			get
			{
				bool value = GetReusable();
				return value;
			}
		}

		public virtual bool CanTransformMultipleBlocks
		{
			get
			{
				bool value = GetMultipleBlocks();
				return value;
			}
		}

		public virtual int InputBlockSize
		{
			get
			{
				int value = GetInputBlockSize();
				return value;
			}
		}

		public virtual int OutputBlockSize
		{
			get
			{
				int value = GetOutputBlockSize();
				return value;
			}
		}

		/// <summary>
		/// Release only records that disposal happened; repeated calls from Dispose or the
		/// finalizer leave the flag true and do nothing else.
		/// </summary>
		protected virtual void Release(bool disposing)
		{
			bool notDisposed = !disposed;
			if (notDisposed)
			{
				disposed = true;
			}
		}

		~CipherTransformBase()
		{
			Release(false);
		}

		public void Dispose()
		{
			Release(true);
		}

		public int TransformBlock(byte[] inputBuffer, int inputOffset, int inputCount, byte[] outputBuffer, int outputOffset)
		{
			int written;
			bool valid = inputOffset + inputCount <= inputBuffer.Length;
			if (!valid)
			{
				throw new Exception("Input offset and length combination goes beyond bounds of array.");
			}
			// The output check reuses inputCount, so the output must have room for the whole input
			// even when fewer bytes get written.
			valid = outputOffset + inputCount <= outputBuffer.Length;
			if (!valid)
			{
				throw new Exception("Output offset and length combination goes beyond bounds of array.");
			}
			valid = !pendingTransform;
			if (!valid)
			{
				TransformDirect(inputBuffer, inputOffset, inputCount, outputBuffer, outputOffset);
				written = inputCount;
			}
			else
			{
				valid = mode == CipherMode.CFB || mode == CipherMode.OFB;
				if (!valid)
				{
					// Modes other than CFB and OFB take whole blocks only: 37 bytes with a 16-byte
					// block become 32, and the last 5 are left out of this call.
					inputCount = inputCount / inputBlockSize * inputBlockSize;
				}
				written = TransformByMode(inputBuffer, inputOffset, inputCount, outputBuffer, outputOffset);
			}
			return written;
		}

		public int TransformByMode(byte[] input, int inputOffset, int inputCount, byte[] output, int outputOffset)
		{
			int written;
			bool other = !(mode == CipherMode.ECB);
			if (!other)
			{
				this.TransformEcb(input, inputOffset, inputCount, output, outputOffset);
			}
			else
			{
				other = !(mode == CipherMode.CBC);
				if (!other)
				{
					TransformCbc(input, inputOffset, inputCount, output, outputOffset);
				}
				else
				{
					other = !(mode == CipherMode.OFB);
					if (!other)
					{
						// A feedbackSize of exactly 8 selects the byte-wise variant; any other
						// value uses the full-width routine.
						other = !(feedbackSize == 8);
						if (!other)
						{
							TransformOfb8(input, inputOffset, inputCount, output, outputOffset);
						}
						else
						{
							TransformOfb(input, inputOffset, inputCount, output, outputOffset);
						}
					}
					else
					{
						other = !(mode == CipherMode.CFB);
						if (!other)
						{
							other = !(feedbackSize == 8);
							if (!other)
							{
								TransformCfb8(input, inputOffset, inputCount, output, outputOffset);
							}
							else
							{
								TransformCfb(input, inputOffset, inputCount, output, outputOffset);
							}
						}
						else
						{
							other = !(mode == CipherMode.CTS);
							if (!other)
							{
								// CTS reports the bytes actually written, which can be fewer than
								// inputCount.
								written = TransformCts(input, inputOffset, inputCount, output, outputOffset);
								return written;
							}
						}
					}
				}
			}
			// ECB, CBC, OFB and CFB report every input byte as written.
			written = inputCount;
			return written;
		}

		protected int TransformCts(byte[] input, int inputOffset, int inputCount, byte[] output, int outputOffset)
		{
			int processed = 0;
			// The loop advances in whole blocks while more than two blocks would stay pending.
			// With a 16-byte block, no carry and 40 input bytes: 40 > 32 gives processed 16, and
			// 24 is not > 32. So 16 bytes are encrypted and 24 carried.
			while (carryLength + inputCount - processed > 2 * inputBlockSize)
			{
				processed += inputBlockSize;
			}
			byte[] combined;
			int result;
			bool nothing = processed <= 0;
			if (!nothing)
			{
				// Carried bytes go first so the CBC step sees the stream in order; the unprocessed
				// tail of combined becomes the new carry.
				combined = new byte[carryLength + inputCount];
				Array.Copy(carryBuffer, 0, combined, 0, carryLength);
				Array.Copy(input, inputOffset, combined, carryLength, inputCount);
				TransformCbc(combined, 0, processed, output, outputOffset);
				carryLength = combined.Length - processed;
				Array.Copy(combined, processed, carryBuffer, 0, carryLength);
			}
			else
			{
				// At most two blocks are pending, so appending still fits in carryBuffer and zero
				// bytes are reported. When the call comes through TransformBlock, input is already
				// whole blocks, so carryLength stays a multiple of inputBlockSize.
				Array.Copy(input, inputOffset, carryBuffer, carryLength, inputCount);
				carryLength += inputCount;
			}
			result = processed;
			return result;
		}
	}
}
