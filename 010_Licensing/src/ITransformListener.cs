/*
 * Before and after notifications, both receiving a TransformEventArgs.
 */
using EvdeFen.Sql;

namespace Licensing
{
    internal interface ITransformListener
    {
        void OnTransforming(TransformEventArgs e);
        void OnTransformed(TransformEventArgs e);
    }
}
