/*
 * Carries an alert category code with its description and an integer position used to order
 * categories.
 */
using System.ComponentModel.DataAnnotations;

namespace WebApiViewModels.ViewModels
{
    public class AlertCategoryView
    {
        public string AlertCategory { get; set; }
        public string CategoryDescription { get; set; }
        public int CategoryOrder { get; set; }
    }
}
