/*
 * Extends the Windows Forms combo box with prompt text, select-all on focus and validation by
 * creating three helper objects in the constructor, each given this control. The public properties
 * keep no state of their own and read or write straight through to a helper. Helper events come
 * back the other way: ValueTextChanged, InvalidInput and ValidInput are caught by private handlers
 * and raised again from this control, with the control as sender. The ITextControl and IControl
 * members are explicit implementations that pass each call, property access or event subscription
 * to the inherited ComboBox member.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;
using System.Drawing;
using MojeKontrole.Internal;

namespace MojeKontrole
{
    /// <summary>
    /// Represents a Windows combo box control that allows the user to display promt text when initialized. The prompt text
    /// is replaced by a given value text when the user selects an item or inputs a text.
    /// </summary>
    [System.ComponentModel.DefaultEvent("ValueTextChanged")]
	public class PromptComboBox : System.Windows.Forms.ComboBox, ITextControl, IControl, IPromptText, IAutoSelectAll, IValidation
	{
        /// <summary>
        /// Holds the prompt and value text state behind PromptText, ValueText, the colors and
        /// fonts, and IsPromptDisplaying. It is assigned only in the constructor, so every
        /// delegating property below can use it without a null check.
        /// </summary>
        private PromptTextHelper _promptTextHelper;
        /// <summary>
        /// Backs AutoSelectAllWhenFocused through its Enabled flag; this class does nothing else
        /// with it.
        /// </summary>
        private AutoSelectHelper _autoSelectHelper;
        /// <summary>
        /// Backs Validator, ValidateWhenTyping and Validate(); its two events are the only source
        /// of this control's InvalidInput and ValidInput events.
        /// </summary>
        private ValidationHelper _validationHelper;

        /// <summary>
        /// Initializes a new instance of the <see cref="PromptComboBox"/> class.
        /// </summary>
        public PromptComboBox()
		{
            // Created first because every text and appearance property reads and writes through
            // this field; passing this gives the helper the control it works on.
            _promptTextHelper = new PromptTextHelper(this); 
            // This subscription lasts for the control's whole life; no code removes it, so the
            // helper's value-change notifications always reach OnValueTextChanged.
            _promptTextHelper.ValueTextChanged += new EventHandler(_helper_ValueTextChanged);
            _autoSelectHelper = new AutoSelectHelper(this);
            // The validation helper's InvalidInput and ValidInput events are re-raised from this
            // control by the two forwarding handlers further down.
            _validationHelper = new ValidationHelper(this);
            _validationHelper.InvalidInput += new EventHandler(_validationHelper_InvalidInput);
            _validationHelper.ValidInput += new EventHandler(_validationHelper_ValidInput);
        }

        #region Appearence

        /// <summary>
        /// Gets or sets the foreground color of the control when display the value of the control.
        /// </summary>
        [DefaultValue(typeof(Color), "GrayText")]
        public Color ValueForeColor
        {
            // There is no backing field here: the color exists only in the prompt helper. The
            // DefaultValue attribute tells the designer when to skip serializing; it does not set
            // the starting value, which comes from the helper.
            get { return _promptTextHelper.ValueForeColor; }
            set { _promptTextHelper.ValueForeColor = value; }
        }

        /// <summary>
        /// Gets or sets the typeace of the control when displaying the value of the control.
        /// </summary>
        public Font ValueFont
        {
            // Stored only in the prompt helper. Unlike the two color properties, it has no
            // DefaultValue attribute.
            get { return _promptTextHelper.ValueFont; }
            set { _promptTextHelper.ValueFont = value; }
        }
        #endregion

        #region Text Properties
        /// <summary>
        /// Occurs when <see cref="ValueText"/> is changed.
        /// </summary>
        public event EventHandler ValueTextChanged;
        /// <summary>
        /// Occurs when <see cref="PromptText"/> is changed.
        /// </summary>
        public event EventHandler PromptTextChanged;

        /// <summary>
        /// Gets or sets the text displayed when the control has not input a text.
        /// </summary>
        [Localizable(true), DefaultValue("Enter text here")]
        public string PromptText
        {
            get { return _promptTextHelper.PromptText; }
            set {
                // The helper is updated before the event is raised, so a PromptTextChanged handler
                // that reads PromptText sees the new value. The event fires on every assignment,
                // with no check against the old value, so assigning the same string twice raises
                // it twice.
                _promptTextHelper.PromptText = value;
                OnPromptTextChanged(EventArgs.Empty);
            }
        }

        /// <summary>
        /// Gets or sets the text associated with the control.
        /// </summary>
        public string ValueText
        {
            // Unlike PromptText, this setter raises nothing itself. Subscribers to
            // ValueTextChanged hear of a change only when the helper raises its own
            // ValueTextChanged, which the constructor routes through _helper_ValueTextChanged.
            get { return _promptTextHelper.ValueText; }
            set { _promptTextHelper.ValueText = value; }
        }
        #endregion

        #region More Appearance Properties

        /// <summary>
        /// Gets or sets the foreground color of the control when display the prompt text or not having the input focus.
        /// </summary>
        [DefaultValue(typeof(Color), "GrayText")]
        public Color PromptForeColor
        {
            // Stored in the helper; the GrayText DefaultValue only lets the designer skip
            // serializing that color.
            get { return _promptTextHelper.PromptForeColor; }
            set { _promptTextHelper.PromptForeColor = value; }
        }

      
        /// <summary>
        /// Gets or sets a value indicating whether the prompt text should be displayed in italic.
        /// </summary>
        [Localizable(true), DefaultValue(true)]
        public bool ShowPromptInItalic
        {
            // Localizable(true) lets the designer store this value per culture in the form's
            // resources when the form is localized; the value itself lives in the helper.
            get { return _promptTextHelper.ShowPromptInItalic; }
            set { _promptTextHelper.ShowPromptInItalic = value; }
        }

        /// <summary>
        /// [Read-only] Gets a value indicating if the prompt text is displaying in the control.
        /// </summary>
        public bool IsPromptDisplaying
        {
            // There is no setter, so callers can only observe this state; it is read live from the
            // helper on every access.
            get { return _promptTextHelper.IsPromptDisplaying; }
        }

        #endregion

      
        private void _helper_ValueTextChanged(object sender, EventArgs e)
        {
            // Passes the helper's own EventArgs through unchanged but replaces the sender, so
            // ValueTextChanged subscribers get this control as sender, not the helper.
            OnValueTextChanged(e);
        }

        /// <summary>
        /// Raises inherited event <see cref="ComboBox.ParentFontChanged"/> and also sets appearance of the control based on
        /// <see cref="PromptForeColor"/> and <see cref="PromptText"/> properties.
        /// </summary>
        /// <param name="e">An <see cref="EventArgs"/> object that contains the event data.</param>
        protected override void OnParentFontChanged(EventArgs e)
        {
            // The base call runs first, so the inherited ParentFontChanged event is raised and the
            // base font handling is done before the prompt helper checks the parent's appearance.
            base.OnParentFontChanged(e);
            _promptTextHelper.CheckParentAppearance();
        }

        /// <summary>
        /// Raise the <see cref="PromptTextChanged"/> event.
        /// </summary>
        /// <param name="e">An EventArgs object that contains the event data.</param>
        protected virtual void OnPromptTextChanged(EventArgs e)
        {
            // With no subscribers the event field is null and nothing happens. An override can
            // react before or instead of raising, but subscribers are notified only if it calls
            // this base method.
            if (PromptTextChanged != null)
                PromptTextChanged(this, e);
        }

        /// <summary>
        /// Raises the <see cref="ValueTextChanged"/> event.
        /// </summary>
        /// <param name="e">An EventArgs object that contains the event data.</param>
        protected virtual void OnValueTextChanged(EventArgs e)
        {
            // In this class only _helper_ValueTextChanged calls this method, so overriding it is
            // how a subclass observes value changes that the helper reports.
            if (ValueTextChanged != null)
                ValueTextChanged(this, e); ;
        }

        /// <summary>
        /// Gets or sets a value indicating whether content in the control's edit box is automatically selected when the control 
        /// receives focus.
        /// </summary>
        [DefaultValue(true)]
        public bool AutoSelectAllWhenFocused {
            // The flag lives in the auto-select helper; DefaultValue(true) affects only designer
            // serialization, so the starting value comes from the helper.
            get { return _autoSelectHelper.Enabled; }
            set { _autoSelectHelper.Enabled = value; }
        }

        /// <summary>
        /// Gets or sets a <see cref="Validator"/> component that is used to validate data entered on the
        /// control.
        /// </summary>
        [DefaultValue(null)]
        public Validator Validator {
            // Kept only in the validation helper, which both Validate() and typing-time validation
            // go through; DefaultValue(null) marks null as the designer's default.
            get { return _validationHelper.Validator; }
            set { _validationHelper.Validator = value; }
        }

        /// <summary>
        /// Gets or sets a value indicating whether the control should be validated as the user types text.
        /// </summary>
        [DefaultValue(false)]
        public bool ValidateWhenTyping {
            // This is only a flag handed to the helper. This class hooks no key or text events of
            // its own to validate while typing.
            get { return _validationHelper.ValidateWhenTyping; }
            set { _validationHelper.ValidateWhenTyping = value; }
        }

        /// <summary>
        /// Validates the control's value.
        /// </summary>
        /// <returns><c>true</c> if value is valid; <c>false</c> otherwise.</returns>
        public new bool Validate()
        {
            // Returns whatever the helper's PerformValidate reports. If the helper raises
            // InvalidInput or ValidInput while validating, the forwarding handlers below raise
            // them again from this control.
            return _validationHelper.PerformValidate();
        }

        private void _validationHelper_InvalidInput(object sender, EventArgs e)
        {
            // Drops the helper's EventArgs and sends EventArgs.Empty with this control as sender.
            // If the helper ever passes a derived EventArgs, its extra data does not reach this
            // control's subscribers.
            OnInvalidInput(EventArgs.Empty);
        }

        private void _validationHelper_ValidInput(object sender, EventArgs e)
        {
            // Same as the invalid case: the sender becomes this control and the arguments are
            // always EventArgs.Empty.
            OnValidInput(EventArgs.Empty);
        }

        /// <summary>
        /// Occurs when the validating component receives invalid input.
        /// </summary>
        public event EventHandler InvalidInput;
        /// <summary>
        /// Occurs when the validating component receives valid input.
        /// </summary>
        public event EventHandler ValidInput;

        /// <summary>
        /// Raises the <see cref="InvalidInput"/> event.
        /// </summary>
        /// <param name="e">An EventArgs object that contains the event data.</param>
        protected virtual void OnInvalidInput(EventArgs e)
        {
            // No subscribers means a null field and no action. An override can react to invalid
            // input, and the event is raised only if the override calls this base method.
            if (InvalidInput != null)
                InvalidInput(this, e);
        }
        /// <summary>
        /// Raises the <see cref="ValidInput"/> event.
        /// </summary>
        /// <param name="e">An EventArgs object that contains the event data.</param>
        protected virtual void OnValidInput(EventArgs e)
        {
            // Same pattern as OnInvalidInput: a null check, then raise with this control as
            // sender.
            if (ValidInput != null)
                ValidInput(this, e);
        }


        #region ITextControl Members

        /// <summary>
        /// Reachable only through an ITextControl reference. Forwards to ComboBox.Select(int, int),
        /// which selects length characters of the edit text starting at index start; for example,
        /// Select(0, 3) on the text Hello selects Hel.
        /// </summary>
        void ITextControl.Select(int start, int length)
        {
            base.Select(start, length);
        }

        void ITextControl.SelectAll()
        {
            // Selects the whole edit text through the inherited ComboBox method, with no change to
            // the prompt helper.
            base.SelectAll();
        }
        #endregion
        #region IControl Members


        /// <summary>
        /// Every IControl member below is an explicit implementation that forwards to the inherited
        /// member of the same name through base. A base call is non-virtual, so where that member
        /// is virtual, a subclass override is bypassed when the member is reached through IControl,
        /// while a direct call on the control uses the override.
        /// </summary>
        AccessibleObject IControl.AccessibilityObject
        {
            get { return base.AccessibilityObject; }
        }

        /// <summary>
        /// Getter and setter both go to the base property, so a value set through IControl is the
        /// same value the control reports directly; no separate copy is kept.
        /// </summary>
        string IControl.AccessibleDefaultActionDescription
        {
            get { return base.AccessibleDefaultActionDescription;  }
            set { base.AccessibleDefaultActionDescription = value; }
        }

        string IControl.AccessibleDescription
        {
            get { return base.AccessibleDescription; }
            set { base.AccessibleDescription = value; }
        }

        string IControl.AccessibleName
        {
            get { return base.AccessibleName; }
            set { base.AccessibleName = value; }
        }

        AccessibleRole IControl.AccessibleRole
        {
            get { return base.AccessibleRole; }
            set { base.AccessibleRole = value; }
        }
        /// <summary>
        /// Read-only in the base class too: Bottom is Top plus Height, so Top 10 and Height 21 give
        /// 31. Change Top or Height to move it.
        /// </summary>
        int IControl.Bottom
        {
            get { return base.Bottom; }
        }

        /// <summary>
        /// The interface exposes only the Bounds setter, which takes the rectangle that
        /// would otherwise be assigned to Bounds.
        /// </summary>
        Rectangle IControl.Bounds { set
        {
            // Setting Bounds changes location and size in one assignment. With no getter here,
            // read Location and Size through IControl instead.
            base.Bounds = value;
        } }

        bool IControl.CanFocus
        {
            // CanFocus and CanSelect are read-only and come from the base control's own state;
            // this class stores nothing that affects them.
            get { return base.CanFocus; }
        }

        bool IControl.CanSelect
        {
            get { return base.CanSelect; }
        }

        bool IControl.Capture
        {
            // Reads and sets mouse capture on the base control; the getter and setter share the
            // same base state.
            get { return base.Capture; }
            set { base.Capture = value; }
        }
        bool IControl.CausesValidation
        {
            // When this is true, moving focus into a control raises Validating on the control
            // losing focus. It is separate from the validation helper and from ValidateWhenTyping.
            get { return base.CausesValidation; }
            set { base.CausesValidation = value; }
        }


        Rectangle IControl.ClientRectangle
        {
            // The client rectangle always starts at (0, 0) and has the client size; for example, a
            // ClientSize of 120 by 21 gives a rectangle at (0, 0), 120 wide and 21 high.
            get { return base.ClientRectangle; }
        }

        Size IControl.ClientSize
        {
            get { return base.ClientSize; }
            // Setting the client size resizes the whole control so that its inner area matches the
            // given size.
            set { base.ClientSize = value; }
        }


        string IControl.CompanyName
        {
            // Read-only, like ProductName and ProductVersion further down; all three come from the
            // base class and have no setter there either.
            get { return base.CompanyName; }
        }

        bool IControl.ContainsFocus
        {
            get { return base.ContainsFocus; }
        }

        Control.ControlCollection IControl.Controls
        {
            // Returns the base collection object itself, so adding or removing children through
            // IControl changes the control's real child list.
            get { return base.Controls; }
        }

        bool IControl.Created
        {
            // Created, Disposing, IsDisposed, IsHandleCreated and RecreatingHandle let IControl
            // callers check the control's life cycle before using its handle.
            get { return base.Created; }
        }

        bool IControl.Disposing
        {
            get { return base.Disposing; }
        }

        bool IControl.Enabled
        {
            get { return base.Enabled; }
            // Setting Enabled through IControl has the same effect as setting it on the control
            // directly, including raising EnabledChanged.
            set { base.Enabled = value; }
        }

        bool IControl.HasChildren
        {
            get { return base.HasChildren; }
        }

        int IControl.Height
        {
            get { return base.Height; }
            set { base.Height = value; }
        }
        ImeMode IControl.ImeMode
        {
            get { return base.ImeMode; }
            // The input method mode is kept by the base control; this class adds nothing to it.
            set { base.ImeMode = value; }
        }

        bool IControl.IsAccessible
        {
            get { return base.IsAccessible; }
            // Forwards to the base accessibility flag; the Accessible properties above belong to
            // the same group.
            set { base.IsAccessible = value; }
        }

        bool IControl.IsDisposed
        {
            get { return base.IsDisposed; }
        }

        bool IControl.IsHandleCreated
        {
            get { return base.IsHandleCreated; }
        }

        bool IControl.IsMirrored
        {
            // Read-only: reports whether the control's window is mirrored for right-to-left
            // layout.
            get { return base.IsMirrored; }
        }
        int IControl.Left
        {
            get { return base.Left; }
            // Changes only the horizontal coordinate; setting Left to 5 on a control at (10, 20)
            // moves it to (5, 20).
            set { base.Left = value; }
        }

        Point IControl.Location
        {
            get { return base.Location; }
            // Sets both coordinates in one assignment, unlike Left and Top.
            set { base.Location = value; }
        }

        Padding IControl.Margin
        {
            // Margin is the space outside the control that layout containers respect; Padding,
            // below, is the space inside it.
            get { return base.Margin; }
            set { base.Margin = value; }
        }

        string IControl.Name
        {
            get { return base.Name; }
            set { base.Name = value; }
        }
        Padding IControl.Padding
        {
            get { return base.Padding; }
            set { base.Padding = value; }
        }

        Control IControl.Parent
        {
            // Setting Parent through IControl moves the control into the new parent's Controls
            // collection, just as setting it directly does.
            get { return base.Parent; }
            set { base.Parent = value; }
        }

        Size IControl.PreferredSize
        {
            // Read-only size that the base control would like to have; layout code can read it
            // without changing anything.
            get { return base.PreferredSize; }
        }

        string IControl.ProductName
        {
            get { return base.ProductName; }
        }

        string IControl.ProductVersion
        {
            get { return base.ProductVersion; }
        }

        bool IControl.RecreatingHandle
        {
            // True only while the base control is destroying and recreating its window handle.
            get { return base.RecreatingHandle; }
        }
        System.Drawing.Region IControl.Region
        {
            // Region sets the shape of the control's window; getter and setter both go to the base
            // property.
            get { return base.Region; }
            set { base.Region = value; }
        }

        int IControl.Right
        {
            // Read-only: Right is Left plus Width, so Left 5 and Width 120 give 125. Change Left
            // or Width to move it.
            get { return base.Right; }
        }

        Size IControl.Size
        {
            get { return base.Size; }
            // Width and height set together; Width and Height further down each change one side.
            set { base.Size = value; }
        }

        int IControl.TabIndex
        {
            get { return base.TabIndex; }
            // TabIndex and TabStop together decide where the control falls in keyboard focus
            // order.
            set { base.TabIndex = value; }
        }

        bool IControl.TabStop
        {
            get { return base.TabStop; }
            set { base.TabStop = value; }
        }
        object IControl.Tag
        {
            // Tag is a free slot for any caller object; this class never reads it.
            get { return base.Tag; }
            set { base.Tag = value; }
        }
        int IControl.Top
        {
            // Changes only the vertical coordinate; setting Top to 40 on a control at (5, 20)
            // moves it to (5, 40).
            get { return base.Top; }
            set { base.Top = value; }
        }

        Control IControl.TopLevelControl
        {
            // Read-only: walks up the parent chain to the top-level container.
            get { return base.TopLevelControl; }
        }

        bool IControl.UseWaitCursor
        {
            get { return base.UseWaitCursor; }
            // Sets the wait cursor for the base control.
            set { base.UseWaitCursor = value; }
        }

        bool IControl.Visible
        {
            get { return base.Visible; }
            // Visible is also changed by Show() and Hide() further down, which go to the same base
            // state.
            set { base.Visible = value; }
        }

        int IControl.Width
        {
            get { return base.Width; }
            // Setting Width keeps Left, so Right moves with it: Left 5 with Width set to 150 gives
            // Right 155.
            set { base.Width = value; }
        }

        /// <summary>
        /// Each event accessor pair below forwards add and remove to the inherited event, so a
        /// handler attached through IControl is stored in the base event's list. It can later be
        /// removed either through IControl or directly on the control with the same delegate.
        /// </summary>
        event EventHandler IControl.AutoSizeChanged
        {
            add { base.AutoSizeChanged += value; }
            remove { base.AutoSizeChanged -= value; }
        }

        event EventHandler IControl.BackColorChanged
        {
            add { base.BackColorChanged += value; }
            remove { base.BackColorChanged -= value; }
        }

        event EventHandler IControl.BackgroundImageChanged
        {
            add { base.BackgroundImageChanged += value; }
            remove { base.BackgroundImageChanged -= value; }
        }

        event EventHandler IControl.BackgroundImageLayoutChanged
        {
            add { base.BackgroundImageLayoutChanged += value; }
            remove { base.BackgroundImageLayoutChanged -= value; }
        }

        event EventHandler IControl.BindingContextChanged
        {
            add { base.BindingContextChanged += value; }
            remove { base.BindingContextChanged -= value; }
        }

        event EventHandler IControl.CausesValidationChanged
        {
            add { base.CausesValidationChanged += value; }
            remove { base.CausesValidationChanged -= value; }
        }

        event UICuesEventHandler IControl.ChangeUICues
        {
            add { base.ChangeUICues += value; }
            remove { base.ChangeUICues -= value; }
        }

        /// <summary>
        /// Click and DoubleClick subscribers added here are notified exactly like those added on
        /// the control directly.
        /// </summary>
        event EventHandler IControl.Click
        {
            add { base.Click += value; }
            remove { base.Click -= value; }
        }

        event EventHandler IControl.ClientSizeChanged
        {
            add { base.ClientSizeChanged += value; }
            remove { base.ClientSizeChanged -= value; }
        }

        event EventHandler IControl.ContextMenuChanged
        {
            add { base.ContextMenuChanged += value; }
            remove { base.ContextMenuChanged -= value; }
        }
        event EventHandler IControl.ContextMenuStripChanged
        {
            add { base.ContextMenuStripChanged += value; }
            remove { base.ContextMenuStripChanged -= value; }
        }
        event ControlEventHandler IControl.ControlAdded
        {
            add { base.ControlAdded += value; }
            remove { base.ControlAdded -= value; }
        }

        event ControlEventHandler IControl.ControlRemoved
        {
            add { base.ControlRemoved += value; }
            remove { base.ControlRemoved -= value; }
        }

        event EventHandler IControl.CursorChanged
        {
            add { base.CursorChanged += value; }
            remove { base.CursorChanged -= value; }
        }

        event EventHandler IControl.DockChanged
        {
            add { base.DockChanged += value; }
            remove { base.DockChanged -= value; }
        }

        event EventHandler IControl.DoubleClick
        {
            add { base.DoubleClick += value; }
            remove { base.DoubleClick -= value; }
        }

        /// <summary>
        /// The drag events go to the base control, which raises them only when AllowDrop is enabled
        /// on it.
        /// </summary>
        event DragEventHandler IControl.DragDrop
        {
            add { base.DragDrop += value; }
            remove { base.DragDrop -= value; }
        }

        event DragEventHandler IControl.DragEnter
        {
            add { base.DragEnter += value; }
            remove { base.DragEnter -= value; }
        }

        event EventHandler IControl.DragLeave
        {
            add { base.DragLeave += value; }
            remove { base.DragLeave -= value; }
        }

        event DragEventHandler IControl.DragOver
        {
            add { base.DragOver += value; }
            remove { base.DragOver -= value; }
        }

        event EventHandler IControl.EnabledChanged
        {
            add { base.EnabledChanged += value; }
            remove { base.EnabledChanged -= value; }
        }

        /// <summary>
        /// Enter and Leave come from container focus handling, in addition to the GotFocus and
        /// LostFocus events below.
        /// </summary>
        event EventHandler IControl.Enter
        {
            add { base.Enter += value; }
            remove { base.Enter -= value; }
        }

        event EventHandler IControl.FontChanged
        {
            add { base.FontChanged += value; }
            remove { base.FontChanged -= value; }
        }

        event EventHandler IControl.ForeColorChanged
        {
            add { base.ForeColorChanged += value; }
            remove { base.ForeColorChanged -= value; }
        }

        event GiveFeedbackEventHandler IControl.GiveFeedback
        {
            add { base.GiveFeedback += value; }
            remove { base.GiveFeedback -= value; }
        }

        /// <summary>
        /// GotFocus and LostFocus are raised by the base control as keyboard focus arrives and
        /// leaves.
        /// </summary>
        event EventHandler IControl.GotFocus
        {
            add { base.GotFocus += value; }
            remove { base.GotFocus -= value; }
        }

        event EventHandler IControl.HandleCreated
        {
            add { base.HandleCreated += value; }
            remove { base.HandleCreated -= value; }
        }

        event EventHandler IControl.HandleDestroyed
        {
            add { base.HandleDestroyed += value; }
            remove { base.HandleDestroyed -= value; }
        }

        event HelpEventHandler IControl.HelpRequested
        {
            add { base.HelpRequested += value; }
            remove { base.HelpRequested -= value; }
        }
        event EventHandler IControl.ImeModeChanged
        {
            add { base.ImeModeChanged += value; }
            remove { base.ImeModeChanged -= value; }
        }

        event InvalidateEventHandler IControl.Invalidated
        {
            add { base.Invalidated += value; }
            remove { base.Invalidated -= value; }
        }

        /// <summary>
        /// For a typed character the base control raises KeyDown, then KeyPress, then KeyUp;
        /// KeyPress is raised only for keys that produce a character.
        /// </summary>
        event KeyEventHandler IControl.KeyDown
        {
            add { base.KeyDown += value; }
            remove { base.KeyDown -= value; }
        }

        event KeyPressEventHandler IControl.KeyPress
        {
            add { base.KeyPress += value; }
            remove { base.KeyPress -= value; }
        }

        event KeyEventHandler IControl.KeyUp
        {
            add { base.KeyUp += value; }
            remove { base.KeyUp -= value; }
        }

        event LayoutEventHandler IControl.Layout
        {
            add { base.Layout += value; }
            remove { base.Layout -= value; }
        }

        event EventHandler IControl.Leave
        {
            add { base.Leave += value; }
            remove { base.Leave -= value; }
        }
        event EventHandler IControl.LocationChanged
        {
            add { base.LocationChanged += value; }
            remove { base.LocationChanged -= value; }
        }

        event EventHandler IControl.LostFocus
        {
            add { base.LostFocus += value; }
            remove { base.LostFocus -= value; }
        }

        event EventHandler IControl.MarginChanged
        {
            add { base.MarginChanged += value; }
            remove { base.MarginChanged -= value; }
        }

        event EventHandler IControl.MouseCaptureChanged
        {
            add { base.MouseCaptureChanged += value; }
            remove { base.MouseCaptureChanged -= value; }
        }

        /// <summary>
        /// Mouse events are forwarded unchanged, so handlers receive the base control's
        /// MouseEventArgs with coordinates relative to this control.
        /// </summary>
        event MouseEventHandler IControl.MouseClick
        {
            add { base.MouseClick += value; }
            remove { base.MouseClick -= value; }
        }

        event MouseEventHandler IControl.MouseDoubleClick
        {
            add { base.MouseDoubleClick += value; }
            remove { base.MouseDoubleClick -= value; }
        }

        event MouseEventHandler IControl.MouseDown
        {
            add { base.MouseDown += value; }
            remove { base.MouseDown -= value; }
        }

        event EventHandler IControl.MouseEnter
        {
            add { base.MouseEnter += value; }
            remove { base.MouseEnter -= value; }
        }

        event EventHandler IControl.MouseHover
        {
            add { base.MouseHover += value; }
            remove { base.MouseHover -= value; }
        }

        event EventHandler IControl.MouseLeave
        {
            add { base.MouseLeave += value; }
            remove { base.MouseLeave -= value; }
        }

        event MouseEventHandler IControl.MouseMove
        {
            add { base.MouseMove += value; }
            remove { base.MouseMove -= value; }
        }

        event MouseEventHandler IControl.MouseUp
        {
            add { base.MouseUp += value; }
            remove { base.MouseUp -= value; }
        }
        event MouseEventHandler IControl.MouseWheel
        {
            add { base.MouseWheel += value; }
            remove { base.MouseWheel -= value; }
        }

        event EventHandler IControl.Move
        {
            add { base.Move += value; }
            remove { base.Move -= value; }
        }
        event EventHandler IControl.PaddingChanged
        {
            add { base.PaddingChanged += value; }
            remove { base.PaddingChanged -= value; }
        }

        /// <summary>
        /// Paint handlers attach to the base event; this class does no drawing of its own.
        /// </summary>
        event PaintEventHandler IControl.Paint
        {
            add { base.Paint += value; }
            remove { base.Paint -= value; }
        }

        event EventHandler IControl.ParentChanged
        {
            add { base.ParentChanged += value; }
            remove { base.ParentChanged -= value; }
        }

        event QueryAccessibilityHelpEventHandler IControl.QueryAccessibilityHelp
        {
            add { base.QueryAccessibilityHelp += value; }
            remove { base.QueryAccessibilityHelp -= value; }
        }

        event QueryContinueDragEventHandler IControl.QueryContinueDrag
        {
            add { base.QueryContinueDrag += value; }
            remove { base.QueryContinueDrag -= value; }
        }

        event EventHandler IControl.RegionChanged
        {
            add { base.RegionChanged += value; }
            remove { base.RegionChanged -= value; }
        }

        event EventHandler IControl.Resize
        {
            add { base.Resize += value; }
            remove { base.Resize -= value; }
        }

        event EventHandler IControl.RightToLeftChanged
        {
            add { base.RightToLeftChanged += value; }
            remove { base.RightToLeftChanged -= value; }
        }

        event EventHandler IControl.SizeChanged
        {
            add { base.SizeChanged += value; }
            remove { base.SizeChanged -= value; }
        }

        event EventHandler IControl.StyleChanged
        {
            add { base.StyleChanged += value; }
            remove { base.StyleChanged -= value; }
        }

        event EventHandler IControl.SystemColorsChanged
        {
            add { base.SystemColorsChanged += value; }
            remove { base.SystemColorsChanged -= value; }
        }

        event EventHandler IControl.TabIndexChanged
        {
            add { base.TabIndexChanged += value; }
            remove { base.TabIndexChanged -= value; }
        }

        event EventHandler IControl.TabStopChanged
        {
            add { base.TabStopChanged += value; }
            remove { base.TabStopChanged -= value; }
        }

        /// <summary>
        /// This is the inherited Text event, separate from the ValueTextChanged event that this
        /// class raises from the prompt helper.
        /// </summary>
        event EventHandler IControl.TextChanged
        {
            add { base.TextChanged += value; }
            remove { base.TextChanged -= value; }
        }

        event EventHandler IControl.Validated
        {
            add { base.Validated += value; }
            remove { base.Validated -= value; }
        }

        /// <summary>
        /// These are the base WinForms validation events, distinct from InvalidInput and
        /// ValidInput. A Validating handler that sets Cancel to true can stop focus from leaving
        /// the control.
        /// </summary>
        event CancelEventHandler IControl.Validating
        {
            add { base.Validating += value; }
            remove { base.Validating -= value; }
        }

        event EventHandler IControl.VisibleChanged
        {
            add { base.VisibleChanged += value; }
            remove { base.VisibleChanged -= value; }
        }

        IAsyncResult IControl.BeginInvoke(Delegate method)
        {
            // Queues the delegate to run on the thread that owns the control's handle and returns
            // at once; the handle must already exist.
            return base.BeginInvoke(method);
        }

        void IControl.BringToFront()
        {
            base.BringToFront();
        }

        bool IControl.Contains(Control ctl)
        {
            // Returns true when ctl is a child of this control at any depth; for the control
            // itself it returns false.
            return base.Contains(ctl);
        }

        void IControl.CreateControl()
        {
            base.CreateControl();
        }

        Graphics IControl.CreateGraphics()
        {
            // The caller owns the returned Graphics and must dispose it after use.
            return base.CreateGraphics();
        }

        DragDropEffects IControl.DoDragDrop(object data, DragDropEffects allowedEffects)
        {
            return base.DoDragDrop(data, allowedEffects);
        }

        void IControl.DrawToBitmap(Bitmap bitmap, Rectangle targetBounds)
        {
            // Draws the control into the given bitmap within targetBounds.
            base.DrawToBitmap(bitmap, targetBounds);
        }

        Form IControl.FindForm()
        {
            // Returns null when the control is not placed on a form.
            return base.FindForm();
        }

        bool IControl.Focus()
        {
            // Returns false when the control cannot take focus, for example when it is hidden or
            // disabled.
            return base.Focus();
        }

        Control IControl.GetChildAtPoint(Point pt)
        {
            return base.GetChildAtPoint(pt);
        }

        Control IControl.GetChildAtPoint(Point pt, GetChildAtPointSkip skipValue)
        {
            // The skipValue flags let the search ignore invisible, disabled or transparent
            // children.
            return base.GetChildAtPoint(pt, skipValue);
        }

        IContainerControl IControl.GetContainerControl()
        {
            // Walks up the parent chain to the nearest container control.
            return base.GetContainerControl();
        }

        Control IControl.GetNextControl(Control ctl, bool forward)
        {
            // Returns the next or previous child control in tab order, depending on forward.
            return base.GetNextControl(ctl, forward);
        }

        void IControl.Hide()
        {
            base.Hide();
        }

        void IControl.Invalidate()
        {
            // The Invalidate overloads only mark areas for repainting; Update(), at the end, makes
            // pending paints run immediately.
            base.Invalidate();
        }

        void IControl.Invalidate(bool invalidateChildren)
        {
            base.Invalidate(invalidateChildren);
        }

        void IControl.Invalidate(Rectangle rc)
        {
            base.Invalidate(rc);
        }

        void IControl.Invalidate(Region region)
        {
            base.Invalidate(region);
        }

        void IControl.Invalidate(Rectangle rc, bool invalidateChildren)
        {
            base.Invalidate(rc, invalidateChildren);
        }

        void IControl.Invalidate(Region region, bool invalidateChildren)
        {
            base.Invalidate(region, invalidateChildren);
        }

        object IControl.Invoke(Delegate method)
        {
            // Runs the delegate on the control's thread and waits for its return value, unlike
            // BeginInvoke above.
            return base.Invoke(method);
        }

        void IControl.PerformLayout()
        {
            // Runs layout now, even if SuspendLayout has been called.
            base.PerformLayout();
        }
        void IControl.PerformLayout(Control affectedControl, string affectedProperty)
        {
            base.PerformLayout(affectedControl, affectedProperty);
        }

        Point IControl.PointToClient(Point p)
        {
            // Converts screen coordinates to client coordinates; if the client origin is at screen
            // (100, 200), the screen point (110, 205) becomes (10, 5).
            return base.PointToClient(p);
        }

        Point IControl.PointToScreen(Point p)
        {
            // The reverse of PointToClient: with the same origin, the client point (10, 5) becomes
            // screen (110, 205).
            return base.PointToScreen(p);
        }

        Rectangle IControl.RectangleToClient(Rectangle r)
        {
            return base.RectangleToClient(r);
        }

        Rectangle IControl.RectangleToScreen(Rectangle r)
        {
            // Same conversion as PointToScreen, applied to a rectangle's location while its size
            // stays the same.
            return base.RectangleToScreen(r);
        }

        void IControl.ResetBindings()
        {
            // Tells bound data sources to re-read their values into the control.
            base.ResetBindings();
        }

        void IControl.ResetImeMode()
        {
            base.ResetImeMode();
        }

        /// <summary>
        /// Pairs with SuspendLayout. ResumeLayout() runs any pending layout, while
        /// ResumeLayout(false) leaves it pending.
        /// </summary>
        void IControl.ResumeLayout()
        {
            base.ResumeLayout();
        }

        void IControl.ResumeLayout(bool performLayout)
        {
            base.ResumeLayout(performLayout);
        }

        void IControl.Scale(float ratio)
        {
            // Scales the control's location and size by the given factors, with no check from this
            // class.
            base.Scale(ratio);
        }

        void IControl.Scale(SizeF factor)
        {
            base.Scale(factor);
        }

        void IControl.Scale(float dx, float dy)
        {
            base.Scale(dx, dy);
        }

        void IControl.Select()
        {
            // Activates the control through the base method without changing the prompt or
            // validation helpers directly.
            base.Select();
        }

        bool IControl.SelectNextControl(Control ctl, bool forward, bool tabStopOnly, bool nested, bool wrap)
        {
            // Moves focus to the next control after ctl; the flags control direction, tab-stop
            // filtering, nesting and wrap-around.
            return base.SelectNextControl(ctl, forward, tabStopOnly, nested, wrap);
        }

        void IControl.SendToBack()
        {
            base.SendToBack();
        }

        void IControl.SetBounds(int x, int y, int width, int height)
        {
            // Sets all four bounds at once, like the Bounds setter above.
            base.SetBounds(x, y, width, height);
        }

        void IControl.SetBounds(int x, int y, int width, int height, BoundsSpecified specified)
        {
            // Only the parts named in specified are applied; with BoundsSpecified.Width, just the
            // width changes and x, y and height are ignored.
            base.SetBounds(x, y, width, height, specified);
        }

        void IControl.Show()
        {
            // Show and Hide set Visible on the base control, so VisibleChanged subscribers are
            // notified.
            base.Show();
        }

        void IControl.SuspendLayout()
        {
            // Stops layout until a matching ResumeLayout; calls can nest, and layout resumes only
            // at the outermost ResumeLayout.
            base.SuspendLayout();
        }

        void IControl.Update()
        {
            // Forces pending invalidated areas to paint now instead of waiting for the message
            // loop.
            base.Update();
        }

        #endregion
    }
}
