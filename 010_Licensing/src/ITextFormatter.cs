/*
 * Formats an IPropertyBag, optionally restricted to given names, and returns header and footer
 * strings.
 */
namespace Licensing
{
    internal interface ITextFormatter
    {
        string Format(IPropertyBag bag, string[] names);
        string Format(IPropertyBag bag);
        string GetHeader();
        string GetFooter();
    }
}
