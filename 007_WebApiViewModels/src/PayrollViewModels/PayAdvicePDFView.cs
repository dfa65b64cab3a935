/*
 * Holds one pay advice document as raw PDF bytes, together with its employee code, advice number,
 * period and totals. Most fields carry Required rules.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace WebApiViewModels.PayrollViewModels
{
    public class PayAdvicePDFView
    {
        public virtual Int32 idPayAdvicePDF { get; set; }

        [Required]
        public virtual string EmpCode { get; set; }

        [Required]
        public virtual Int32 AdviceNumber { get; set; }

        [Required]
        public virtual DateTime PeriodStart { get; set; }

        [Required]
        public virtual DateTime PeriodEnd { get; set; }

        [Required]
        public virtual Int32 PeriodID { get; set; }
        public virtual DateTime DateCreated { get; set; }

        /// <summary>
        /// Required only rejects null here, so an empty byte array passes. DateCreated and the key
        /// are not marked Required.
        /// </summary>
        [Required]
        public virtual byte[] PDFContents { get; set; }

        [Required]
        public virtual DateTime? PayAdviceDate { get; set; }

        [Required]
        public virtual double? TotalGross { get; set; }

        [Required]
        public virtual double? TotalSuper { get; set; }

        [Required]
        public virtual double? TotalTax { get; set; }

        [Required]
        public virtual double? TotalNet { get; set; }
    }
}
