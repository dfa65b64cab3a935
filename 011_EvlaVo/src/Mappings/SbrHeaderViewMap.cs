using FluentNHibernate.Mapping;
using System;
using System.Linq;
using System.Xml.Serialization;
using System.Reflection;
using EvlaVo.Repositories;
using FluentNHibernate;
using WebApiViewModels.PayrollViewModels;

namespace EvlaVo.Mappings
{
    /// <summary>
    /// Maps lodgement header rows onto SbrHeader. The query is unfiltered, so callers restrict the
    /// rows.
    /// </summary>
    public class SbrHeaderViewMap : ClassMap<SbrHeader>
    {

        public SbrHeaderViewMap()
        {
            // Each alias must match an SbrHeader property, and a new property needs a column here.
            string Query = "SELECT Id as idSbrHeader, DateCreated, StatusDate, Status, AttemptCount, Response, DetailedResponse, " +
                           " ServiceType, ServiceParameters, ReceiptId, ReceiptPayload, SbrDocumentId from SbrHeader ";

            Subselect(Query);
            
            var properties = typeof(SbrHeader).GetProperties();

            // The property starting with "id" is the key and the rest map as columns.
            foreach (PropertyInfo property in properties)
            {
                if(property.Name.StartsWith("id"))
                    Id(Reveal.Member<SbrHeader>(property.Name));
                else
                    Map(Reveal.Member<SbrHeader>(property.Name));
            }

        }
    }
}
