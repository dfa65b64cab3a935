/*
 * Records one raised alert, linked by id to its definition and optionally to a user and a payroll
 * database, with its date and free-text details. The virtual reference properties carry those
 * related objects alongside their ids.
 */
using System.ComponentModel.DataAnnotations;
using System;

namespace WebApiViewModels.ViewModels
{
    public class AlertInstanceView
    {
        public int AlertInstanceId { get; set; }
        public int AlertDefinitionId { get; set; }
        public DateTime? AlertDate { get; set; }
        public string AlertDetails { get; set; }
        public int? UserId { get; set; }
        public int? PayrollDatabaseId { get; set; }

        public virtual AlertDefinitionView AlertDefinition { get; set; }
        public virtual PayrollDatabaseView PayrollDatabase { get; set; }
        public virtual UserView User { get; set; }
    }
}
