/*
 * Defines the per-employee timesheet records: an employee entry holding sets of shifts, leave,
 * dates, allowances and award hours, the shift and leave rows themselves, and a period status
 * update. Child rows point back through TimesheetEmployeeId, a nullable int, so a row may leave it
 * null. Each class implements IExtensibleDataObject and keeps unknown payload members in
 * ExtensionData.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Runtime.Serialization;

namespace WebApiViewModels.ViewModels
{
    public class TimesheetEmployeeLeaveView : IExtensibleDataObject
    {
        [DataMember]
        public  Nullable<int> TimesheetEmployeeLeaveId { get; set; }

        [DataMember]
        public Nullable<int> TimesheetEmployeeId { get; set; }

        /// <summary>
        /// Required on a nullable date rejects only null; any date value passes.
        /// </summary>
        [DataMember, Required]
        public Nullable<DateTime> LeaveFromDate { get; set; }

        [DataMember, Required] 
        public Nullable<DateTime> LeaveToDate { get; set; }

        /// <summary>
        /// LeaveReason must be non-blank and at most 50 characters; Required treats an empty or
        /// whitespace-only string as missing.
        /// </summary>
        [DataMember, StringLength(50), Required] 
        public string LeaveReason { get; set; }

        [DataMember] 
        public Nullable<double> LeaveHours { get; set; }

        [DataMember, StringLength(50)] 
        public string CostAccount { get; set; }

        [DataMember]
        public virtual string Description { get; set; }

        [DataMember]
        public  Nullable<System.DateTime> CreateDateTime { get; set; }

        
        public  string UserName { get; set; }
        
        public  string ModifiedUserName { get; set; }

        public  Nullable<System.DateTime> ModifiedDateTime { get; set; }

        public virtual ExtensionDataObject ExtensionData { get; set; }
    }

    /// <summary>
    /// One worked shift: date, start and end times, total hours, and the codes used to cost and pay
    /// it. ShiftDate, StartTime and EndTime are not nullable, so each reads DateTime.MinValue when
    /// unset.
    /// </summary>
    public class TimesheetEmployeeShiftView : IExtensibleDataObject
    {
        [DataMember] 
        public Nullable<int> TimesheetEmployeeShiftId { get; set; }

        [DataMember] 
        public Nullable<int> TimesheetEmployeeId { get; set; }

        [DataMember] 
        public DateTime ShiftDate { get; set; }

        [DataMember] 
        public DateTime StartTime { get; set; }

        [DataMember] 
        public DateTime EndTime { get; set; }

        /// <summary>
        /// TotalHours is a separate value; nothing in this class computes it from StartTime and
        /// EndTime.
        /// </summary>
        [DataMember] 
        public  Nullable<decimal> TotalHours { get; set; }

        /// <summary>
        /// Length limits differ by field: ShiftCode, Department, PayRateCode and PayClass allow 255
        /// characters, while CostAccount and JobCode allow 50.
        /// </summary>
        [DataMember, StringLength(255)] 
        public string ShiftCode { get; set; }

        [DataMember, StringLength(50)] 
        public string CostAccount { get; set; }

        [DataMember, StringLength(50)] 
        public string JobCode { get; set; }

        [DataMember, StringLength(255)] 
        public string Department { get; set; }

        [DataMember, StringLength(255)] 
        public string PayRateCode { get; set; } 

        [DataMember] 
        public Nullable<double> PayRate { get; set; }

        [DataMember, StringLength(255)] 
        public string PayClass { get; set; }

        [DataMember]
        public virtual string Description { get; set; }

        [DataMember]
        public  Nullable<System.DateTime> CreateDateTime { get; set; }
        public  string UserName { get; set; }
        public  string ModifiedUserName { get; set; }
        public  Nullable<System.DateTime> ModifiedDateTime { get; set; }
        public virtual ExtensionDataObject ExtensionData { get; set; }
    }

    public class TimesheetEmployeeView : IExtensibleDataObject
    {
        /// <summary>
        /// All five sets start empty, so Add can be called on any of them at once; assigning null
        /// through a setter undoes this.
        /// </summary>
        public TimesheetEmployeeView()
        {
            // HashSet uses default equality, and the shift and leave classes do not override it,
            // so two separate rows with equal values are both kept.
            this.TimesheetEmployeeShiftView = new HashSet<TimesheetEmployeeShiftView>();
            this.TimesheetEmployeeLeaveView = new HashSet<TimesheetEmployeeLeaveView>();
            this.TimesheetEmployeeDateView = new HashSet<TimesheetEmployeeDateView>();
            this.TimesheetEmployeeAllowanceView = new HashSet<TimesheetEmployeeAllowanceView>();
            this.TimesheetEmployeeAwardHourView = new HashSet<TimesheetEmployeeAwardHourView>();
        }

        [DataMember]
        public int TimesheetEmployeeId { get; set; }

        [DataMember]
        public Nullable<int> TimesheetBatchId { get; set; }

        [DataMember, StringLength(50)]
        public virtual string ExternalBatchId { get; set; }

        [DataMember]
        public  string EmpCode { get; set; }
		
		[DataMember, StringLength(50)]
        public  string RefEmployeeCode { get; set; }
        
		/// <summary>
		/// This TotalHours is an int?, so it holds whole numbers only and cannot represent 7.5;
		/// shift rows use a decimal.
		/// </summary>
		[DataMember]
        public Nullable<int> TotalHours { get; set; }
        
		[DataMember, StringLength(1000)] 	
        public  string Notes { get; set; }
        
		[DataMember]
        public  Nullable<System.DateTime> CreateDateTime { get; set; }
        
		[DataMember]
        public  Nullable<System.DateTime> ReceivedDateTime { get; set; }
        
		[DataMember]
        public  Nullable<System.DateTime> PickedUpDateTime { get; set; }
        
		[DataMember]
        public  Nullable<System.DateTime> RejectedDateTime { get; set; }
        
		[DataMember]
        public  Nullable<System.DateTime> ImplementedDateTime { get; set; }
        
		[DataMember]
        public  Nullable<System.DateTime> CancelledDateTime { get; set; }
        
        public  string UserName { get; set; }
        
        public  string ModifiedUserName { get; set; }

        public  Nullable<System.DateTime> ModifiedDateTime { get; set; }

        
        public  System.Collections.Generic.HashSet<TimesheetEmployeeShiftView> TimesheetEmployeeShiftView { get; set; }
        
        public  System.Collections.Generic.HashSet<TimesheetEmployeeLeaveView> TimesheetEmployeeLeaveView { get; set; }
        
        public  System.Collections.Generic.HashSet<TimesheetEmployeeDateView> TimesheetEmployeeDateView { get; set; }
        
        public  System.Collections.Generic.HashSet<TimesheetEmployeeAllowanceView> TimesheetEmployeeAllowanceView { get; set; }
        
        public  System.Collections.Generic.HashSet<TimesheetEmployeeAwardHourView> TimesheetEmployeeAwardHourView { get; set; }

        public virtual ExtensionDataObject ExtensionData { get; set; }
    }

    /// <summary>
    /// Carries a status change for one timesheet period. Here TimesheetBatchId is a string of up to
    /// 50 characters, unlike the int ids in the other classes.
    /// </summary>
    public class TimesheetPeriodStatusUpdateView : IExtensibleDataObject
    {
        [DataMember]
        public  Nullable<int> TimesheetPeriodId { get; set; }
        [DataMember, StringLength(50)]
        public  string TimesheetBatchId { get; set; }
        /// <summary>
        /// The status must name an EChangeStatus member, contain no quote, be at most 20 characters
        /// and be non-empty; only Required rejects null or empty.
        /// </summary>
        [EnumDataType(typeof(WebApiViewModels.Utils.EmployeeEnums.EChangeStatus)), RegularExpression("([^'\"])*"), StringLength(20), Required]
        [DataMember]
        public  string TimesheetPeriodStatus { get; set; }
        [DataMember]
        public  string Timestamp { get; set; }

        public virtual ExtensionDataObject ExtensionData { get; set; }
    }
    
}
