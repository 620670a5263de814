/*
 * Listens to Click, MouseDown, MouseMove and MouseUp on one control and re-raises each as several
 * finer events, for specific buttons and for drag phases. A press records the drag anchor and
 * resets the movement step. Each move updates the location and step, and the first move with any
 * button held starts a drag that the next release ends. Every raised event gets a new
 * AdvancedMouseEventArgs built from this state at that moment, and the last raw args are kept so
 * ContinousDraggingMove can replay a move without new input. Dispose detaches the handlers.
 */
using System;
using System.Drawing;
using System.Windows.Forms;

namespace MojeKontrole
{
    public class AdvancedMouseEventsMonitor : IDisposable
    {
        /// <summary>
        /// True from the first move with a button held until the following MouseUp; a press with no
        /// movement never sets it.
        /// </summary>
        private bool _isDragging;
        private Point _draggingAnchor;
        private Size _lastMovedVector;
        private Point _location;
        /// <summary>
        /// Raw args of the most recent event handled; null until the first one, which makes
        /// ContinousDraggingMove do nothing.
        /// </summary>
        private MouseEventArgs _lastEventArgs = null;
        private Control _control = null;


        public AdvancedMouseEventsMonitor(Control control) { Register(control); }


        public bool IsDragging { get { return _isDragging; } }
        /// <summary>
        /// The three state properties are virtual with protected setters, and the handlers write
        /// through them, so a subclass can observe or adjust each update; several reads inside the
        /// class use the fields directly.
        /// </summary>
        public virtual Point DraggingAnchor
        {
            get { return _draggingAnchor; }
            protected set { _draggingAnchor = value; }
        }
        public virtual Size LastMovedVector
        {
            get { return _lastMovedVector; }
            protected set { _lastMovedVector = value; }
        }
        public virtual Point Location
        {
            get { return _location; }
            protected set { _location = value; }
        }
        public Size DraggedSize
        {
            // Reads Location through the property but the anchor from its field: anchor (10,20)
            // and location (4,50) give (-6,30).
            get { return new Size(this.Location.X - _draggingAnchor.X, this.Location.Y - _draggingAnchor.Y); }
        }
        public Rectangle DraggedBounds
        {
            get
            {
                var x1 = Location.X;
                var x2 = _draggingAnchor.X;
                var y1 = Location.Y;
                var y2 = _draggingAnchor.Y;

                // The box spanned by anchor and location, with non-negative size whichever
                // direction the pointer moved.
                return new Rectangle(Math.Min(x1, x2), Math.Min(y1, y2), Math.Abs(x2 - x1), Math.Abs(y2 - y1));
            }
        }


        /// <summary>
        /// Re-raises the last recorded event as a move without new input, so handlers run while the
        /// pointer is still; it repeats the old coordinates and the old step.
        /// </summary>
        public void ContinousDraggingMove()
        {
            // Writes each field back through its virtual setter so overriding setters run as they
            // would on a real move.
            this.Location = this._location;
            this.LastMovedVector = this._lastMovedVector;

            if (_lastEventArgs != null)
            {
                var args = CreateAdvancedMouseEventArgs(_lastEventArgs);

                OnMouseMove(args);

                // Chooses by the drag flag rather than by a button, since the stored args may come
                // from a Click or MouseUp as well.
                if (_isDragging)
                {
                    OnMouseDragging(args);
                }
                else
                {
                    OnMouseMoveWithoutDragging(args);
                }
            }
        }


        private AdvancedMouseEventArgs CreateAdvancedMouseEventArgs(MouseEventArgs originalEventArgs)
        {
            var resultEvArgs = GetPackagedMouseEventArgs(originalEventArgs);
            // Every raised event passes through here, so the stored args belong to the latest
            // event handled, including clicks and releases.
            this._lastEventArgs = originalEventArgs;

            return resultEvArgs;
        }

        /// <summary>
        /// Override to supply a derived args type; the snapshot reads the fields, not the virtual
        /// properties.
        /// </summary>
        protected virtual AdvancedMouseEventArgs GetPackagedMouseEventArgs(MouseEventArgs originalEventArgs)
        {
            return new AdvancedMouseEventArgs(originalEventArgs.Button, originalEventArgs.Clicks, originalEventArgs.X, originalEventArgs.Y, originalEventArgs.Delta, _isDragging, _draggingAnchor, _lastMovedVector);
        }

