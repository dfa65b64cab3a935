/*
 * Carries an alert scope code with its description and an integer position used to order scopes.
 */
using System.ComponentModel.DataAnnotations;

namespace WebApiViewModels.ViewModels
{
    public class AlertScopeView
    {
        public string AlertScope { get; set; }
        public string ScopeDescription { get; set; }
        public int ScopeOrder { get; set; }
    }
}
