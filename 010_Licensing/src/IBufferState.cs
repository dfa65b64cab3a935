/*
 * Get/set pairs for a name, size, offset, limit, locked flag and BufferPolicy, plus IsFull and
 * IsEmpty as read-only checks. Being an interface, it cannot itself enforce any relation between
 * size, offset and limit.
 */
namespace Licensing
{
    internal interface IBufferState
    {
        void SetName(string name);
        string GetName();
        void SetSize(int size);
        int GetSize();
        void SetOffset(int offset);
        int GetOffset();
        void SetLimit(int limit);
        int GetLimit();
        void SetLocked(bool locked);
        bool IsLocked();
        bool IsFull();
        bool IsEmpty();
        void SetPolicy(BufferPolicy policy);
        BufferPolicy GetPolicy();
    }
}
