/*
 * Holds the settings for one value conversion: the source and target types, a label, and a primary
 * and a fallback culture. Unset cultures resolve to defaults when read, not when the context is
 * created.
 */
namespace Licensing
{
    using System;
    using System.Globalization;

    internal class ConversionContext
    {
        private Type sourceType;

        private Type targetType;

        private CultureInfo culture;

        private CultureInfo fallbackCulture;

        /// <summary>
        /// Stays null until SetLabel is called, and GetLabel returns whatever was stored, null
        /// included.
        /// </summary>
        private string label = null;
        public ConversionContext()
        {
        }

        public string GetLabel()
        {
            string path = this.label;
            return path;
        }

        public void SetLabel(string path)
        {
            this.label = path;
        }

        public void SetSourceType(Type retType)
        {
            this.sourceType = retType;
        }

        public Type GetSourceType()
        {
            Type retType = this.sourceType;
            return retType;
        }

        public void SetTargetType(Type streamReaderType)
        {
            this.targetType = streamReaderType;
        }

        public Type GetTargetType()
        {
            Type streamReaderType = this.targetType;
            return streamReaderType;
        }

        /// <summary>
        /// Returns CultureInfo.CurrentCulture at the time of the call when no culture is set, so
        /// passing null to SetCulture restores that default.
        /// </summary>
        public CultureInfo GetCulture()
        {
            CultureInfo ret;
            bool current = !(this.culture == null);

            if (!current)
            {
                ret = CultureInfo.CurrentCulture;
            }
            else
            {
                ret = this.culture;
            }

            return ret;
        }

        public void SetCulture(CultureInfo culture)
        {
            this.culture = culture;
        }

        /// <summary>
        /// Falls back to CultureInfo.InvariantCulture when no culture was set or null was passed.
        /// </summary>
        public CultureInfo GetFallbackCulture()
        {
            CultureInfo ret;
            bool current = !(this.fallbackCulture == null);

            if (!current)
            {
                ret = CultureInfo.InvariantCulture;
            }
            else
            {
                ret = this.fallbackCulture;
            }

            return ret;
        }

        public void SetFallbackCulture(CultureInfo culture)
        {
            this.fallbackCulture = culture;
        }
    }
}
