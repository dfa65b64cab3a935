/*
 * Returns a new GUID's 32-bit hash code as lowercase hexadecimal of at most eight digits.
 */
namespace Licensing
{
    internal class UniqueTokenGenerator
    {
        public static string NewToken()
        {
            string zL = System.Guid.NewGuid().GetHashCode().ToString("x");
            return zL;
        }
    }
}
