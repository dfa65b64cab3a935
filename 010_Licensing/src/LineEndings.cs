/*
 * Holds the platform's newline sequence as a shared, writable static value.
 */
using System;

namespace Licensing
{
internal class LineEndings
{
    public static string NewLine = Environment.NewLine;
}
}
