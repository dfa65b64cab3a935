namespace DorriRex.Mappings
{
    using FluentNHibernate;
    using FluentNHibernate.Automapping;
    using System;


    public class AutoMappingConfiguration : DefaultAutomappingConfiguration
    {
        //Here you can specify which of your Types should be mapped.
        public override bool ShouldMap(Type type)
        {
            // Only types in these two exact namespaces are automapped; sub-namespaces do not
            // match, since the comparison is an exact string equality.
            if (type.Namespace == "DorriRex.Entities")
            {
                return true;
            }
            if (type.Namespace == "WebApiViewModels.PayrollViewModels")
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Controls whether a property is an ID.
        /// </summary>
        public override bool IsId(Member member)
        {
            // Any member whose name begins with lowercase "id" is treated as the identifier; the
            // check is case-sensitive, so "Id" or "ID" is not.
            return member.Name.StartsWith("id");
        }
    }
}
