/*
 * Holds one audited field change: the table and row id it belongs to, the field name, its old and
 * new values as text, and an optional update time.
 */
namespace WebApiViewModels.PayrollViewModels
{
    using System;

    public class AuditView
    {
        public virtual string TableName { get; set; }
        public virtual string TableID { get; set; }
        public virtual int idWebApi { get; set; }
        public virtual string FieldName { get; set; }
        public virtual string OldValue { get; set; }
        public virtual string NewValue { get; set; }        
        public virtual Nullable<System.DateTime> UpdateDate { get; set; }
    }
}
