/*
 * Builds one window with a button, an e-mail PromptTextBox that validates on every change, a
 * PromptComboBox of four city names and a message label. It wires the box's validation results to
 * the label text and the box colour, then runs the message loop. With --zatvori, a WinForms timer
 * closes the window a second after it appears, and the prompt state of both boxes is written to
 * the console as it closes.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace MojeKontrole.Primjer
{
    /// <summary>
    /// Example: a PromptTextBox that checks an e-mail address as it is typed, and a PromptComboBox.
    /// With the argument --zatvori the window closes by itself a second after it is shown.
    /// </summary>
    internal static class Program
    {
        [STAThread]
        private static void Main(string[] args)
        {
            Application.EnableVisualStyles();

            var form = new Form { Text = "MojeKontrole", ClientSize = new Size(320, 150) };
            // TabIndex 0 puts the button first in the tab order, so it takes the form's first
            // focus. The e-mail box therefore starts unfocused and empty, and shows its prompt.
            var gumb = new Button { Text = "Provjeri", Location = new Point(12, 100), TabIndex = 0 };
            var email = new PromptTextBox
            {
                PromptText = "e-mail adresa",
                Validator = new EmailAddressValidator(),
                ValidateWhenTyping = true,
                Location = new Point(12, 12),
                Width = 296,
                TabIndex = 1
            };
            var grad = new PromptComboBox { PromptText = "grad", Location = new Point(12, 44), Width = 296, TabIndex = 2 };
            grad.Items.AddRange(new object[] { "Zagreb", "Split", "Rijeka", "Osijek" });
            var poruka = new Label { Location = new Point(12, 74), AutoSize = true };

            // With ValidateWhenTyping on, one of these two handlers runs after every change to the
            // value: a valid address restores the window colour and an invalid one tints the box.
            email.ValidInput += delegate { email.BackColor = SystemColors.Window; poruka.Text = "Ispravna e-mail adresa."; };
            email.InvalidInput += delegate { email.BackColor = Color.MistyRose; poruka.Text = "Neispravna e-mail adresa."; };
            // Clicking the button moves the focus off the box and runs its Validate, which raises
            // one of the two events above.
            gumb.Click += delegate { email.Validate(); };

            form.Controls.AddRange(new Control[] { gumb, email, grad, poruka });

            if (Array.IndexOf(args, "--zatvori") >= 0)
            {
                var timer = new Timer { Interval = 1000 };
                // Stopping first keeps the timer from ticking again while the form closes.
                timer.Tick += delegate { timer.Stop(); form.Close(); };
                // Starting on Shown counts the second from when the window appears, not from when
                // it was built.
                form.Shown += delegate { timer.Start(); };
                form.FormClosed += delegate
                {
                    // Runs after the window is gone, so it reports the state the boxes were left
                    // in.
                    Console.WriteLine("e-mail: prompt '{0}' prikazan: {1}; grad: prompt '{2}' prikazan: {3}",
                        email.PromptText, email.IsPromptDisplaying, grad.PromptText, grad.IsPromptDisplaying);
                };
            }

            Application.Run(form);
        }
    }
}
