/*
 * Carries a pay frequency code with its description, its frequency text and the end of the current
 * period, if known.
 */
using Newtonsoft.Json;
using System;
using System.Runtime.Serialization;

namespace WebApiViewModels.ViewModels
{
    public class PayFrequencyView
    {        
        [IgnoreDataMember]
        public virtual ExtensionDataObject ExtensionData { get; set; }

        public string Code { get; set; }

        public string Description { get; set; }

        public string Frequency { get; set; }

        public DateTime? CurrentPeriodEnd { get; set; }
    }
}
