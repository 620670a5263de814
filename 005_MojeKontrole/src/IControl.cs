/*
 * Redeclares, with Control's own signatures, the properties, events and methods of
 * System.Windows.Forms.Control that the prompt helpers need, so they can hold a PromptTextBox or a
 * PromptComboBox through one type. Any class deriving from Control already has public members with
 * these exact signatures. ITextControl extends this surface with the edit-box members, and the
 * helpers reach the control through it, subscribing to a handful of its events.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;

namespace MojeKontrole.Internal
{
    /// <summary>
    /// The Control surface that the prompt controls implement explicitly, so the helpers can work
    /// with a PromptTextBox or a PromptComboBox alike.
    /// </summary>
    internal interface IControl
    {
        /// <summary>
        /// Screen-reader metadata; AccessibilityObject can only be read.
        /// </summary>
        AccessibleObject AccessibilityObject { get; }
        string AccessibleDefaultActionDescription { get; set; }
        string AccessibleDescription { get; set; }
        string AccessibleName { get; set; }
        AccessibleRole AccessibleRole { get; set; }
        /// <summary>
        /// Bottom and Right are read-only because each is derived from the position plus the size.
        /// </summary>
        int Bottom { get; }
        /// <summary>
        /// Only the setter is part of the surface, so code holding this type can move and size the
        /// control in one step but must read the edges through Left, Top, Right and Bottom.
        /// </summary>
        Rectangle Bounds { set; }
        bool CanFocus { get; }
        bool CanSelect { get; }
        /// <summary>
        /// Setting Capture routes all mouse input to the control until it is released.
        /// </summary>
        bool Capture { get; set; }
        bool CausesValidation { get; set; }
        Rectangle ClientRectangle { get; }
        Size ClientSize { get; set; }
        /// <summary>
        /// CompanyName, ProductName and ProductVersion come from the assembly that holds the
        /// control's type.
        /// </summary>
        string CompanyName { get; }
        bool ContainsFocus { get; }
        Control.ControlCollection Controls { get; }
        bool Created { get; }
        bool Disposing { get; }
        bool Enabled { get; set; }
        bool HasChildren { get; }
        int Height { get; set; }
        ImeMode ImeMode { get; set; }
        bool IsAccessible { get; set; }
        bool IsDisposed { get; }
        bool IsHandleCreated { get; }
        bool IsMirrored { get; }
        int Left { get; set; }
        Point Location { get; set; }
        Padding Margin { get; set; }
        string Name { get; set; }
        Padding Padding { get; set; }
        /// <summary>
        /// Parent supplies the inherited font: PromptTextHelper falls back to Parent.Font when no
        /// value font is set, and reapplies the look on ParentChanged.
        /// </summary>
        Control Parent { get; set; }
        Size PreferredSize { get; }
        string ProductName { get; }
        string ProductVersion { get; }
        bool RecreatingHandle { get; }
        Region Region { get; set; }
        int Right { get; }
        Size Size { get; set; }
        int TabIndex { get; set; }
        bool TabStop { get; set; }
        object Tag { get; set; }
        int Top { get; set; }
        Control TopLevelControl { get; }
        bool UseWaitCursor { get; set; }
        bool Visible { get; set; }
        int Width { get; set; }
        /// <summary>
        /// The events keep Control's delegate types, so a handler written for the concrete control
        /// can be attached here unchanged.
        /// </summary>
        event EventHandler AutoSizeChanged;
        event EventHandler BackColorChanged;
        event EventHandler BackgroundImageChanged;
        event EventHandler BackgroundImageLayoutChanged;
        event EventHandler BindingContextChanged;
        event EventHandler CausesValidationChanged;
        event UICuesEventHandler ChangeUICues;
        event EventHandler Click;
        event EventHandler ClientSizeChanged;
        event EventHandler ContextMenuChanged;
        event EventHandler ContextMenuStripChanged;
        event ControlEventHandler ControlAdded;
        event ControlEventHandler ControlRemoved;
        event EventHandler CursorChanged;
        event EventHandler DockChanged;
        event EventHandler DoubleClick;
        event DragEventHandler DragDrop;
        event DragEventHandler DragEnter;
        event EventHandler DragLeave;
        event DragEventHandler DragOver;
        event EventHandler EnabledChanged;
        event EventHandler Enter;
        event EventHandler FontChanged;
        event EventHandler ForeColorChanged;
        event GiveFeedbackEventHandler GiveFeedback;
        /// <summary>
        /// GotFocus and LostFocus drive the prompt: the helper hides it when the control gains
        /// focus, and shows it again on losing focus when the value is empty. GotFocus also
        /// triggers select-all.
        /// </summary>
        event EventHandler GotFocus;
        event EventHandler HandleCreated;
        event EventHandler HandleDestroyed;
        event HelpEventHandler HelpRequested;
        event EventHandler ImeModeChanged;
        event InvalidateEventHandler Invalidated;
        event KeyEventHandler KeyDown;
        event KeyPressEventHandler KeyPress;
        event KeyEventHandler KeyUp;
        event LayoutEventHandler Layout;
        event EventHandler Leave;
        event EventHandler LocationChanged;
        event EventHandler LostFocus;
        event EventHandler MarginChanged;
        event EventHandler MouseCaptureChanged;
        event MouseEventHandler MouseClick;
        event MouseEventHandler MouseDoubleClick;
        event MouseEventHandler MouseDown;
        event EventHandler MouseEnter;
        event EventHandler MouseHover;
        event EventHandler MouseLeave;
        event MouseEventHandler MouseMove;
        /// <summary>
        /// MouseUp lets the select-all helper redo the selection after the click that gave the
        /// focus has moved the caret.
        /// </summary>
        event MouseEventHandler MouseUp;
        event MouseEventHandler MouseWheel;
        event EventHandler Move;
        event EventHandler PaddingChanged;
        event PaintEventHandler Paint;
        event EventHandler ParentChanged;
        event QueryAccessibilityHelpEventHandler QueryAccessibilityHelp;
        event QueryContinueDragEventHandler QueryContinueDrag;
        event EventHandler RegionChanged;
        event EventHandler Resize;
        event EventHandler RightToLeftChanged;
        event EventHandler SizeChanged;
        event EventHandler StyleChanged;
        event EventHandler SystemColorsChanged;
        event EventHandler TabIndexChanged;
        event EventHandler TabStopChanged;
        /// <summary>
        /// TextChanged fires for every text change, including the prompt text the helper writes
        /// itself, which is why PromptTextHelper filters out its own changes.
        /// </summary>
        event EventHandler TextChanged;
        event EventHandler Validated;
        /// <summary>
        /// Validating takes a CancelEventHandler; setting Cancel keeps the focus in the control.
        /// </summary>
        event CancelEventHandler Validating;
        event EventHandler VisibleChanged;
        /// <summary>
        /// BeginInvoke and Invoke run a delegate on the thread that owns the control's handle;
        /// BeginInvoke returns at once, while Invoke waits for the result.
        /// </summary>
        IAsyncResult BeginInvoke(Delegate method);
        void BringToFront();
        bool Contains(Control ctl);
        void CreateControl();
        Graphics CreateGraphics();
        DragDropEffects DoDragDrop(object data, DragDropEffects allowedEffects);
        void DrawToBitmap(Bitmap bitmap, Rectangle targetBounds);
        Form FindForm();
        bool Focus();
        Control GetChildAtPoint(Point pt);
        Control GetChildAtPoint(Point pt, GetChildAtPointSkip skipValue);
        IContainerControl GetContainerControl();
        Control GetNextControl(Control ctl, bool forward);
        void Hide();
        /// <summary>
        /// The Invalidate overloads mark all or part of the control for repainting; the bool forms
        /// also cover child controls.
        /// </summary>
        void Invalidate();
        void Invalidate(bool invalidateChildren);
        void Invalidate(Rectangle rc);
        void Invalidate(Region region);
        void Invalidate(Rectangle rc, bool invalidateChildren);
        void Invalidate(Region region, bool invalidateChildren);
        object Invoke(Delegate method);
        void PerformLayout();
        void PerformLayout(Control affectedControl, string affectedProperty);
        Point PointToClient(Point p);
        Point PointToScreen(Point p);
        Rectangle RectangleToClient(Rectangle r);
        Rectangle RectangleToScreen(Rectangle r);
        void ResetBindings();
        void ResetImeMode();
        void ResumeLayout();
        /// <summary>
        /// SuspendLayout and ResumeLayout nest in pairs; ResumeLayout(false) ends the suspension
        /// without running the pending layout.
        /// </summary>
        void ResumeLayout(bool performLayout);
        /// <summary>
        /// The Scale overloads resize the control by one ratio or by separate horizontal and
        /// vertical factors.
        /// </summary>
        void Scale(float ratio);
        void Scale(SizeF factor);
        void Scale(float dx, float dy);
        /// <summary>
        /// The parameterless Select only activates the control; ITextControl adds Select(start,
        /// length) for a text range.
        /// </summary>
        void Select();
        /// <summary>
        /// SelectNextControl walks the tab order from ctl, optionally wrapping, and returns whether
        /// it found a control to select.
        /// </summary>
        bool SelectNextControl(Control ctl, bool forward, bool tabStopOnly, bool nested, bool wrap);
        void SendToBack();
        void SetBounds(int x, int y, int width, int height);
        /// <summary>
        /// BoundsSpecified limits which of the four values are applied; the others keep their
        /// current values.
        /// </summary>
        void SetBounds(int x, int y, int width, int height, BoundsSpecified specified);
        void Show();
        void SuspendLayout();
        /// <summary>
        /// Update paints any invalidated area at once instead of waiting for the next paint
        /// message.
        /// </summary>
        void Update();
    }
}
