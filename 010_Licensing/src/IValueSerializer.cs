/*
 * Writes itself to an IValueWriter and reads itself from an IValueReader, each under a tag.
 */
using EvdeFen.Sql;

namespace Licensing
{
    internal interface IValueSerializer
    {
        void Serialize(IValueWriter writer, string tag);
        void Deserialize(IValueReader reader, string tag);
    }
}
