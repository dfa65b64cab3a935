/*
 * Gives string properties with no length set a length of 999999 instead of the default string
 * length.
 */
namespace DorriRex.Mappings
{
    using FluentNHibernate.Conventions;
    using System;

    public class StringColumnLengthConvention :
        IPropertyConvention, IPropertyConventionAcceptance
    {
        public void Accept(FluentNHibernate.Conventions.AcceptanceCriteria.IAcceptanceCriteria<FluentNHibernate.Conventions.Inspections.IPropertyInspector> criteria)
        {
            criteria.Expect(x => x.Type == typeof(string))
                .Expect(x => x.Length == 0);
        }

        public void Apply(FluentNHibernate.Conventions.Instances.IPropertyInstance instance)
        {
            // Properties with an explicit length fail the Accept test and keep their own length.
            instance.Length(999999);
        }
        
    }
}
