/*
 * Carries an alert severity code with its description and an integer position used to order
 * severities.
 */
using System.ComponentModel.DataAnnotations;

namespace WebApiViewModels.ViewModels
{
    public class AlertSeverityView
    {
        public string AlertSeverity { get; set; }
        public string SeverityDescription { get; set; }
        public int SeverityOrder { get; set; }
    }
}
