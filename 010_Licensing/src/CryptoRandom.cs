/*
 * Derives a Random whose integers and doubles all come from bytes requested through CryptoHelper.C
 * into one reused 4-byte buffer, and whose ranged Next scales NextDouble. ChainProduct keeps an
 * integer Product, starting at 1. Each combining method either multiplies Product by F's result or
 * calls g, depending on how Product compares.
 */
using System;
using System.Security.Cryptography;
namespace Licensing
{
    
    internal sealed class CryptoRandom : Random
    {
        private RandomNumberGenerator rng = CryptoHelper.o("RNG");
        /// <summary>
        /// Next and NextDouble share this buffer, and each call overwrites it.
        /// </summary>
        private byte[] buffer = new byte[4];
        
        public override int Next()
        {
            NextBytes(buffer);
            // The sign bit is cleared so that, like Random.Next, the value is never negative.
            int num = BitConverter.ToInt32(buffer, 0) & int.MaxValue;
            return num;
        }
        
        public override int Next(int maxValue)
        {
            bool flag = maxValue >= 0;
            if (!flag)
            {
                throw new ArgumentOutOfRangeException("maxValue");
            }
            // A maxValue of 0 reaches Next(0, 0), which returns 0.
            int result = this.Next(0, maxValue);
            return result;
        }
        
        public override int Next(int minValue, int maxValue)
        {
            bool flag = minValue <= maxValue;
            if (!flag)
            {
                throw new ArgumentOutOfRangeException("minValue is greater than maxValue.");
            }
            // The value is shifted by -0.5, rounded away from zero, then clamped to [minValue,
            // maxValue]. For 0..10, a NextDouble of 0.5 gives 4.5, which rounds to 5. A NextDouble
            // of 0 gives -0.5, which rounds to -1 and is clamped to 0. The largest NextDouble
            // gives about 9.4999, which rounds to 9.
            int result = (int)Math.Min(Math.Max(Math.Round((double)minValue + this.NextDouble() * ((double)maxValue - (double)minValue) - 0.5, 0, MidpointRounding.AwayFromZero), (double)minValue), (double)maxValue);
            return result;
        }
        
        public override void NextBytes(byte[] b)
        {
            bool flag = !(b == null);
            if (!flag)
            {
                throw new ArgumentOutOfRangeException("buffer");
            }
            CryptoHelper.C(this.rng, b, 0, b.Length);
        }
        
        public override double NextDouble()
        {
            this.NextBytes(this.buffer);
            uint num = BitConverter.ToUInt32(this.buffer, 0);
            // Dividing by 2^32 keeps the result in [0, 1); a raw value of 2147483648 gives 0.5.
            double result = (double)num / 4.294967296E+09;
            return result;
        }
    }
    
    internal sealed class ChainProduct : Operand
    {
        internal int Product = 1;
        
        internal ChainProduct() : base()
        {
        }
        
        internal ChainProduct(int n) : base(n)
        {
        }
        
        /// <summary>
        /// Equal Products go to g, and differing ones scale Product by F(i); MergeChain makes the
        /// opposite choice.
        /// </summary>
        internal void CombineChain(ChainProduct i)
        {
            bool flag = this.Product == i.Product;
            if (flag)
            {
                this.g(i);
            }
            else
            {
                this.Product *= this.F(i);
            }
        }
        
        internal void AbsorbOperand(Operand i)
        {
            // Only a Product of 1 hands i to g; any other value is multiplied by F(i).
            bool flag = this.Product == 1;
            if (flag)
            {
                this.g(i);
            }
            else
            {
                this.Product *= this.F(i);
            }
        }
        
        internal void MergeChain(ChainProduct i)
        {
            bool flag = this.Product == i.Product;
            if (flag)
            {
                this.Product *= this.F(i);
            }
            else
            {
                this.g(i);
            }
        }
        
        public override string ToString()
        {
            ValueFormatter k = new ValueFormatter(this, this.Product);
            string result = k.ToString();
            return result;
        }
    }
}
