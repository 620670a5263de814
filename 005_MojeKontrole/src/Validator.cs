using System.ComponentModel;

namespace MojeKontrole
{
    /// <summary>
    /// Base of the validator components that a PromptTextBox or PromptComboBox checks its text with.
    /// </summary>
    public abstract class Validator : Component
    {
        public abstract ValidationResult Validate(string text);

        /// <summary>
        /// True when <see cref="ValidationResult.AutoCorrectedText"/> is given for valid text.
        /// </summary>
        public abstract bool SupportsAutoFormatting { get; }
    }
}
