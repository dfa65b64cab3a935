/*
 * Contract whose only method, Map, takes a System.Attribute and returns an Attribute.
 */
using System;

namespace Licensing
{
    internal interface IAttributeMapper
    {
        Attribute Map(Attribute attribute);
    }
}
