/*
 * One GetSize returning an int. INodeList declares its own GetSize without inheriting this.
 */
namespace Licensing
{
    internal interface ISizeable
    {
        int GetSize();
    }
}
