/*
 * Input models for team memberships and teams. Codes and team names are required, capped in length
 * and may not contain single or double quotes. ModifiedDateTime is optional.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace WebApiViewModels.ViewModels
{
    public class MembershipView
    {
        [Required]
        [RegularExpression("([^'\"])*")]
        [StringLength(100)]
        public virtual string TeamCode { get; set; }

        [Required]
        [RegularExpression("([^'\"])*")]
        [StringLength(20)]
        public virtual string EmpCode { get; set; }

        /// <summary>
        /// RoleName has no quote rule, so a value such as "Team's lead" passes as long as it fits
        /// in 40 characters.
        /// </summary>
        [Required]
        [StringLength(40)]
        public virtual string RoleName { get; set; }

        public DateTime? ModifiedDateTime { get; set; }
    }

    public class TeamView
    {
        [Required]
        [RegularExpression("([^'\"])*")]
        [StringLength(100)]
        public virtual string TeamCode { get; set; }

        [Required]
        [RegularExpression("([^'\"])*")]
        [StringLength(255)]
        public virtual string TeamName { get; set; }

        public DateTime? ModifiedDateTime { get; set; }
    }
}
