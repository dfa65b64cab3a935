/*
 * Carries an hourly usage count for one customer, login and resource; its DateTime member is a
 * nullable integer, not a date type.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace WebApiViewModels.ViewModels
{
    public class CountsHourlyView
    {
        public string CustomerName { get; set; }
        public string LoginName { get; set; }
        public int? Count { get; set; }
        public string Resource { get; set; }
        public int? DateTime { get; set; }

    }
}
