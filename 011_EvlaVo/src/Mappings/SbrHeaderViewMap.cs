using FluentNHibernate.Mapping;
using System;
using System.Linq;
using System.Xml.Serialization;
using System.Reflection;
using FluentNHibernate;
using WebApiViewModels.PayrollViewModels;

namespace EvlaVo.Mappings
{
    /// <summary>
    /// Maps lodgement header rows onto SbrHeader. The table is mapped (not a subselect) because
    /// headers are saved through the session; callers restrict the rows.
    /// </summary>
    public class SbrHeaderViewMap : ClassMap<SbrHeader>
    {

        public SbrHeaderViewMap()
        {
            // Each property maps to the SbrHeader column of the same name; the key is column Id.
            Table("SbrHeader");
            
            var properties = typeof(SbrHeader).GetProperties();

            // The property starting with "id" is the key and the rest map as columns.
            foreach (PropertyInfo property in properties)
            {
                if(property.Name.StartsWith("id"))
                    Id(Reveal.Member<SbrHeader>(property.Name)).Column("Id");
                else
                    Map(Reveal.Member<SbrHeader>(property.Name));
            }

        }
    }
}
