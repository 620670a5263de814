/*
 * Lets an edit box show a hint while it holds no value. When the control is empty and unfocused,
 * the helper writes the prompt into its Text and switches to the prompt colour and, by default, an
 * italic font; on focus it clears the prompt and restores the value look. The _isPromptDisplaying
 * flag tells the prompt apart from a real value, so ValueText reads as empty while the prompt
 * shows. Text the helper writes itself is marked with _changing so its TextChanged handler ignores
 * it. Any other change ends the prompt state, raises ValueTextChanged (which ValidationHelper
 * listens to) and may bring the prompt back.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace MojeKontrole.Internal
{
    /// <summary>
    /// Shows the prompt in the control while its value is empty and it has no focus, in the prompt
    /// color (and in italic), and keeps the entered value apart from the prompt.
    /// </summary>
    internal class PromptTextHelper
    {
        private ITextControl _control;
        private string _promptText = "Enter text here";
        private Color _promptForeColor = SystemColors.GrayText;
        /// <summary>
        /// Taken from the control once, at construction; ApplyAppearance's later writes to
        /// ForeColor do not update it.
        /// </summary>
        private Color _valueForeColor;
        // Null while the value font is inherited from the parent.
        private Font _valueFont;
        private bool _showPromptInItalic = true;
        private bool _isPromptDisplaying;
        // Set while the helper itself changes the control's text.
        private bool _changing;

        public event EventHandler ValueTextChanged;

        public PromptTextHelper(ITextControl control)
        {
            _control = control;
            _valueForeColor = control.ForeColor;

            _control.GotFocus += new EventHandler(control_GotFocus);
            _control.LostFocus += new EventHandler(control_LostFocus);
            _control.TextChanged += new EventHandler(control_TextChanged);
            _control.ParentChanged += new EventHandler(control_ParentChanged);

            // A new control is empty and unfocused, so it starts out showing the prompt.
            ShowPromptIfEmpty();
        }

        public string PromptText
        {
            get { return _promptText; }
            set
            {
                _promptText = value;
                // The text is rewritten only while the prompt is on show; an entered value is left
                // alone.
                if (_isPromptDisplaying) SetText(_promptText);
            }
        }

        public string ValueText
        {
            // Returns the empty string instead of the prompt, so callers and validators never see
            // the prompt as input.
            get { return _isPromptDisplaying ? "" : _control.Text; }
            set
            {
                // Example: setting "Zagreb" hides the prompt with a silent clear, then the
                // assignment raises TextChanged and so ValueTextChanged once. Setting ""
                // afterwards raises it again and, if the control is unfocused, brings the prompt
                // back. Setting an empty value while the prompt shows changes nothing and raises
                // nothing.
                if (_isPromptDisplaying && string.IsNullOrEmpty(value)) return;
                HidePrompt();
                _control.Text = value;
            }
        }

        public Color PromptForeColor
        {
            get { return _promptForeColor; }
            set { _promptForeColor = value; ApplyAppearance(); }
        }

        public Color ValueForeColor
        {
            get { return _valueForeColor; }
            set { _valueForeColor = value; ApplyAppearance(); }
        }

        public Font ValueFont
        {
            get
            {
                if (_valueFont != null) return _valueFont;
                // Without a font of its own, the value font follows the parent's font, or the
                // WinForms default when there is no parent.
                return _control.Parent != null ? _control.Parent.Font : Control.DefaultFont;
            }
            set { _valueFont = value; ApplyAppearance(); }
        }

        public bool ShowPromptInItalic
        {
            get { return _showPromptInItalic; }
            set { _showPromptInItalic = value; ApplyAppearance(); }
        }

        public bool IsPromptDisplaying
        {
            get { return _isPromptDisplaying; }
        }

        /// <summary>
        /// Applies the look again after the parent's font changed.
        /// </summary>
        public void CheckParentAppearance()
        {
            ApplyAppearance();
        }

        private void ApplyAppearance()
        {
            if (_isPromptDisplaying)
            {
                _control.ForeColor = _promptForeColor;
                // The italic prompt font is built from the value font, keeping its family and size
                // and adding Italic to its style.
                _control.Font = _showPromptInItalic ? new Font(ValueFont, ValueFont.Style | FontStyle.Italic) : ValueFont;
            }
            else
            {
                _control.ForeColor = _valueForeColor;
                // A null font lets the control inherit its parent's font again.
                _control.Font = _valueFont;
            }
        }

        private void SetText(string text)
        {
            // Marking the change lets control_TextChanged tell the helper's own writes from the
            // user's; finally clears the mark even if setting the text throws.
            _changing = true;
            try { _control.Text = text; }
            finally { _changing = false; }
        }

        private void ShowPromptIfEmpty()
        {
            // Nothing to do when the prompt is already up, the user is in the box, or the box
            // holds a value.
            if (_isPromptDisplaying || _control.Focused || !string.IsNullOrEmpty(_control.Text)) return;
            // The flag is set before the text so that ApplyAppearance picks the prompt look.
            _isPromptDisplaying = true;
            SetText(_promptText);
            ApplyAppearance();
        }

        private void HidePrompt()
        {
            if (!_isPromptDisplaying) return;
            // Cleared before the text is emptied, so ValueText reads the real, empty text and
            // ApplyAppearance restores the value look.
            _isPromptDisplaying = false;
            SetText("");
            ApplyAppearance();
        }

        private void control_GotFocus(object sender, EventArgs e)
        {
            HidePrompt();
        }

        private void control_LostFocus(object sender, EventArgs e)
        {
            ShowPromptIfEmpty();
        }

        private void control_ParentChanged(object sender, EventArgs e)
        {
            ApplyAppearance();
        }

        private void control_TextChanged(object sender, EventArgs e)
        {
            // Writes made through SetText are not user changes and raise nothing.
            if (_changing) return;
            // Text set from outside while the prompt shows replaces the prompt.
            if (_isPromptDisplaying)
            {
                _isPromptDisplaying = false;
                ApplyAppearance();
            }
            // Raised before the prompt may return, so listeners read the real value rather than
            // the prompt.
            if (ValueTextChanged != null) ValueTextChanged(this, e);
            ShowPromptIfEmpty();
        }
    }
}
