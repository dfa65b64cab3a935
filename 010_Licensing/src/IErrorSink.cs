/*
 * Three Report overloads: an Exception, a message, or a source plus a message.
 */
using System;

namespace Licensing
{
    internal interface IErrorSink
    {
        void Report(Exception error);
        void Report(string message);
        void Report(string source, string message);
    }
}
