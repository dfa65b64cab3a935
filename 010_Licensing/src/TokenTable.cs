/*
 * Six static string-to-int dictionaries shared across the process. None is initialized in this
 * class, so each reads null until some code assigns it. The class is sealed and has no instance
 * members.
 */
using System.Collections.Generic;

namespace Licensing
{
    internal sealed class TokenTable
    {
        internal static Dictionary<string, int> TokenIds;

        internal static Dictionary<string, int> LabelIds;

        internal static Dictionary<string, int> SelectIds;

        internal static Dictionary<string, int> HeaderIds;

        internal static Dictionary<string, int> IndexIds;

        internal static Dictionary<string, int> QueryIds;
    }
}
