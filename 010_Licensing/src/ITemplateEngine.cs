/*
 * Named renderer that produces a string from an IPropertyBag and an array of names.
 */
namespace Licensing
{
    internal interface ITemplateEngine
    {
        string Render(IPropertyBag bag, string[] names);
        string GetName();
    }
}
