/*
 * Public contract that returns an object value and a bool presence check. It is the only public
 * type among these files.
 */
namespace Licensing
{
    public interface IValueSource
    {
        object GetValue();
        bool HasValue();
    }
}
