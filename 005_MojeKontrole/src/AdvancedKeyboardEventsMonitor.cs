/*
 * Tracks which keys are held on one WinForms control and raises its own KeyDown and KeyUp only
 * when that set changes. Resume is run by the constructor and attaches the handlers, and Pause
 * detaches them; both clear the held-key list read by PressedKeys and IsPressed. A focus loss, or
 * deactivation when the control is a form, also empties the list. Dispose pauses and drops the
 * control.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Windows.Forms;

namespace MojeKontrole
{
    public class AdvancedKeyboardEventsMonitor : IDisposable
    {
        /// <summary>
        /// Set by Register and nulled by Unregister; Pause and Resume dereference it, so they need
        /// a live, non-null control.
        /// </summary>
        private Control _control = null;
        private List<Keys> _pressedKeys = new List<Keys>();


        public AdvancedKeyboardEventsMonitor(Control control) { Register(control); }


        public event KeyEventHandler KeyDown;
        protected virtual void OnKeyDown(KeyEventArgs e)
        {
            var keyDown = this.KeyDown;
            if (keyDown != null)
                keyDown(this, e);
        }

        public event KeyEventHandler KeyUp;
        protected virtual void OnKeyUp(KeyEventArgs e)
        {
            var keyUp = this.KeyUp;
            if (keyUp != null)
                keyUp(this, e);
        }


        public ReadOnlyCollection<Keys> PressedKeys
        {
            // AsReadOnly wraps the live list instead of copying it, so a kept reference sees later
            // presses and releases.
            get { return _pressedKeys.AsReadOnly(); }
        }

        public bool IsPressed(Keys key)
        {
            return _pressedKeys.Contains(key);
        }

        /// <summary>
        /// These query the system modifier state directly, so they work while paused and ignore the
        /// tracked list.
        /// </summary>
        public bool IsShiftPressed { get { return (Control.ModifierKeys & Keys.Shift) == Keys.Shift; } }
        public bool IsCtrlPressed { get { return (Control.ModifierKeys & Keys.Control) == Keys.Control; } }
        public bool IsAltPressed { get { return (Control.ModifierKeys & Keys.Alt) == Keys.Alt; } }

        public Keys PressedModifierKeys { get { return Control.ModifierKeys; } }


        public void Pause()
        {
            _control.KeyDown -= control_KeyDown;
            _control.KeyUp -= control_KeyUp;
            _control.LostFocus -= control_LostFocus;
            if (_control is Form) (_control as Form).Deactivate -= control_LostFocus;

            _pressedKeys.Clear();
        }

        public void Resume()
        {
            _control.KeyDown += control_KeyDown;
            _control.KeyUp += control_KeyUp;
            _control.LostFocus += control_LostFocus;
            if (_control is Form) (_control as Form).Deactivate += control_LostFocus;
            // KeyPreview makes the form see key events before its focused child does; Pause leaves
            // it on.
            if (_control is Form) (_control as Form).KeyPreview = true;

            _pressedKeys.Clear();
        }
        
        
        private void Register(Control control)
        {
            this._control = control;

            Resume();
        }
        private void Unregister()
        {
            Pause();

            this._control = null;
        }

        private void control_KeyDown(object sender, KeyEventArgs e)
        {
            // Windows repeats KeyDown while a key is held; this check turns those repeats into one
            // notification per press.
            if (!_pressedKeys.Contains(e.KeyCode))
            {
                _pressedKeys.Add(e.KeyCode);

                OnKeyDown(e);
            }
        }

        private void control_LostFocus(object sender, EventArgs e)
        {
            // Key releases are not delivered once focus is gone, so forget the held keys.
            _pressedKeys.Clear();
        }

        private void control_KeyUp(object sender, KeyEventArgs e)
        {
            // A release whose press was not recorded, such as one after a focus loss cleared the
            // list, raises nothing.
            if (_pressedKeys.Contains(e.KeyCode))
            {
                _pressedKeys.Remove(e.KeyCode);

                OnKeyUp(e);
            }
        }


        public void Dispose()
        {
            Unregister();
        }
    }
}
