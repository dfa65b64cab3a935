/*
 * Describes one alert definition: its id and name, its category, scope and severity as plain
 * string codes, whether it runs against a payroll database, a nullable run interval and an on/off
 * flag.
 */
using System.ComponentModel.DataAnnotations;
using System;

namespace WebApiViewModels.ViewModels
{
    public class AlertDefinitionView
    {
        public int AlertDefinitionId { get; set; }
        public string AlertName { get; set; }
        public string AlertCategory { get; set; }
        public string AlertScope { get; set; }
        public string AlertSeverity { get; set; }
        public bool RunOnPayrollDatabase { get; set; }
        public DateTime? RunInterval { get; set; }        
        public bool Enabled { get; set; }
    }
}
