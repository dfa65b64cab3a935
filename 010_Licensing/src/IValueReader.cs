/*
 * Tagged reader: every primitive, string or buffer read names a tag. Records are read through an
 * IValueSerializer or bracketed by StartRecord and EndRecord. StartVector and StartMap return an
 * ICursor that is used until the matching End call.
 */
namespace Licensing
{
    internal interface IValueReader
    {
        byte ReadByte(string tag);
        bool ReadBool(string tag);
        int ReadInt(string tag);
        long ReadLong(string tag);
        float ReadFloat(string tag);
        double ReadDouble(string tag);
        string ReadString(string tag);
        byte[] ReadBuffer(string tag);
        void ReadRecord(IValueSerializer record, string tag);
        void StartRecord(string tag);
        void EndRecord(string tag);
        ICursor StartVector(string tag);
        void EndVector(string tag);
        ICursor StartMap(string tag);
        void EndMap(string tag);
    }
}
