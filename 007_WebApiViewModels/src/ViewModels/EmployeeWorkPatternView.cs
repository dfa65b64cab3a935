/*
 * Models an employee's assignment to a repeating work pattern. An assignment holds an employee
 * code, an effective date, an optional cycle index and a pattern; a pattern holds its cycle
 * length, public holiday flags and a set of per-day detail rows with hours and days. Constructors
 * create the nested pattern and an empty detail set, so a new object graph can be filled in
 * without null checks.
 */
using System.Runtime.Serialization;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;


namespace WebApiViewModels.ViewModels
{
    public class WorkPatternDetailView : IExtensibleDataObject
    {

        public WorkPatternDetailView()
        {

        }        

        public ExtensionDataObject ExtensionData { get; set; }

        [DataMember]
        public int? WorkPatternDetailId { get; set; }
        [DataMember]
        public int? WorkPatternId { get; set; }
        [DataMember]
        public int DayIndex { get; set; }
        [DataMember]
        public virtual double WorkHours { get; set; }
        [DataMember]
        public virtual double WorkDays { get; set; }
    }

    public class EmployeeWorkPatternView : IExtensibleDataObject
    {
        public EmployeeWorkPatternView()
        {
            this.WorkPattern = new WorkPatternView();
        }

        public ExtensionDataObject ExtensionData { get; set; }

        [DataMember]
        public int EmployeeWorkPatternId { get; set; }
        [DataMember]
        [StringLength(20)]
        public string EmployeeCode { get; set; }
        [DataMember]
        [StringLength(100)]
        public string WorkPatternReferenceId { get; set; }
        [DataMember]
        public virtual DateTime EffectiveDate { get; set; }
        [DataMember]
        public virtual int? CycleIndex { get; set; }

        /// <summary>
        /// Filled with an empty pattern by the constructor; unlike the other data members it has no
        /// DataMember attribute.
        /// </summary>
        public virtual WorkPatternView WorkPattern { get; set; }
    }

    public class WorkPatternView : IExtensibleDataObject
    {
        public WorkPatternView()
        {
            this.WorkPatternDetail = new HashSet<WorkPatternDetailView>();
        }
        public ExtensionDataObject ExtensionData { get; set; }
        [DataMember]
        public int? WorkPatternId { get; set; }
        [DataMember]
        [StringLength(100)]
        public string PayrollReferenceId { get; set; }
        [DataMember]
        public int DaysInCycle { get; set; }
        [DataMember]
        public virtual bool OverwritePublicHoliday { get; set; }
        [DataMember]
        public virtual bool IncludePublicHolidaysandOffDays { get; set; }
        [DataMember]
        public DateTime? CreateDateTime { get; set; }
        [DataMember]
        public DateTime? ModifiedDateTime { get; set; }
        /// <summary>
        /// The set uses reference equality because the detail class does not override Equals, so
        /// two rows with the same DayIndex are both kept.
        /// </summary>
        [DataMember]
        public HashSet<WorkPatternDetailView> WorkPatternDetail { get; set; }

    }

}
