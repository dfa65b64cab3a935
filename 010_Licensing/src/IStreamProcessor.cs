/*
 * Stream stage with Read into a buffer, Process with mode and flags, buffer assignment, error
 * intake, Start and Stop, and a completion flag setter.
 */
namespace Licensing
{
    internal interface IStreamProcessor
    {
        int Read(byte[] buffer, int offset, int count);
        void Process(byte[] buffer, int offset, int count, int mode, int flags);
        void SetBuffer(byte[] buffer);
        void OnError(ExceptionText error);
        void Start();
        void SetCompleted(bool completed);
        void Stop();
    }
}
