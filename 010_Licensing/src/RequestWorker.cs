/*
 * Holds one deferred call to a RequestSink and makes it later under the sink's lock object. Each
 * Schedule method records an action code and its arguments, replacing whatever was pending.
 * RunPending takes the action and clears it, calls the matching sink method, then hands the lock
 * object to CacheOps.X, all inside the lock. IsIdle reports whether an action is waiting.
 */
namespace Licensing
{
    internal sealed class RequestWorker
    {
        private const int ActionNone = 0;
        private const int ActionText = 2;
        private const int ActionUpload = 3;
        private const int ActionOpen = 4;
        private const int ActionClose = 5;
        private const int ActionGeneric = 6;
        private const int ActionPath = 7;
        private const int ActionRelease = 8;

        private RequestSink sink;
        /// <summary>
        /// Taken from the sink's m, so RunPending locks the same object the sink uses rather than
        /// one of its own.
        /// </summary>
        private object syncRoot;
        private int pendingAction;
        private Http2Exception error;
        private string path;
        private object firstArgument;
        private object secondArgument;
        private byte[] uploadData;
        private string uploadName;
        private string uploadType;
        private string text;
        private bool[] flags;

        internal RequestWorker(RequestSink target)
        {
            sink = target;
            syncRoot = target.m;
        }

        internal void ScheduleOpen(Http2Exception exception)
        {
            pendingAction = ActionOpen;
            error = exception;
        }

        internal void SchedulePath(string value, Http2Exception exception)
        {
            pendingAction = ActionPath;
            path = value;
            error = exception;
        }

        internal void ScheduleClose(Http2Exception exception)
        {
            pendingAction = ActionClose;
            error = exception;
        }

        /// <summary>
        /// The text field is shared with ScheduleText, so whichever of the two runs last sets the
        /// value the sink receives.
        /// </summary>
        internal void ScheduleUpload(byte[] data, string name, string type, string value, bool[] options)
        {
            pendingAction = ActionUpload;
            uploadData = data;
            uploadName = name;
            uploadType = type;
            text = value;
            flags = options;
        }

        internal void ScheduleText(string value)
        {
            pendingAction = ActionText;
            text = value;
        }

        internal void ScheduleRelease(Http2Exception exception)
        {
            pendingAction = ActionRelease;
            error = exception;
            // The two extra arguments are read only by the generic action, so they are cleared
            // here.
            firstArgument = null;
            secondArgument = null;
        }

        internal void RunPending()
        {
            int action;
            lock (syncRoot)
            {
                // The action is cleared before dispatch, so a later RunPending makes no sink call
                // unless something new was scheduled. ActionNone and any unlisted code fall
                // through the switch without a call.
                action = pendingAction;
                pendingAction = ActionNone;
                switch (action)
                {
                    case ActionText:
                        sink.Xs(text);
                        break;
                    case ActionUpload:
                        sink.l(uploadData, uploadName, uploadType, text, flags);
                        break;
                    case ActionGeneric:
                        sink.C(error, firstArgument, secondArgument);
                        break;
                    case ActionRelease:
                        sink.XJ(error);
                        break;
                    case ActionOpen:
                        sink.Xf(error);
                        break;
                    case ActionPath:
                        sink.pO(path, error);
                        break;
                    case ActionClose:
                        sink.XW(error);
                        break;
                }
                // CacheOps.X runs on every RunPending, including when nothing was pending.
                CacheOps.X(syncRoot);
            }
        }

        internal bool IsIdle()
        {
            bool idle = (pendingAction == ActionNone);
            return idle;
        }
    }
}
