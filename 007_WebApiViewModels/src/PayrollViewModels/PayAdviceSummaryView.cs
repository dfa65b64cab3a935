/*
 * Summarises one pay advice: employee code, advice number, period dates, totals, year-to-date
 * figures and a link to the PDF record through PayAdvicePDFId.
 */
using System;
using System.Runtime.Serialization;

namespace WebApiViewModels.PayrollViewModels
{
    public class PayAdviceSummaryView
    {
        /// <summary>
        /// IgnoreDataMember keeps the key out of contract-based and Json.NET serialization, so a
        /// round trip through them leaves it at 0.
        /// </summary>
        [IgnoreDataMember]
        public virtual Int32 idPayAdviceSummary { get; set; }

        public virtual Int32 PayAdvicePDFId { get; set; }

        public virtual string EmpCode { get; set; }
        
        public virtual Int32 PayAdviceNumber { get; set; }
        
        public virtual DateTime PeriodStart { get; set; }
        
        public virtual DateTime PeriodEnd { get; set; }
        
        public virtual DateTime PayAdviceDate { get; set; }
        
        public virtual double? TotalGross { get; set; }
        
        public virtual double? TotalSuper { get; set; }
        
        public virtual double? TotalTax { get; set; }
        
        public virtual double? TotalNet { get; set; }
        
        public virtual double? YearToDateGross { get; set; }
        
        public virtual double? YearToDateNet { get; set; }
        
        /// <summary>
        /// Nullable int, so null means no value was given.
        /// </summary>
        public virtual Int32? PostType { get; set; }
        
        public virtual DateTime DateCreated { get; set; }
    }
}