        private void control_Click(object sender, EventArgs e)
        {
            var evArgs = e as MouseEventArgs;
            // Click may arrive with plain EventArgs; only mouse clicks continue.
            if (evArgs == null) return;
            // Button-specific events fire first, then the general one; other buttons, such as the
            // middle one, get only the general event.
            switch (evArgs.Button)
            {
                case MouseButtons.Left:
                    OnMouseLeftButtonClick(CreateAdvancedMouseEventArgs(evArgs));
                    break;
                case MouseButtons.Right:
                    OnMouseRightButtonClick(CreateAdvancedMouseEventArgs(evArgs));
                    break;
                default: break;
            }
            OnMouseClick(CreateAdvancedMouseEventArgs(evArgs));
        }

        private void control_MouseDown(object sender, MouseEventArgs e)
        {
            // The press point becomes both anchor and location and the step is zeroed, so
            // DraggedSize starts at zero and the first move's step is measured from here.
            DraggingAnchor = e.Location;
            LastMovedVector = Size.Empty;
            Location = _draggingAnchor;

            switch (e.Button)
            {
                case MouseButtons.Left:
                    OnMouseLeftButtonDown(CreateAdvancedMouseEventArgs(e));
                    break;
                case MouseButtons.Right:
                    OnMouseRightButtonDown(CreateAdvancedMouseEventArgs(e));
                    break;
                default: break;
            }
            OnMouseDown(CreateAdvancedMouseEventArgs(e));
        }

        private void control_MouseMove(object sender, MouseEventArgs e)
        {
            // Step from the previous location: moving from (10,10) to (13,8) gives (3,-2); it must
            // be computed before Location is overwritten.
            LastMovedVector = new Size(e.Location.X - _location.X, e.Location.Y - _location.Y);
            Location = e.Location;

            OnMouseMove(CreateAdvancedMouseEventArgs(e));

            // Button is None only when nothing is held; any held button, alone or combined with
            // others, counts as dragging.
            if (e.Button == MouseButtons.None)
            {
                OnMouseMoveWithoutDragging(CreateAdvancedMouseEventArgs(e));
            }
            else
            {
                if (!_isDragging)
                {
                    // Set before the start event so its args already report IsDragging true, and
                    // so the start event fires once per drag.
                    _isDragging = true;
                    OnMouseStartDragging(CreateAdvancedMouseEventArgs(e));
                }

                OnMouseDragging(CreateAdvancedMouseEventArgs(e));
            }
        }

        private void control_MouseUp(object sender, MouseEventArgs e)
        {
            switch (e.Button)
            {
                case MouseButtons.Left:
                    OnMouseLeftButtonUp(CreateAdvancedMouseEventArgs(e));
                    break;
                case MouseButtons.Right:
                    OnMouseRightButtonUp(CreateAdvancedMouseEventArgs(e));
                    break;
                default: break;
            }
            OnMouseUp(CreateAdvancedMouseEventArgs(e));


            // The finished event comes last, after the button events, and the flag is cleared
            // first, so its args report IsDragging false.
            if (_isDragging)
            {
                _isDragging = false;
                OnMouseDraggingFinished(CreateAdvancedMouseEventArgs(e));
            }
        }
        
        
        private void Register(Control control)
        {
            // A null control is rejected here, before any handler is attached.
            if (control == null) throw new ArgumentNullException("control");

            this._control = control;

            _control.Click += control_Click;
            _control.MouseDown += control_MouseDown;
            _control.MouseMove += control_MouseMove;
            _control.MouseUp += control_MouseUp;
        }
        private void Unregister()
        {
            // Detaches exactly the four handlers Register attached, then drops the control
            // reference.
            _control.Click -= control_Click;
            _control.MouseDown -= control_MouseDown;
            _control.MouseMove -= control_MouseMove;
            _control.MouseUp -= control_MouseUp;

            this._control = null;
        }


        public event AdvancedMouseEventHandler MouseClick;
        protected virtual void OnMouseClick(AdvancedMouseEventArgs e)
        {
            // Each On method copies the delegate to a local before the null check, so an
            // unsubscription between check and call cannot leave a null to invoke; subclasses can
            // override these methods to intercept an event.
            AdvancedMouseEventHandler click = MouseClick;
            if (click != null) click(this, e);
        }

