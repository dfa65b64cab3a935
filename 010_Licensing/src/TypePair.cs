/*
 * Mutable reference type holding a source and a target System.Type.
 */
using System;

namespace Licensing
{
    internal class TypePair
    {
        public Type SourceType;
        public Type TargetType;
    }
}
