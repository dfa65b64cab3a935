namespace WebApiViewModels.Utils
{
    /// <summary>
    /// Shared arguments of the validation attributes: text may not hold apostrophes or quotes.
    /// </summary>
    public static class ValidationRules
    {
        public const string NoApostrophesOrQuoteRegex = "([^'\"])*";
        public const string ErrorMessage = "{0} is invalid.";
    }
}
