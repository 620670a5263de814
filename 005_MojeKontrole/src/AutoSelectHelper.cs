using System;
using System.Windows.Forms;

namespace MojeKontrole.Internal
{
    /// <summary>
    /// Selects all the control's text when it gets the focus. When a mouse click gave the focus, the
    /// click's own caret placement is undone by selecting all again on the button's release.
    /// </summary>
    internal class AutoSelectHelper
    {
        private ITextControl _control;
        private bool _enabled = true;
        private bool _selectOnMouseUp;

        public AutoSelectHelper(ITextControl control)
        {
            _control = control;
            _control.GotFocus += new EventHandler(control_GotFocus);
            _control.MouseUp += new MouseEventHandler(control_MouseUp);
        }

        public bool Enabled
        {
            get { return _enabled; }
            set { _enabled = value; }
        }

        private void control_GotFocus(object sender, EventArgs e)
        {
            if (!_enabled) return;
            _control.SelectAll();
            _selectOnMouseUp = Control.MouseButtons != MouseButtons.None;
        }

        private void control_MouseUp(object sender, MouseEventArgs e)
        {
            if (!_selectOnMouseUp) return;
            _selectOnMouseUp = false;
            _control.SelectAll();
        }
    }
}
