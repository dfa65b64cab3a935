/*
 * Named unit that executes against an IVariableScope; the IVariableScope Call overloads accept
 * one.
 */
namespace Licensing
{
    internal interface IScriptHost
    {
        string GetName();
        void Execute(IVariableScope scope);
    }
}
