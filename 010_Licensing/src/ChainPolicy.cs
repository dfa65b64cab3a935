/*
 * Pairs an integer policy type with a PolicyInfo value embedded by value.
 */
namespace Licensing
{
    internal struct ChainPolicy
    {
        public int PolicyType;
        public PolicyInfo Policy;
    }
}
