/*
 * An empty attribute type with no members or logic of its own.
 */
using System;

namespace WebApiViewModels.Utils
{
    public class ConditionalRequiredAttribute : Attribute
    {
    }
}
