/*
 * Carries one employee's leave row for forecasting: the current PostEnt, PostPro, accrual, PreEnt
 * and Pre78Ent figures, and Def-prefixed copies of the PostEnt, PostPro and taken figures. It also
 * holds the latest balance date, a daily accrual rate, and unprocessed and taken amounts. The
 * class opts into data-contract serialization, so only members tagged DataMember are written.
 */
namespace WebApiViewModels.PayrollViewModels
{
    using System;
    using System.Runtime.Serialization;

    /// <summary>
    /// Because DataContract is on the class, a new property is left out of serialized output unless
    /// it is also given DataMember.
    /// </summary>
    [DataContract]
    public class EmployeeLeaveForecastView
    {
        /// <summary>
        /// idEmployeeLeave has no DataMember, so it is kept in memory but not sent by data-contract
        /// serializers.
        /// </summary>
        public virtual int idEmployeeLeave { get; set; }
        [DataMember]
        public virtual string EmpCode { get; set; }
        [DataMember]
        public virtual string FirstName { get; set; }
        [DataMember]
        public virtual string Surname { get; set; }
        [DataMember]
        public virtual string LeaveType { get; set; }
        [DataMember]
        public virtual string LeaveCode { get; set; }
        [DataMember]
        public virtual Nullable<System.DateTime> PostEntDate { get; set; }
        [DataMember]
        public virtual Nullable<double> PostEntHours { get; set; }
        [DataMember]
        public virtual Nullable<double> PostEntDays { get; set; }
        [DataMember]
        public virtual Nullable<System.DateTime> PostProDate { get; set; }
        [DataMember]
        public virtual Nullable<double> PostProHours { get; set; }
        [DataMember]
        public virtual Nullable<double> PostProDays { get; set; }
        [DataMember]
        public virtual Nullable<System.DateTime> CurrentAccrualDate { get; set; }
        [DataMember]
        public virtual Nullable<double> CurrentAccrualHours { get; set; }
        [DataMember]
        public virtual Nullable<double> CurrentAccrualDays { get; set; }
        [DataMember]
        public virtual Nullable<double> PreEntHours { get; set; }
        [DataMember]
        public virtual Nullable<double> PreEntDays { get; set; }
        [DataMember]
        public virtual Nullable<double> Pre78EntHours { get; set; }
        [DataMember]
        public virtual Nullable<double> Pre78EntDays { get; set; }
        [DataMember]
        public virtual Nullable<double> HoursPerDay { get; set; }
        [DataMember]
        public virtual Nullable<double> DaysPerWeek { get; set; }
        [DataMember]
        public virtual Nullable<bool> FirstEntPeriod { get; set; }
        /// <summary>
        /// The Def-prefixed members repeat the date, hours and days triples of PostEnt, PostPro and
        /// taken as a separate set of figures.
        /// </summary>
        [DataMember]
        public virtual Nullable<System.DateTime> DefPostEntDate { get; set; }
        [DataMember]
        public virtual Nullable<double> DefPostEntHours { get; set; }
        [DataMember]
        public virtual Nullable<double> DefPostEntDays { get; set; }
        [DataMember]
        public virtual Nullable<System.DateTime> DefPostProDate { get; set; }
        [DataMember]
        public virtual Nullable<double> DefPostProHours { get; set; }
        [DataMember]
        public virtual Nullable<double> DefPostProDays { get; set; }
        [DataMember]
        public virtual Nullable<System.DateTime> DefTakenDate { get; set; }
        [DataMember]
        public virtual Nullable<double> DefTakenHours { get; set; }
        [DataMember]
        public virtual Nullable<double> DefTakenDays { get; set; }
        /// <summary>
        /// LatestBalanceDate is nullable, so consumers must handle a missing date before doing date
        /// arithmetic with it.
        /// </summary>
        [DataMember]
        public virtual Nullable<System.DateTime> LatestBalanceDate { get; set; }
        /// <summary>
        /// Hours and days are stored separately throughout; nothing in this class converts one into
        /// the other, even though HoursPerDay is present.
        /// </summary>
        [DataMember]
        public virtual Nullable<double> DailyAccrualHoursRate { get; set; }
        [DataMember]
        public virtual Nullable<double> UnprocessedHours { get; set; }
        [DataMember]
        public virtual Nullable<double> UnprocessedDays { get; set; }
        [DataMember]
        public virtual Nullable<double> TakenHours { get; set; }
    }
}
