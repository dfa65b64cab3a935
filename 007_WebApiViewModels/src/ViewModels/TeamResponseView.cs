/*
 * Reports results for teams: success and failure totals, which are set separately from the list,
 * and one entry per team with its code, name, modified time and validation errors. The list starts
 * empty.
 */
using System;
using System.Collections.Generic;
using WebApiViewModels.Validation;

namespace WebApiViewModels.ViewModels
{
    public class TeamResponseView
    {
        public int TotalSuccess { get; set; }

        public int TotalFail { get; set; }

        public List<TeamItemResponseView> Teams { get; set; } = new List<TeamItemResponseView>();
    }

    public class TeamItemResponseView
    {
        public string TeamCode { get; set; } 

        public string TeamName { get; set; }

        public DateTime? ModifiedDateTime { get; set; }

        public ValidationErrorList Errors { get; set; }
    }
}
