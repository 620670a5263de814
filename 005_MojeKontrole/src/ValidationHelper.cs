using System;

namespace MojeKontrole.Internal
{
    /// <summary>
    /// Checks the control's value with its Validator, puts the validator's corrected text in the
    /// control and raises ValidInput or InvalidInput; with ValidateWhenTyping on, on every change.
    /// </summary>
    internal class ValidationHelper
    {
        private ITextControl _control;
        private Validator _validator;
        private bool _validateWhenTyping;

        public event EventHandler InvalidInput;
        public event EventHandler ValidInput;

        public ValidationHelper(ITextControl control)
        {
            _control = control;
            ((IPromptText)_control).ValueTextChanged += new EventHandler(control_ValueTextChanged);
        }

        public Validator Validator
        {
            get { return _validator; }
            set { _validator = value; }
        }

        public bool ValidateWhenTyping
        {
            get { return _validateWhenTyping; }
            set { _validateWhenTyping = value; }
        }

        /// <summary>
        /// With no Validator every value is valid.
        /// </summary>
        public bool PerformValidate()
        {
            if (_validator == null) return true;

            IPromptText promptText = (IPromptText)_control;
            ValidationResult result = _validator.Validate(promptText.ValueText);
            if (result.Success)
            {
                if (result.AutoCorrectedText != null && result.AutoCorrectedText != promptText.ValueText)
                    promptText.ValueText = result.AutoCorrectedText;
                if (ValidInput != null) ValidInput(this, EventArgs.Empty);
            }
            else
            {
                if (InvalidInput != null) InvalidInput(this, EventArgs.Empty);
            }
            return result.Success;
        }

        private void control_ValueTextChanged(object sender, EventArgs e)
        {
            if (_validateWhenTyping) PerformValidate();
        }
    }
}
