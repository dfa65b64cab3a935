/*
 * Carries a daily usage count for one customer, login and resource on a date; both the count and
 * the date may be null.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace WebApiViewModels.ViewModels
{
    public class CountsDailyView
    { 
        public string CustomerName {get;set;}
        public string LoginName { get; set; }
        public int? Count { get; set; }
        public string Resource { get; set; }
        public DateTime? Date { get; set; }
    }
}
