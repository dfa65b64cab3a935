using System;
using System.Runtime.Serialization;

namespace WebApiViewModels.FenteVikPayrollViewModels
{
	/// <summary>
	/// Employee Leave View
	/// </summary>
	[DataContract(Name = "WeEmployeeLeaveView", Namespace = "https://api.payroll.example/Entities/v2")]
	
    public class WeEmployeeLeaveView 
    {
        /// <summary>
		/// Id
		/// </summary>
		/// <value>Value for Id property</value>
        [DataMember(Name="Id", EmitDefaultValue=false)]
        public virtual long Id { get; set; }
        /// <summary>
		/// Employee No
		/// </summary>
		/// <value>Value for EmployeeNo</value>
        [DataMember(Name="EmployeeNo", EmitDefaultValue=false)]
        public virtual string EmployeeNo { get; set; }
        /// <summary>
		/// LeaveTypeId
		/// </summary>
		/// <value>Value for LeaveTypeId</value>
        [DataMember(Name="LeaveType", EmitDefaultValue=false)]
        public virtual long LeaveTypeId { get; set; }
        /// <summary>
		/// LeaveType
		/// </summary>
		/// <value>Value for LeaveType</value>
        [DataMember(Name="LeaveTypeSummary", EmitDefaultValue=false)]
        public virtual string LeaveType { get; set; }
        /// <summary>
		/// Terminated
		/// </summary>
		/// <value>Value for Terminated</value>
        [DataMember(Name="Terminated", EmitDefaultValue=false)]
        public virtual bool? Terminated { get; set; }
        /// <summary>
		/// Termination Date
		/// </summary>
		/// <value>Value for TerminationDate</value>
        [DataMember(Name="TerminationDate", EmitDefaultValue=false)]
        public virtual DateTime? TerminationDate { get; set; }
        /// <summary>
		/// Leave Code
		/// </summary>
		/// <value>Value for LeaveCode</value>
        [DataMember(Name="LeaveCode", EmitDefaultValue=false)]
        public virtual string LeaveCode { get; set; }
        /// <summary>
		/// Post-1994 Date
		/// </summary>
		/// <value>Value for PostEntDate</value>
        [DataMember(Name="PostEntDate", EmitDefaultValue=false)]
        public virtual DateTime? PostEntDate { get; set; }
        /// <summary>
		/// Post-1994 Hours
		/// </summary>
		/// <value>Value for PostEntHours</value>
        [DataMember(Name="PostEntHours", EmitDefaultValue=false)]
        public virtual double? PostEntHours { get; set; }
        /// <summary>
		/// Post-1994 Days
		/// </summary>
		/// <value>Value for PostEntDays</value>
        [DataMember(Name="PostEntDays", EmitDefaultValue=false)]
        public virtual double? PostEntDays { get; set; }
        /// <summary>
		/// Post-1993 Date
		/// </summary>
		/// <value>Value for PostProDate</value>
        [DataMember(Name="PostProDate", EmitDefaultValue=false)]
        public virtual DateTime? PostProDate { get; set; }
        /// <summary>
		/// Post-1993 Hours
		/// </summary>
		/// <value>Value for PostProHours</value>
        [DataMember(Name="PostProHours", EmitDefaultValue=false)]
        public virtual double? PostProHours { get; set; }
        /// <summary>
		/// Post-1993 Days
		/// </summary>
		/// <value>Value for PostProDays</value>
        [DataMember(Name="PostProDays", EmitDefaultValue=false)]
        public virtual double? PostProDays { get; set; }
        /// <summary>
		/// Current Accrual Date
		/// </summary>
		/// <value>Value for CurrentAccrualDate</value>
        [DataMember(Name="CurrentAccrualDate", EmitDefaultValue=false)]
        public virtual DateTime? CurrentAccrualDate { get; set; }
        /// <summary>
		/// Current Accrual Hours
		/// </summary>
		/// <value>Value for CurrentAccrualHours</value>
        [DataMember(Name="CurrentAccrualHours", EmitDefaultValue=false)]
        public virtual double? CurrentAccrualHours { get; set; }
        /// <summary>
		/// PreEntHours
		/// </summary>
		/// <value>Value for PreEntHours</value>
        [DataMember(Name="PreEntHours", EmitDefaultValue=false)]
        public virtual double? PreEntHours { get; set; }
        /// <summary>
		/// PreEntDays
		/// </summary>
		/// <value>Value for PreEntDays</value>
        [DataMember(Name="PreEntDays", EmitDefaultValue=false)]
        public virtual double? PreEntDays { get; set; }
        /// <summary>
		/// TakenDate
		/// </summary>
		/// <value>Value for TakenDate</value>
        [DataMember(Name="TakenDate", EmitDefaultValue=false)]
        public virtual DateTime? TakenDate { get; set; }
        /// <summary>
		/// TakenHours
		/// </summary>
		/// <value>Value for TakenHours</value>
        [DataMember(Name="TakenHours", EmitDefaultValue=false)]
        public virtual double? TakenHours { get; set; }
        /// <summary>
		/// HoursPerDay
		/// </summary>
		/// <value>Value for HoursPerDay</value>
        [DataMember(Name="HoursPerDay", EmitDefaultValue=false)]
        public virtual double? HoursPerDay { get; set; }
        /// <summary>
		/// DaysPerWeek
		/// </summary>
		/// <value>Value for DaysPerWeek</value>
        [DataMember(Name="DaysPerWeek", EmitDefaultValue=false)]
        public virtual double? DaysPerWeek { get; set; }

		
        /// <summary>
		/// Default constructor
		/// </summary>
		public WeEmployeeLeaveView ()
		{
		
		}

    }
}
