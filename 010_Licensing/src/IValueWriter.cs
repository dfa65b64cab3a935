/*
 * Tagged writer mirroring IValueReader: primitives, strings and buffers each go out with a tag.
 * Records go through an IValueSerializer, and vectors and maps are bracketed by start and end
 * calls.
 */
using System.Collections.Generic;

namespace Licensing
{
    internal interface IValueWriter
    {
        void WriteByte(byte value, string tag);
        void WriteBool(bool value, string tag);
        void WriteInt(int value, string tag);
        void WriteLong(long value, string tag);
        void WriteFloat(float value, string tag);
        void WriteDouble(double value, string tag);
        void WriteString(string value, string tag);
        void WriteBuffer(byte[] value, string tag);
        void WriteRecord(IValueSerializer record, string tag);
        void StartRecord(IValueSerializer record, string tag);
        void EndRecord(IValueSerializer record, string tag);
        /// <summary>
        /// StartVector and EndVector are generic over the element type and receive the whole
        /// sequence.
        /// </summary>
        void StartVector<T>(IEnumerable<T> items, string tag);
        void EndVector<T>(IEnumerable<T> items, string tag);
        /// <summary>
        /// Map bracketing takes a SortedDictionary, so enumerating it yields keys in the order set
        /// by that dictionary's comparer.
        /// </summary>
        void StartMap(SortedDictionary<string, string> map, string tag);
        void EndMap(SortedDictionary<string, string> map, string tag);
    }
}
