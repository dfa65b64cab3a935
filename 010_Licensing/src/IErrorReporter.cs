/*
 * Logs either a message string or an Exception, each with an integer level.
 */
using System;

namespace Licensing
{
    internal interface IErrorReporter
    {
        void LogMessage(string message, int level);
        void LogException(Exception error, int level);
    }
}
