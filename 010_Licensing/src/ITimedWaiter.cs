/*
 * Wait takes a count, a TimeSpan timeout and an Action that receives a TimeSpan, and returns a
 * bool.
 */
using System;

namespace Licensing
{
    internal interface ITimedWaiter
    {
        bool Wait(int count, TimeSpan timeout, Action<TimeSpan> onElapsed);
    }
}
