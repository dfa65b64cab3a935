using FluentNHibernate.Conventions;
using FluentNHibernate.Mapping;
using System;
using System.Linq;


namespace DorriRex.Mappings
{
    /// <summary>
    /// Sets the ForeignKey with an "i" prefix because the first letter in our view is lowercase
    /// </summary>
    public class ForeignKeyNamingConvention : FluentNHibernate.Conventions.ForeignKeyConvention
    {
        protected override string GetKeyName(FluentNHibernate.Member property, Type type)
        {
            // With no member given, the key name comes from the type, e.g. EmployeeView gives
            // iEmployeeID.
            if (property == null)
            {
                if (type == null)
                {
                    // Without a member or a type there is nothing to name the key from.
                    throw new ArgumentNullException("type");
                }

                // removes the "View" from a classname
                if (type.Name.EndsWith("View"))
                {
                    return    "i" + type.Name.Substring(0, type.Name.Length - 4) + "ID";
                }
                else
                {
                    return   "i" + type.Name + "ID";  
                }
                
            }

            // removes the "View" from a classname
            if (property.Name.EndsWith("View"))
            {
                // With a member, the key name comes from the member name, e.g. PayClass gives
                // iPayClassID.
                return "i" + property.Name.Substring(0, property.Name.Length - 4) + "ID";
            }
            else
            {
                return    "i" + property.Name + "ID";
            }
        }
    }
}
