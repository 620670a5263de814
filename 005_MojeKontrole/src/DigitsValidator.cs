using System.Text.RegularExpressions;

namespace MojeKontrole
{
    /// <remarks>
    /// If you set AllowsHexDigits to false, then the regular expression used for validation
    /// is "^[0-9]+$".
    /// <br/>
    /// If you set AllowsHexDigits to true, then the regular expression used for validation
    /// is "^[0-9a-fA-F]+$".
    /// </remarks>
    public sealed class DigitsValidator : RegexValidator
    {
        /// <summary>
        /// Defaults to false, so only decimal digits are accepted until this is set.
        /// </summary>
        private bool _allowsHexDigits;

        /// <summary>
        /// Returns a Regex object used for validating.
        /// </summary>
        /// <returns>
        /// If you set <see cref="AllowsHexDigits"/> to <b>false</b>, then the regular expression used for validation
        /// is "^[0-9]+$".
        /// <br />
        /// If you set AllowsHexDigits to <b>true</b>, then the regular expression used for validation
        /// is "^[0-9a-fA-F]+$".
        /// </returns>
        protected override Regex GetValidatingRegex()
        {
            // A new Regex is built on every call, so changing AllowsHexDigits takes effect at the
            // next validation.
            if (_allowsHexDigits)
            {
                // Both letter cases are accepted, so "1aF" passes while "1g" does not.
                return new System.Text.RegularExpressions.Regex(@"^[0-9a-fA-F]+$");
            }

            // The + means an empty string never matches and fails validation.
            return new System.Text.RegularExpressions.Regex(@"^[0-9]+$");
        }

        /// <summary>
        /// Gets or sets a value indicating whether the input can be lollower hexademical notation.
        /// </summary>
        public bool AllowsHexDigits {
            get { return _allowsHexDigits; }
            set { _allowsHexDigits = value; }
        }
    }
}
