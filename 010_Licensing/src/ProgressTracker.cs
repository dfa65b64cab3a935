/*
 * Turns a byte count into a whole percentage of TotalBytes. It keeps the last result, which is -1
 * at first, while either value is not positive.
 */
namespace Licensing
{
    internal sealed class ProgressTracker
    {
        internal long TotalBytes = 0L;
        private int percent = -1;

        internal int ComputePercent(long transferred)
        {
            if (TotalBytes > 0L && transferred > 0L)
            {
                // Multiplying by 100 in long before dividing keeps precision, so 250 of 1000 gives
                // 25.
                percent = (int)((100L * transferred) / TotalBytes);
            }
            int result = percent;
            return result;
        }
    }
}
