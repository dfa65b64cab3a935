using System;

namespace WebApiViewModels.PayrollViewModels
{
    /// <summary>
    /// One data import request; Data holds the payload and ImportFormat says how to read it.
    /// </summary>
    public class TransImportView
    {
        public virtual int idTransImport { get; set; }

        public virtual string Description { get; set; }

        public virtual DateTime CreateDate { get; set; }

        public virtual string ImportSource { get; set; }

        public virtual string PayrollLinkToken { get; set; } // Used to Track imports from PayrollLink

        //Optional Values if passed in
        //Filter for processing import
        public virtual DateTime? EffectiveDate { get; set; }

        public virtual DateTime? EndDate { get; set; }

        //Filter for list of employees to sync from the source system
        public virtual DateTime? LastImportDate { get; set; }

        public virtual string Data { get; set; }

        public virtual int ImportFormat { get; set; }
    }
}
