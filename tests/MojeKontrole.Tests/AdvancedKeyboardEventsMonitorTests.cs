/*
 * Drives AdvancedKeyboardEventsMonitor through a bare Control whose protected key and focus
 * handlers are called directly, and checks the monitor's reporting rules. A held key is reported
 * once however often it auto-repeats, and a release is reported only for a key seen pressed.
 * Nothing is tracked while paused, and resuming starts with no keys held. Losing the focus forgets
 * held keys, so their next press is reported again.
 */
using System.Collections.Generic;
using System.Windows.Forms;
using Xunit;

namespace MojeKontrole.Tests
{
    public class AdvancedKeyboardEventsMonitorTests
    {
        /// <summary>
        /// A control whose key events the test raises, as the window system would.
        /// </summary>
        private class KeyControl : Control
        {
            /// <summary>
            /// Calls the protected On... methods so the monitor's handlers run as if the window
            /// system had sent the messages.
            /// </summary>
            public void Down(Keys key) { OnKeyDown(new KeyEventArgs(key)); }
            public void Up(Keys key) { OnKeyUp(new KeyEventArgs(key)); }
            public void Leave() { OnLostFocus(System.EventArgs.Empty); }
        }

        [Fact]
        public void HeldKeyIsReportedOncePerPressAndReleaseOnlyAfterASeenPress()
        {
            var control = new KeyControl();
            using (var monitor = new AdvancedKeyboardEventsMonitor(control))
            {
                var events = new List<string>();
                monitor.KeyDown += (s, e) => events.Add("down " + e.KeyCode);
                monitor.KeyUp += (s, e) => events.Add("up " + e.KeyCode);

                control.Down(Keys.A);
                control.Down(Keys.A);   // auto-repeat while held
                control.Down(Keys.B);
                Assert.True(monitor.IsPressed(Keys.A));
                // PressedKeys lists A before B here, the order in which they went down.
                Assert.Equal("A, B", string.Join(", ", monitor.PressedKeys));
                control.Up(Keys.A);
                // C was never seen pressed, so its release must be dropped.
                control.Up(Keys.C);     // never seen pressed
                Assert.False(monitor.IsPressed(Keys.A));

                // While paused nothing is tracked, and resuming starts with no keys held.
                monitor.Pause();
                control.Down(Keys.D);
                monitor.Resume();
                // B went down before the pause, but resuming cleared the held keys, so its release
                // is not reported.
                control.Up(Keys.B);

                // Of seven key calls only three reach the handlers; the repeat of A, the release
                // of C, the press of D while paused and the release of B after resuming are all
                // dropped.
                Assert.Equal(new[] { "down A", "down B", "up A" }, events);
                Assert.Empty(monitor.PressedKeys);
            }
        }

        [Fact]
        public void KeyHeldWhileFocusIsLostIsReportedAgainOnItsNextPress()
        {
            var control = new KeyControl();
            using (var monitor = new AdvancedKeyboardEventsMonitor(control))
            {
                var downs = 0;
                monitor.KeyDown += (s, e) => downs++;

                control.Down(Keys.A);
                // The lost focus must drop A from the held keys; otherwise the second press would
                // count as a repeat and downs would stay at 1.
                control.Leave();        // its key-up goes to another control
                control.Down(Keys.A);

                Assert.Equal(2, downs);
            }
        }
    }
}