        public event AdvancedMouseEventHandler MouseDown;
        protected virtual void OnMouseDown(AdvancedMouseEventArgs e)
        {
            AdvancedMouseEventHandler down = MouseDown;
            if (down != null) down(this, e);
        }

        public event AdvancedMouseEventHandler MouseUp;
        protected virtual void OnMouseUp(AdvancedMouseEventArgs e)
        {
            AdvancedMouseEventHandler up = MouseUp;
            if (up != null) up(this, e);
        }

        public event AdvancedMouseEventHandler MouseLeftButtonClick;
        protected virtual void OnMouseLeftButtonClick(AdvancedMouseEventArgs e)
        {
            AdvancedMouseEventHandler leftButtonClick = MouseLeftButtonClick;
            if (leftButtonClick != null) leftButtonClick(this, e);
        }

        public event AdvancedMouseEventHandler MouseRightButtonClick;
        protected virtual void OnMouseRightButtonClick(AdvancedMouseEventArgs e)
        {
            AdvancedMouseEventHandler rightButtonClick = MouseRightButtonClick;
            if (rightButtonClick != null) rightButtonClick(this, e);
        }

        public event AdvancedMouseEventHandler MouseLeftButtonDown;
        protected virtual void OnMouseLeftButtonDown(AdvancedMouseEventArgs e)
        {
            AdvancedMouseEventHandler leftButtonDown = MouseLeftButtonDown;
            if (leftButtonDown != null) leftButtonDown(this, e);
        }

        public event AdvancedMouseEventHandler MouseLeftButtonUp;
        protected virtual void OnMouseLeftButtonUp(AdvancedMouseEventArgs e)
        {
            AdvancedMouseEventHandler leftButtonUp = MouseLeftButtonUp;
            if (leftButtonUp != null) leftButtonUp(this, e);
        }

        public event AdvancedMouseEventHandler MouseRightButtonDown;
        protected virtual void OnMouseRightButtonDown(AdvancedMouseEventArgs e)
        {
            AdvancedMouseEventHandler rightButtonDown = MouseRightButtonDown;
            if (rightButtonDown != null) rightButtonDown(this, e);
        }

        public event AdvancedMouseEventHandler MouseRightButtonUp;
        protected virtual void OnMouseRightButtonUp(AdvancedMouseEventArgs e)
        {
            AdvancedMouseEventHandler rightButtonUp = MouseRightButtonUp;
            if (rightButtonUp != null) rightButtonUp(this, e);
        }

        public event AdvancedMouseEventHandler MouseMove;
        protected virtual void OnMouseMove(AdvancedMouseEventArgs e)
        {
            AdvancedMouseEventHandler move = MouseMove;
            if (move != null) move(this, e);
        }

        public event AdvancedMouseEventHandler MouseMoveWithoutDragging;
        protected virtual void OnMouseMoveWithoutDragging(AdvancedMouseEventArgs e)
        {
            AdvancedMouseEventHandler moveWithoutDragging = MouseMoveWithoutDragging;
            if (moveWithoutDragging != null) moveWithoutDragging(this, e);
        }

        public event AdvancedMouseEventHandler MouseStartDragging;
        protected virtual void OnMouseStartDragging(AdvancedMouseEventArgs e)
        {
            AdvancedMouseEventHandler startDragging = MouseStartDragging;
            if (startDragging != null) startDragging(this, e);
        }

        public event AdvancedMouseEventHandler MouseDragging;
        protected virtual void OnMouseDragging(AdvancedMouseEventArgs e)
        {
            AdvancedMouseEventHandler dragging = MouseDragging;
            if (dragging != null) dragging(this, e);
        }

        public event AdvancedMouseEventHandler MouseDraggingFinished;
        protected virtual void OnMouseDraggingFinished(AdvancedMouseEventArgs e)
        {
            AdvancedMouseEventHandler draggingFinished = MouseDraggingFinished;
            if (draggingFinished != null) draggingFinished(this, e);
        }


        public void Dispose()
        {
            Unregister();
        }
    }
}
