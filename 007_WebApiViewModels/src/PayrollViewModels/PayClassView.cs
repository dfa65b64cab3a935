/*
 * Describes a pay class: code, description, cost account, salary and autopay amounts, hourly rates
 * per kind and two integer overtime factors. Because the class carries [DataContract], only
 * [DataMember] properties are serialized, and every property here has that attribute.
 */
using System.Runtime.Serialization;

namespace WebApiViewModels.PayrollViewModels
{
    [DataContract]
    public class PayClassView
    {
        [DataMember]
        public virtual int idPayClass { get; set; }
        
        /// <summary>
        /// Serialized names follow the property names exactly, so code and description go out in
        /// lowercase.
        /// </summary>
        [DataMember]
        public virtual string code { get; set; }
        
        [DataMember]
        public virtual string description { get; set; }
        
        [DataMember]
        public virtual int CostAccount { get; set; }

        [DataMember]
        public virtual decimal YearlySalary { get; set; }

        [DataMember]
        public virtual decimal AutopayAmount { get; set; }

        [DataMember]
        public virtual decimal NormalRate { get; set; }

        [DataMember]
        public virtual decimal TimeHalfRate { get; set; }

        [DataMember]
        public virtual decimal DoubleRate { get; set; }

        [DataMember]
        public virtual decimal OtherRate { get; set; }

        [DataMember]
        public virtual decimal AwardRate { get; set; }

        [DataMember]
        public virtual decimal AwardHoursPaid { get; set; }

        [DataMember]
        public virtual int TimeHalfFactor { get; set; }

        [DataMember]
        public virtual int DoubleFactor { get; set; }

    }
}
