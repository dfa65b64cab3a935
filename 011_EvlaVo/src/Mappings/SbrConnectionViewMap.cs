/*
 * Maps SbrConnection onto an unfiltered subselect of every SbrConnection row. Each property is
 * bound by reflection to the same-named column, with names starting with "id" treated as the
 * identifier.
 */
using FluentNHibernate.Mapping;
using System;
using System.Linq;
using System.Xml.Serialization;
using System.Reflection;
using FluentNHibernate;
using WebApiViewModels.PayrollViewModels;

namespace EvlaVo.Mappings
{
    public class SbrConnectionViewMap : ClassMap<SbrConnection>
    {

        public SbrConnectionViewMap()
        {
            // Only Id is renamed, to idSbrConnection. SbrHeaderId starts with a capital S, so it
            // is mapped as an ordinary column.
            string Query = "SELECT Id as idSbrConnection, SbrHeaderId, ConnectionTime, ConnectionStatus, Attempt, Response, DetailedResponse, " +
                           "XbrlRequest, XbrlResponse, ReceiptId, ReceiptPayload from SbrConnection ";

            Subselect(Query);
            
            var properties = typeof(SbrConnection).GetProperties();

            foreach (PropertyInfo property in properties)
            {
                if(property.Name.StartsWith("id"))
                    Id(Reveal.Member<SbrConnection>(property.Name));
                else
                    Map(Reveal.Member<SbrConnection>(property.Name));
            }

        }
    }
}
