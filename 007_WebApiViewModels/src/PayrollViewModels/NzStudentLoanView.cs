/*
 * Holds an employee's NZ tax rate and student loan settings: the CIR and BOR flags, each with its
 * own nullable tax rate, plus the BOR type. The key is hidden from data-contract serialization.
 */
namespace WebApiViewModels.PayrollViewModels
{
    using System;
    using System.Runtime.Serialization;
    using System.ComponentModel.DataAnnotations;

    public class NzStudentLoanView
    {
        [IgnoreDataMember]
        public virtual int idNzStudentLoan { get; set; }
        public virtual string EmpCode { get; set; }
        public virtual Nullable<double> NZTaxRate { get; set; }
        public virtual Nullable<bool> NZStudentLoanCIR { get; set; }
        public virtual Nullable<bool> NZStudentLoanBOR { get; set; }
        public virtual Nullable<double> NZStudentLoanBORTaxRate { get; set; }
        public virtual Nullable<double> NZStudentLoanCIRTaxRate { get; set; }
        public virtual string NZStudentLoanBORType { get; set; }
    }
}
