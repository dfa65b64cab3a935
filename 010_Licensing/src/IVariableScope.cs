/*
 * Script variable scope: global, local, request and output property bags, string and int variable
 * access with an optional index, object attributes, and expression resolution. Routines named by
 * string or given as an IScriptHost run through Call, Invoke, CallAll and Enumerate overloads.
 * Each longer overload adds one more argument: input, visitor, output, then error.
 */
namespace Licensing
{
    internal interface IVariableScope
    {
        IPropertyBag GetGlobals();
        IPropertyBag GetLocals();
        IPropertyBag GetRequest();
        /// <summary>
        /// GetInt returns an int, while the other variable getters return strings or objects.
        /// </summary>
        int GetInt(string name);
        string GetString(string name);
        string GetString(string name, int index);
        void SetString(string name, string value);
        /// <summary>
        /// Indexed SetString and GetString reach one position among a variable's values.
        /// </summary>
        void SetString(string name, string value, int index);
        void Remove(string name);
        IPropertyBag GetOutput();
        void Clear();
        /// <summary>
        /// Append takes a name and a value, separate from SetString.
        /// </summary>
        void Append(string name, string value);
        string Resolve(string expression);
        void Call(string name);
        void Call(string name, IPropertyBag input);
        void Call(string name, IPropertyBag input, IValueVisitor visitor);
        void Call(string name, IPropertyBag input, IValueVisitor visitor, IPropertyBag output);
        /// <summary>
        /// Only the name-based Call and Invoke reach the five-argument form with an error bag; the
        /// IScriptHost Call overloads stop at output.
        /// </summary>
        void Call(string name, IPropertyBag input, IValueVisitor visitor, IPropertyBag output, IPropertyBag error);
        void Invoke(string name);
        void Invoke(string name, IPropertyBag input);
        void Invoke(string name, IPropertyBag input, IValueVisitor visitor);
        void Invoke(string name, IPropertyBag input, IValueVisitor visitor, IPropertyBag output);
        void Invoke(string name, IPropertyBag input, IValueVisitor visitor, IPropertyBag output, IPropertyBag error);
        /// <summary>
        /// CallAll returns an array of property bags instead of a single result.
        /// </summary>
        IPropertyBag[] CallAll(string name, IPropertyBag input);
        IPropertyBag[] CallAll(string name, IPropertyBag input, IPropertyBag output);
        object GetObject(string name);
        void Call(IScriptHost host);
        void Call(IScriptHost host, IPropertyBag input);
        void Call(IScriptHost host, IPropertyBag input, IValueVisitor visitor);
        void Call(IScriptHost host, IPropertyBag input, IValueVisitor visitor, IPropertyBag output);
        IPropertyBag[] CallAll(IScriptHost host, IPropertyBag input);
        IPropertyBag[] CallAll(IScriptHost host, IPropertyBag input, IPropertyBag output);
        object GetAttribute(string name);
        void SetAttribute(string name, object value);
        /// <summary>
        /// Enumerate returns an IValueCursor, so results can be stepped through one bag at a time.
        /// </summary>
        IValueCursor Enumerate(IScriptHost host, IPropertyBag input);
        IValueCursor Enumerate(string name, IPropertyBag input);
    }
}
