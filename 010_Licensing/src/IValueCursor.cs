/*
 * Enumerable cursor over IPropertyBag rows. It has positioning (get and set position, skip,
 * reset), page size and maximum-row settings, current, next and last rows, a scope and an error
 * slot. It works in foreach and can also be stepped with HasNext and Next.
 */
using System.Collections.Generic;

namespace Licensing
{
    internal interface IValueCursor : IEnumerable<IPropertyBag>, System.Collections.IEnumerable
    {
        bool HasNext();
        bool Skip(int count);
        IPropertyBag Current();
        IPropertyBag Next();
        void SetScope(IVariableScope scope);
        void Reset();
        void SetError(LogException error);
        IPropertyBag GetLast();
        bool IsEmpty();
        int GetPosition();
        void SetPosition(int position);
        int GetPageSize();
        void SetPageSize(int pageSize);
        int GetMaxRows();
        void SetMaxRows(int maxRows);
    }
}
