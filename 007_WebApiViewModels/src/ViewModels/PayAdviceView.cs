/*
 * Carries one pay advice for an employee: the pay period, the totals, the creation date and the
 * advice file as raw bytes. Every member is marked Required.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace WebApiViewModels.ViewModels
{
    public class PayAdviceView
    {
        [Required]
        public string EmpCode { get; set; }

        /// <summary>
        /// Nullable value types give Required something to check: a number or date left unset stays
        /// null and fails.
        /// </summary>
        [Required]
        public int? PayAdviceNumber { get; set; }

        [Required]
        public DateTime? PeriodStart { get; set; }

        [Required]
        public DateTime? PeriodEnd { get; set; }

        [Required]
        public DateTime? PayAdviceDate { get; set; }

        [Required]
        public Double? TotalGross { get; set; }

        [Required]
        public Double? TotalSuper { get; set; }

        [Required]
        public Double? TotalTax { get; set; }

        [Required]
        public Double? TotalNet { get; set; }

        [Required]
        public DateTime? DateCreated { get; set; }

        [Required]
        public int? PeriodId { get; set; }

        [Required]
        public int? FieId { get; set; }

        /// <summary>
        /// On an array Required checks only for null, so an empty byte array passes.
        /// </summary>
        [Required]
        public byte[] File { get; set; }
    }
}
