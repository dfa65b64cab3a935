using System;
using System.Runtime.Serialization;
using System.Web;

namespace WebApiViewModels.ViewModels
{
    /// <summary>
    /// Describes one user-defined field and how to show it. No validation attributes apply, so any
    /// values are accepted.
    /// </summary>
    public class UserDefinedFieldView
    {                
        public string FieldName { get; set; }
        public string Description { get; set; }
        public string PageName { get; set; }
        /// <summary>
        /// visualisation - Alpha, Numeric, Decimal, Date, PowerSelect102, PeriodicFrequencyCode, CheckBox, Formula
        /// </summary>
        public string DataType { get; set; }
        public string DataValue { get; set; }
        /// <summary>
        /// Visualisation - maximum number of characters inthe text box
        /// </summary>
        public int FieldSize { get; set; }
        /// <summary>
        /// 0 = Return Empty string, 1 = Return as is, 2 = default date settings (in this case must pass UDFDateType to set default date)
        /// </summary>      
        public string DefaultValue { get; set; }

        [IgnoreDataMember]
        public virtual ExtensionDataObject ExtensionData { get; set; }
    }
}
