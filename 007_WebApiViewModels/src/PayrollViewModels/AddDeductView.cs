/*
 * Describes one addition or deduction entry as settable properties with no logic: type and
 * category as integer codes, text fields, and optional amount, rate, percent, hours and cost
 * account values.
 */
using System.Runtime.Serialization;

namespace WebApiViewModels.PayrollViewModels
{
    public class AddDeductView
    {
        [DataMember]
        public virtual int idAddDeduct { get; set; }

        [DataMember]
        public virtual int Type { get; set; }

        [DataMember]
        public virtual int Category { get; set; }

        [DataMember]
        public virtual string Description { get; set; }

        [DataMember]
        public virtual string ShortcutKey { get; set; }

        [DataMember]
        public virtual int EmployeeSuper { get; set; }

        [DataMember]
        public virtual bool ReducingBalance { get; set; }

        [DataMember]
        public virtual int? AlternateAddDeduct { get; set; }

        /// <summary>
        /// Amount, Rate and Percent are nullable, so an unset value stays null and is never read as
        /// a zero amount.
        /// </summary>
        [DataMember]
        public virtual decimal? Amount { get; set; }

        [DataMember]
        public virtual decimal? Rate { get; set; }

        [DataMember]
        public virtual decimal? Percent { get; set; }

        [DataMember]
        public virtual string UnitDescription { get; set; }

        [DataMember]
        public virtual int? Hours { get; set; }

        [DataMember]
        public virtual int? CostAccountID { get; set; }

        [DataMember]
        public virtual string Code { get; set; }
    }
}
