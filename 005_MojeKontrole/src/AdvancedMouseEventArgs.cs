/*
 * Mouse event data extended with a drag snapshot taken when the args were built: whether a drag
 * was active, where it started and the last movement step. The drag offset and bounds are derived
 * from these.
 */
using System;
using System.Drawing;
using System.Linq;
using System.Windows.Forms;

namespace MojeKontrole
{
    public class AdvancedMouseEventArgs : MouseEventArgs
    {
        private bool _isDragging;
        private Point _draggingAnchor;
        private Size _lastMovedVector;


        public AdvancedMouseEventArgs(MouseButtons button, int clicks, int x, int y, int delta, bool isDragging, Point draggingAnchor, Size lastMovedVector) 
        : base(button, clicks, x, y, delta)
        {
            this._isDragging = isDragging;
            this._draggingAnchor = draggingAnchor;
            this._lastMovedVector = lastMovedVector;
        }

        
        public bool IsDragging { get { return _isDragging; } }
        public Point DraggingAnchor { get { return _draggingAnchor; } }
        public Size LastMovedVector { get { return _lastMovedVector; } }
        public Size DraggedSize
        {
            // Signed offset from anchor to pointer: anchor (10,20) and pointer (4,50) give
            // (-6,30).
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

                // Normalizes to a non-negative width and height; the same points give
                // Rectangle(4,20,6,30).
                return new Rectangle(Math.Min(x1, x2), Math.Min(y1, y2), Math.Abs(x2 - x1), Math.Abs(y2 - y1));
            }
        }
    }
}
