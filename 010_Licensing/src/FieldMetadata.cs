/*
 * Mutable value type with several strings, an int ordinal and a runtime Type. A copy is
 * independent, so changing a copy leaves the original as it was.
 */
using System;
using EvdeFen.Sql;

namespace Licensing
{
    internal struct FieldMetadata
    {
        public string Name;
        public string Alias;
        public string Expression;
        public int Ordinal;
        public Type DataType;
        public string Caption;
    }
}
