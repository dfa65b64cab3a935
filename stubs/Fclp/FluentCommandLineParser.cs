// Stand-in for the FluentCommandLineParser library (not the real library): the command-line
// parser that 003_EvriDex and 008_LorreNex call, with only the members they use, written from
// those callers. Options start with '/', '-' or '--' and match by short or long name; the
// values are the arguments up to the next option. Options nobody set up are ignored.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Linq.Expressions;
using System.Reflection;

namespace Fclp
{
    /// <summary>
    /// The result here has only HasErrors and ErrorText. The library's ICommandLineParserResult
    /// also has other members, such as EmptyArgs, HelpCalled and UnMatchedOptions.
    /// </summary>
    public interface ICommandLineParserResult
    {
        bool HasErrors { get; }
        string ErrorText { get; }
    }

    class CommandLineParserResult : ICommandLineParserResult
    {
        public List<string> Errors = new List<string>();
        public bool HasErrors => Errors.Count > 0;
        public string ErrorText => string.Join(Environment.NewLine, Errors);
    }

    /// <summary>One option as set up; Bind converts the values found after it on the command line.</summary>
    public abstract class CommandLineOption
    {
        internal char? ShortName;
        internal string LongName;
        internal bool IsRequired;
        internal abstract string Bind(List<string> values);      // returns an error text or null
        internal abstract void ApplyDefault();
        internal string Name => LongName ?? ShortName.ToString();
    }

    public class CommandLineOption<T> : CommandLineOption
    {
        Action<T> callback;
        bool hasDefault;
        T defaultValue;

        public CommandLineOption<T> Required() { IsRequired = true; return this; }
        public CommandLineOption<T> Callback(Action<T> callback) { this.callback += callback; return this; }
        public CommandLineOption<T> SetDefault(T value) { hasDefault = true; defaultValue = value; return this; }

        internal override void ApplyDefault()
        {
            if (hasDefault) callback?.Invoke(defaultValue);
        }

        internal override string Bind(List<string> values)
        {
            Type type = typeof(T);
            object value;
            try
            {
                if (type == typeof(List<string>))
                    value = new List<string>(values);
                else if (type == typeof(bool) && values.Count == 0)
                    value = true;                                               // a bare flag is true
                else if (values.Count == 0)
                    return $"Option '{Name}' has no value.";
                else if (type.IsEnum)
                {
                    if (!Enum.GetNames(type).Any(n => n.Equals(values[0], StringComparison.OrdinalIgnoreCase)))
                        return $"Option '{Name}': '{values[0]}' is not one of {string.Join(", ", Enum.GetNames(type))}.";
                    value = Enum.Parse(type, values[0], true);
                }
                else
                    value = Convert.ChangeType(values[0], type, CultureInfo.InvariantCulture);
            }
            catch (Exception e) when (e is FormatException || e is OverflowException)
            {
                return $"Option '{Name}': '{values[0]}' is not a valid {type.Name}.";
            }
            callback?.Invoke((T)value);
            return null;
        }
    }

    public class FluentCommandLineParser
    {
        readonly List<CommandLineOption> options = new List<CommandLineOption>();

        public CommandLineOption<T> Setup<T>(char shortOption, string longOption) => Add<T>(shortOption, longOption);

        public CommandLineOption<T> Setup<T>(string longOption) => Add<T>(null, longOption);

        /// <summary>
        /// This stub adds an option without checking whether its name is already set up, and Parse
        /// then binds only the first match. The library instead throws OptionAlreadyExistsException
        /// when a name is set up twice.
        /// </summary>
        internal CommandLineOption<T> Add<T>(char? shortOption, string longOption)
        {
            var option = new CommandLineOption<T> { ShortName = shortOption, LongName = longOption };
            options.Add(option);
            return option;
        }

        /// <summary>The option name a token carries, or null when the token is a value.</summary>
        static string OptionName(string token)
        {
            string name = token.StartsWith("--") ? token.Substring(2)
                : token.StartsWith("-") || token.StartsWith("/") ? token.Substring(1) : null;
            return string.IsNullOrEmpty(name) ? null : name;
        }

        public ICommandLineParserResult Parse(string[] args)
        {
            var result = new CommandLineParserResult();
            var seen = new HashSet<CommandLineOption>();
            for (int i = 0; i < args.Length;)
            {
                string name = OptionName(args[i]);
                var values = new List<string>();
                for (i++; i < args.Length && OptionName(args[i]) == null; i++) values.Add(args[i]);
                if (name == null) continue;                                     // values before the first option
                var option = options.FirstOrDefault(o => o.LongName == name || (name.Length == 1 && o.ShortName == name[0]));
                if (option == null) continue;
                seen.Add(option);
                string error = option.Bind(values);
                if (error != null) result.Errors.Add(error);
            }
            foreach (var option in options.Where(o => !seen.Contains(o)))
            {
                if (option.IsRequired) result.Errors.Add($"Option '{option.Name}' is required.");
                else option.ApplyDefault();
            }
            return result;
        }
    }

    /// <summary>Parses into the properties of an object of type TBuildType.</summary>
    public class FluentCommandLineParser<TBuildType> where TBuildType : new()
    {
        readonly FluentCommandLineParser parser = new FluentCommandLineParser();

        public TBuildType Object { get; } = new TBuildType();

        public OptionBuilder<TProperty> Setup<TProperty>(Expression<Func<TBuildType, TProperty>> propertyPicker)
        {
            var property = (PropertyInfo)((MemberExpression)propertyPicker.Body).Member;
            return new OptionBuilder<TProperty>(this, value => property.SetValue(Object, value));
        }

        public ICommandLineParserResult Parse(string[] args) => parser.Parse(args);

        public class OptionBuilder<TProperty>
        {
            readonly FluentCommandLineParser<TBuildType> owner;
            readonly Action<TProperty> assign;

            internal OptionBuilder(FluentCommandLineParser<TBuildType> owner, Action<TProperty> assign)
            {
                this.owner = owner;
                this.assign = assign;
            }

            public CommandLineOption<TProperty> As(char shortOption, string longOption) => owner.parser.Add<TProperty>(shortOption, longOption).Callback(assign);

            public CommandLineOption<TProperty> As(string longOption) => owner.parser.Add<TProperty>(null, longOption).Callback(assign);
        }
    }
}

namespace Fclp.Internals.Extensions
{
    public static class StringExtensions
    {
        public static bool IsNullOrEmpty(this string value) => string.IsNullOrEmpty(value);
    }
}
