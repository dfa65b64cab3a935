/*
 * Holds one service setting as a category, key and value, with the time it last changed; every
 * property is virtual.
 */
using System;
using System.ComponentModel.DataAnnotations;

namespace WebApiViewModels.ViewModels
{
    public class ServiceInfoView
    {
        public virtual int ServiceInfoId { get; set; }

        public virtual string Category { get; set; }

        public virtual string Key { get; set; }

        public virtual string Value { get; set; }

        public virtual DateTime? ChangedDate { get; set; }

    }
}
