/*
 * Feeds a bare Control a press, two moves with the left button held and a release, and checks the
 * drag events and geometry AdvancedMouseEventsMonitor derives from them. It then checks that a
 * press without movement and a buttonless move are not taken as drags.
 */
using System.Collections.Generic;
using System.Drawing;
using System.Windows.Forms;
using Xunit;

namespace MojeKontrole.Tests
{
    public class AdvancedMouseEventsMonitorTests
    {
        /// <summary>
        /// A control whose mouse events the test raises, as the window system would.
        /// </summary>
        private class MouseControl : Control
        {
            public void Down(int x, int y) { OnMouseDown(new MouseEventArgs(MouseButtons.Left, 1, x, y, 0)); }
            /// <summary>
            /// The button argument says which button is held during the move; None makes it a plain
            /// move.
            /// </summary>
            public void MoveTo(MouseButtons button, int x, int y) { OnMouseMove(new MouseEventArgs(button, 0, x, y, 0)); }
            public void Up(int x, int y) { OnMouseUp(new MouseEventArgs(MouseButtons.Left, 1, x, y, 0)); }
        }

        [Fact]
        public void DragIsReportedFromPressThroughMovesToRelease()
        {
            var control = new MouseControl();
            using (var monitor = new AdvancedMouseEventsMonitor(control))
            {
                var events = new List<string>();
                AdvancedMouseEventArgs finished = null;
                monitor.MouseStartDragging += (s, e) => events.Add("start");
                monitor.MouseDragging += (s, e) => events.Add("drag " + e.DraggedSize.Width + "," + e.DraggedSize.Height + " by " + e.LastMovedVector.Width + "," + e.LastMovedVector.Height);
                monitor.MouseMoveWithoutDragging += (s, e) => events.Add("move");
                monitor.MouseDraggingFinished += (s, e) => { events.Add("finished"); finished = e; };

                control.Down(10, 20);
                // First move from the anchor (10,20): DraggedSize is 3,-2 from the anchor and
                // LastMovedVector is 3,-2 from the previous point. This move raises
                // MouseStartDragging before the first MouseDragging.
                control.MoveTo(MouseButtons.Left, 13, 18);
                // Second move: DraggedSize is 4-10, 25-20 = -6,5 from the anchor, and
                // LastMovedVector is 4-13, 25-18 = -9,7 from the previous point.
                control.MoveTo(MouseButtons.Left, 4, 25);
                Assert.True(monitor.IsDragging);
                // DraggedBounds is the anchor-to-cursor rectangle with the negative width turned
                // around: left 4, top 20, width 6, height 5.
                Assert.Equal(new Rectangle(4, 20, 6, 5), monitor.DraggedBounds);
                control.Up(4, 25);

                Assert.Equal(new[] { "start", "drag 3,-2 by 3,-2", "drag -6,5 by -9,7", "finished" }, events);
                Assert.False(monitor.IsDragging);
                Assert.False(finished.IsDragging);
                // The finished event reports the drag as over but still carries the press point.
                Assert.Equal(new Point(10, 20), finished.DraggingAnchor);

                // A press and release with no move between is no drag; a move with no button held is a plain move.
                events.Clear();
                control.Down(5, 5);
                control.Up(5, 5);
                control.MoveTo(MouseButtons.None, 6, 6);
                // Only the buttonless move produces an event.
                Assert.Equal(new[] { "move" }, events);
            }
        }
    }
}
