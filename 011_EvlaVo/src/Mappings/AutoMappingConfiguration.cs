/*
 * Only types in the EvlaVo.Entities and WebApiViewModels.FenteVikPayrollViewModels namespaces are
 * automapped; every other type is skipped, and only a member named exactly Id becomes the
 * identifier.
 */
using System;
using FluentNHibernate;
using FluentNHibernate.Automapping;

namespace EvlaVo.Mappings
{
    public class AutoMappingConfiguration : DefaultAutomappingConfiguration
    {
        public override bool ShouldMap(Type type)
        {
            if (type.Namespace == "EvlaVo.Entities")
            {
                return true;
            }

            if (type.Namespace == "WebApiViewModels.FenteVikPayrollViewModels")
            {
                return true;
            }

            return false;
        }

        public override bool IsId(Member member)
        {
            return member.Name == "Id";
        }
    }
}
