using System.Collections.Generic;

namespace WebApiViewModels.Validation
{
    /// <summary>
    /// Simple class to hold errors resulting from the (supported) Validators
    /// </summary>
    public class ValidationError
    {
        /// <summary>
        /// Key names the field or view, and Value holds the readable message. Both are fixed at
        /// construction.
        /// </summary>
        public ValidationError(string key, string value)
        {
            _key = key;
            _value = value;
        }

        /// <summary>
        /// Read-only after construction. Keys are not unique within a list, so several errors may
        /// share one key.
        /// </summary>
        private string _key;
        public string Key { get { return _key; } }

        private string _value;
        public string Value { get { return _value; } }
    }

    /// <summary>
    /// Custom class holding validation errors
    /// </summary>
    public class ValidationErrorList : List<ValidationError>
    {

    }
}
