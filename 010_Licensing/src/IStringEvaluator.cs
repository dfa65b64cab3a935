/*
 * Evaluates string expressions and defines named routines from argument and body text. Call has
 * three argument shapes: string arrays, a property bag, or a single string, each with a values
 * array. Property bags are stored and read by name.
 */
namespace Licensing
{
    internal interface IStringEvaluator
    {
        void Evaluate(string expression);
        void Define(string name, string arguments, string body);
        string Call(string name, string[] arguments, string[] values);
        string Call(string name, IPropertyBag input, string[] values);
        string Call(string name, string argument, string[] values);
        IPropertyBag GetBag(string name);
        void SetBag(string name, IPropertyBag bag);
    }
}
