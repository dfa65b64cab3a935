/*
 * Maps SbrDocumentLink onto a subselect of every SbrDocumentLink row, each pairing an SbrHeaderId
 * with an SbrDocumentId. Its properties are bound by reflection.
 */
using FluentNHibernate.Mapping;
using System.Linq;
using System.Xml.Serialization;
using System.Reflection;
using FluentNHibernate;
using WebApiViewModels.PayrollViewModels;

namespace EvlaVo.Mappings
{
    public class SbrDocumentLinkViewMap : ClassMap<SbrDocumentLink>
    {

        public SbrDocumentLinkViewMap()
        {
            string Query = "SELECT Id as idSbrDocumentLink, SbrHeaderId, SbrDocumentId from SbrDocumentLink ";

            Subselect(Query);
            
            var properties = typeof(SbrDocumentLink).GetProperties();

            foreach (PropertyInfo property in properties)
            {
                // Unlike the other maps, the identifier is chosen by exact name rather than by an
                // "id" prefix, so any other property starting with "id" is mapped as a plain
                // column.
                if(property.Name == "idSbrDocumentLink")
                    Id(Reveal.Member<SbrDocumentLink>(property.Name));
                else
                    Map(Reveal.Member<SbrDocumentLink>(property.Name));
            }

        }
    }
}
