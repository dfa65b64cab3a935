/*
 * Data contract for a leave reason joined with its leave type: codes and descriptions, pro rata
 * and entitlement settings, an hourly flag, an accrual rate and an optional payroll link token.
 * Every property is virtual and marked DataMember, and the class carries DataContract, so all of
 * them are serialised.
 */
using System;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.Serialization;

namespace WebApiViewModels.ViewModels
{
    /// <summary>
    /// Use for getting the list of Leave Reason of the employee
    /// </summary>
    [DataContract]
    [ExcludeFromCodeCoverage]
    public class LeaveReasonView
    {
        [DataMember]
        public virtual int LeaveReasonId { get; set; }

        [DataMember]
        public virtual string LeaveReasonCode { get; set; }

        [DataMember]
        public virtual string LeaveReasonDescription { get; set; }

        [DataMember]
        public virtual string LeaveType { get; set; }

        [DataMember]
        public virtual string LeaveCode { get; set; }
        [DataMember]
        public virtual string LeaveDescription { get; set; }

        [DataMember]
        public virtual int LeaveTypesId { get; set; }

        /// <summary>
        /// ProrataEntitle is a float, while EntitleMax, EntitleEach and AccrualRate are decimal, so
        /// combining them needs an explicit conversion.
        /// </summary>
        [DataMember]
        public virtual float ProrataEntitle { get; set; }

        [DataMember]
        public virtual int ProrataEach { get; set; }

        [DataMember]
        public virtual String ProrataPeriod { get; set; }

        [DataMember]
        public virtual int ProrataPeriodEach { get; set; }

        [DataMember]
        public virtual decimal EntitleMax { get; set; }

        [DataMember]
        public virtual decimal EntitleEach { get; set; }

        [DataMember]
        public virtual String EntitlePeriod { get; set; }

        [DataMember]
        public virtual int EntitlePeriodEach { get; set; }

        [DataMember]
        public virtual bool IsHourly { get; set; }

        [DataMember]
        public virtual decimal AccrualRate { get; set; }

        /// <summary>
        /// Nullable, so a reason without a token carries null rather than Guid.Empty.
        /// </summary>
        [DataMember]
        public virtual Guid? PayrollLinkToken { get; set; }
    }
}
