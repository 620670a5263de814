/*
 * Exercises PromptTextBox and PromptComboBox on a real shown form. It covers the prompt appearing
 * and going with focus, ValueText set from code, select-all on focus, validation while typing in
 * the combo box, and auto-corrected text from a validator. Parallel test runs are switched off for
 * the assembly, so only one form at a time holds the focus. Each Show and Focus is followed by
 * Application.DoEvents so the queued focus messages reach the helpers before the assertions.
 */
using System;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace MojeKontrole.Tests
{
    /// <summary>
    /// The prompt controls on a shown form (under Xvfb): a button first in the tab order takes the
    /// form's first focus, so the control under test starts unfocused.
    /// </summary>
    public class PromptControlsTests
    {
        private static Form ShowForm(Control control, out Button other)
        {
            var form = new Form();
            other = new Button { TabIndex = 0 };
            control.TabIndex = 1;
            // Moving the control down keeps it clear of the button at the form's top-left corner.
            control.Top = 40;
            form.Controls.Add(other);
            form.Controls.Add(control);
            form.Show();
            // Processes the messages from showing the form, including the first focus, before the
            // test looks at the control.
            Application.DoEvents();
            return form;
        }

        private static void Focus(Control control)
        {
            // Focus returns false when the control cannot take the focus, and the tests rely on it
            // having moved.
            Assert.True(control.Focus());
            Application.DoEvents();
        }

        [Fact]
        public void PromptShowsWhenEmptyAndUnfocusedAndGoesOnFocus()
        {
            var box = new PromptTextBox { PromptText = "E-mail" };
            Button other;
            using (ShowForm(box, out other))
            {
                Assert.True(box.IsPromptDisplaying);
                Assert.Equal("E-mail", box.Text);
                Assert.Equal("", box.ValueText);
                Assert.Equal(box.PromptForeColor, box.ForeColor);
                // Italic because ShowPromptInItalic starts out true.
                Assert.True(box.Font.Italic);

                Focus(box);
                Assert.False(box.IsPromptDisplaying);
                // Gaining focus clears the prompt, leaving the box empty for typing.
                Assert.Equal("", box.Text);
                Assert.Equal(box.ValueForeColor, box.ForeColor);
                Assert.False(box.Font.Italic);

                // Left empty, the prompt comes back; left with a value, the value stays.
                Focus(other);
                Assert.True(box.IsPromptDisplaying);
                Focus(box);
                box.Text = "ana@firma.hr";
                Focus(other);
                // A non-empty value keeps ShowPromptIfEmpty from bringing the prompt back.
                Assert.False(box.IsPromptDisplaying);
                Assert.Equal("ana@firma.hr", box.ValueText);
            }
        }

        [Fact]
        public void ValueTextSetFromCodeReplacesThePromptAndRaisesValueTextChanged()
        {
            var box = new PromptTextBox();
            Button other;
            using (ShowForm(box, out other))
            {
                int changes = 0;
                box.ValueTextChanged += delegate { changes++; };

                // HidePrompt's own clear raises nothing, so the assignment of the value is the one
                // change counted.
                box.ValueText = "Zagreb";
                Assert.False(box.IsPromptDisplaying);
                Assert.Equal("Zagreb", box.Text);
                Assert.Equal(1, changes);

                // Emptying the value from code counts as a change and, with the box unfocused,
                // restores the prompt.
                box.ValueText = "";
                Assert.True(box.IsPromptDisplaying);
                Assert.Equal(box.PromptText, box.Text);
                Assert.Equal(2, changes);
            }
        }

        [Fact]
        public void AllTextIsSelectedOnFocus()
        {
            var box = new PromptTextBox();
            Button other;
            using (ShowForm(box, out other))
            {
                box.ValueText = "Split";
                // Caret at position 2 with nothing selected, so the assertions below pass only if
                // focusing selected all five characters of the value.
                box.Select(2, 0);

                Focus(box);
                Assert.Equal(0, box.SelectionStart);
                Assert.Equal(5, box.SelectionLength);
            }
        }

        [Fact]
        public void ComboBoxValidatesWhenTypingAndRaisesTheResult()
        {
            var combo = new PromptComboBox { Validator = new EmailAddressValidator(), ValidateWhenTyping = true };
            combo.Items.Add("ured@firma.hr");
            Button other;
            using (ShowForm(combo, out other))
            {
                Assert.True(combo.IsPromptDisplaying);
                int valid = 0, invalid = 0;
                combo.ValidInput += delegate { valid++; };
                combo.InvalidInput += delegate { invalid++; };

                Focus(combo);
                // Focusing cleared the prompt without a change event. This text is the first
                // change and fails the e-mail check, so InvalidInput fires once.
                combo.Text = "ured@";
                Assert.Equal(0, valid);
                Assert.Equal(1, invalid);

                // Picking the list item changes the text, which validates again and passes.
                combo.SelectedIndex = 0;
                Assert.Equal("ured@firma.hr", combo.ValueText);
                Assert.Equal(1, valid);
                // A direct Validate of the current value passes as well.
                Assert.True(combo.Validate());
            }
        }

        /// <summary>
        /// A validator that gives corrected text: a 10-digit phone number written with spaces.
        /// </summary>
        private class PhoneValidator : RegexValidator
        {
            /// <summary>
            /// Three groups of three, three and four digits, with any whitespace before, between
            /// and after them.
            /// </summary>
            protected override Regex GetValidatingRegex() { return new Regex(@"^\s*(\d{3})\s*(\d{3})\s*(\d{4})\s*$"); }
            public override bool SupportsAutoFormatting { get { return true; } }
            protected override string GetAutoFormattedText(string rawText, Match match)
            {
                // The groups are rejoined with single spaces, so 0911234567 becomes 091 123 4567.
                return match.Groups[1].Value + " " + match.Groups[2].Value + " " + match.Groups[3].Value;
            }
        }

        [Fact]
        public void ValidationPutsTheAutoCorrectedTextInTheBox()
        {
            // The box is never shown and ValidateWhenTyping is off, so only the explicit Validate
            // calls check the value.
            var box = new PromptTextBox { Validator = new PhoneValidator() };
            int invalid = 0;
            box.InvalidInput += delegate { invalid++; };

            box.ValueText = "0911234567";
            Assert.True(box.Validate());
            // The validator's corrected text differs from the value, so validation wrote it into
            // the box.
            Assert.Equal("091 123 4567", box.ValueText);

            box.ValueText = "091-123";
            Assert.False(box.Validate());
            // A failed check leaves the value as entered and raises InvalidInput, here for the
            // only check that failed.
            Assert.Equal("091-123", box.ValueText);
            Assert.Equal(1, invalid);
        }
    }
}
