using System;
using System.ComponentModel;
using MojeKontrole.Internal;
using System.Windows.Forms;
using System.Drawing;

namespace MojeKontrole
{
    /// <summary>
    /// Kontrola TextBox-u razširjena še z možnostjo prikaza teksta kot prompt
    /// in možnostjo validiranja vnosa.
    /// </summary>
    [DefaultEvent("ValueTextChanged")]
    public class PromptTextBox : TextBox, Internal.ITextControl, Internal.IControl, IPromptText, IAutoSelectAll, IValidation
    {
        /// <summary>
        /// These three fields are set only in the constructor and never replaced, so the helpers
        /// live exactly as long as the control.
        /// </summary>
        private Internal.PromptTextHelper _promptTextHelper;
        private Internal.AutoSelectHelper _autoSelectHelper;
        private Internal.ValidationHelper _validationHelper;

        /// <summary>
        /// Each helper gets this control at construction and keeps working against it through the
        /// interfaces below, so the helpers must exist before any property on this class is read or
        /// set; every public property forwards straight to one of them.
        /// </summary>
        public PromptTextBox()
        {
            _promptTextHelper = new PromptTextHelper(this);
            // Subscribe before anything can change the text, so no ValueTextChanged raised by the
            // helper is lost; the handler raises it again with this control as sender.
            _promptTextHelper.ValueTextChanged += new EventHandler(_helper_ValueTextChanged);

            _autoSelectHelper = new AutoSelectHelper(this);

            _validationHelper = new ValidationHelper(this);
            // The helper's validation results are re-raised from this control, so subscribers
            // never need a reference to the helper.
            _validationHelper.InvalidInput += new EventHandler(_validationHelper_InvalidInput);
            _validationHelper.ValidInput += new EventHandler(_validationHelper_ValidInput);
        }


        public event EventHandler ValueTextChanged;
        public event EventHandler PromptTextChanged;

        /// <summary>
        /// Izbirno besedilo, ki bo prikazano čez tekst ki je poljubno vnešen s strani
        /// uporabnika.
        /// </summary>
        [Localizable(true)]
        [DefaultValue("Enter text here")]
        public string PromptText
        {
            get { return _promptTextHelper.PromptText; }
            set 
            {
                // The helper owns the stored value; the getter reads it back from there, so there
                // is no second copy here to keep in step.
                _promptTextHelper.PromptText = value;

                // Raised on every assignment, including when the new value equals the old one,
                // because no comparison is made first.
                OnPromptTextChanged(EventArgs.Empty);
            }
        }

        /// <summary>
        /// Besedilo, ki ga je vnesel uporabnik preko PromptTextBox-a. Če je prikazan prompt text,
        /// ta vrne prazen string "".
        /// </summary>
        [Browsable(false)]
        public string ValueText
        {
            // Read this rather than Text: while the prompt is shown, Text holds the prompt, but
            // ValueText returns the empty string.
            get { return _promptTextHelper.ValueText; }
            set
            {
                // Hidden from the designer by Browsable(false), so it is set only from code.
                _promptTextHelper.ValueText = value;
            }
        }


        /// <summary>
        /// DefaultValue only tells the designer which value to leave out of generated code and what
        /// Reset restores; it does not set the color.
        /// </summary>
        [DefaultValue(typeof(Color), "GrayText")]
        public Color PromptForeColor
        {
            get { return _promptTextHelper.PromptForeColor; }
            set { _promptTextHelper.PromptForeColor = value; }
        }


        /// <summary>
        /// The designer treats GrayText as the default here as well, so a ValueForeColor of
        /// GrayText is not written to generated code.
        /// </summary>
        [DefaultValue(typeof(Color), "GrayText")]
        public Color ValueForeColor
        {
            get { return _promptTextHelper.ValueForeColor; }
            set { _promptTextHelper.ValueForeColor = value; }
        }


        /// <summary>
        /// With no DefaultValue attribute, the designer decides by itself whether this value gets
        /// serialized.
        /// </summary>
        public Font ValueFont
        {
            get { return _promptTextHelper.ValueFont; }
            set { _promptTextHelper.ValueFont = value; }
        }

        /// <summary>
        /// Določa, ali naj bo prompt tekst prikazan v Italic-u
        /// </summary>
        [Localizable(true)]
        [DefaultValue(true)]
        public bool ShowPromptInItalic
        {
            // Marked Localizable like PromptText, so each culture's resources can choose italics
            // separately.
            get { return _promptTextHelper.ShowPromptInItalic; }
            set { _promptTextHelper.ShowPromptInItalic = value; }
        }

        /// <summary>
        /// Določa ali je trenutno prikazan prompt text.
        /// </summary>
        public bool IsPromptDisplaying
        {
            // Read-only, because only the helper decides when the prompt is shown.
            get { return _promptTextHelper.IsPromptDisplaying; }
        }


        private void _helper_ValueTextChanged(object sender, EventArgs e)
        {
            // The helper's event args are passed on unchanged, but the sender becomes this
            // control.
            OnValueTextChanged(e);
        }


        protected override void OnParentFontChanged(EventArgs e)
        {
            // Call base first, so that by the time the helper checks the parent's appearance, the
            // inherited font has already been applied to this control.
            base.OnParentFontChanged(e);

            // Lets the helper match the prompt styling to the font the control now inherits.
            _promptTextHelper.CheckParentAppearance();
        }


        protected virtual void OnPromptTextChanged(EventArgs e)
        {
            // With no subscribers the event field is null, so it must be checked before invoking.
            if (PromptTextChanged != null) PromptTextChanged(this, e);
        }


        protected virtual void OnValueTextChanged(EventArgs e)
        {
            // A derived class can override this to react before, or instead of, the subscribers;
            // if it skips the base call, no subscriber is notified.
            if (ValueTextChanged != null) ValueTextChanged(this, e);
        }

        /// <summary>
        /// Pri fokusu celoten tekst v kontroli postane avtomatsko izbran.
        /// </summary>
        [DefaultValue(true)]
        public bool AutoSelectAllWhenFocused
        {
            // The helper decides when the focus selection happens; this property only turns it on
            // or off.
            get { return _autoSelectHelper.Enabled; }
            set { _autoSelectHelper.Enabled = value; }
        }

        /// <summary>
        /// Validator postane dodeljen PromptTextBoxu.
        /// </summary>
        [DefaultValue((string)null)]
        public Validator Validator
        {
            // A null Validator is the default, as DefaultValue((string)null) tells the designer.
            get { return _validationHelper.Validator; }
            set { _validationHelper.Validator = value; }
        }

        /// <summary>
        /// Določa ali naj se sproti validira vnos.
        /// </summary>
        [DefaultValue(false)]
        public bool ValidateWhenTyping
        {
            // Defaults to false, so unless this is turned on, validation runs only when Validate
            // is called or when the helper triggers it.
            get { return _validationHelper.ValidateWhenTyping; }
            set { _validationHelper.ValidateWhenTyping = value; }
        }

        /// <summary>
        /// Vrne vrednost, če je trenutna validacija uspešna. Trenutno validacijo določlja Validator.
        /// </summary>
        public bool Validate()
        {
            // Returns the helper's result; InvalidInput or ValidInput can be raised from inside
            // this call, before it returns.
            return _validationHelper.PerformValidate();
        }

        /// <summary>
        /// Sproža dogodek validacije ob primeru neuspešne validacije.
        /// </summary>
        private void _validationHelper_InvalidInput(object sender, EventArgs e)
        {
            // The helper's args are dropped and EventArgs.Empty is sent, so subscribers get no
            // detail from the helper, only the fact that the input is invalid.
            OnInvalidInput(EventArgs.Empty);
        }

        /// <summary>
        /// Sproža dogodek validacije ob primeru uspešne validacije.
        /// </summary>
        private void _validationHelper_ValidInput(object sender, EventArgs e)
        {
            // As with InvalidInput, the sender becomes this control and the args are always
            // EventArgs.Empty.
            OnValidInput(EventArgs.Empty);
        }

        /// <summary>
        /// Sproža se v primeru, ko vnesen tekst ni pravilno vnešen. Validacijo določi vrednosti Validator ali predefinirana metoda Validate.
        /// </summary>
        public event EventHandler InvalidInput;

        /// <summary>
        /// Sproža se v primeru, ko je vnesen tekst pravilno vnešen. Validacijo določi vrednosti Validator ali predefinirana metoda Validate.
        /// </summary>
        public event EventHandler ValidInput;

        /// <summary>
        /// Sproža dogodek <see cref="InvalidInput"/>.
        /// </summary>
        /// <param name="e">Instanca <see cref="EventArgs"/>.</param>
        protected virtual void OnInvalidInput(EventArgs e)
        {
            // Protected and virtual, so a derived box can add visual feedback, such as a colored
            // border, without subscribing to its own event.
            if (InvalidInput != null) InvalidInput(this, e);
        }

        /// <summary>
        /// Sproža dogodek <see cref="ValidInput"/>.
        /// </summary>
        /// <param name="e">Instanca <see cref="EventArgs"/>.</param>
        protected virtual void OnValidInput(EventArgs e)
        {
            // Same null check as the other raisers; with no subscribers, nothing happens.
            if (ValidInput != null) ValidInput(this, e);
        }


        /// <summary>
        /// Explicit interface implementacija ITextControl.
        /// </summary>
        void Internal.ITextControl.Select(int start, int length)
        {
            // Explicit implementation keeps this off the public surface of the class; it calls
            // TextBox.Select directly, which selects length characters starting at index start.
            base.Select(start, length);
        }

        /// <summary>
        /// Explicit interface implementacija ITextControl.
        /// </summary>
        void Internal.ITextControl.SelectAll()
        {
            // Used through ITextControl, for example to select all text when the control gets
            // focus; it selects the whole Text, the prompt included if it is showing.
            base.SelectAll();
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        System.Windows.Forms.AccessibleObject Internal.IControl.AccessibilityObject
        {
            get
            {
                // Every IControl member below forwards to the base class with a "base." call. That
                // always reaches the TextBox or Control implementation, so an override in a class
                // derived from PromptTextBox is not seen through IControl.
                return base.AccessibilityObject;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        string Internal.IControl.AccessibleDefaultActionDescription
        {
            get
            {
                // Accessibility values go to the base control unchanged, so screen readers see the
                // same values whether they are set through the interface or directly.
                return base.AccessibleDefaultActionDescription;
            }
            set
            {
                base.AccessibleDefaultActionDescription = value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        string Internal.IControl.AccessibleDescription
        {
            get
            {
                return base.AccessibleDescription;
            }
            set
            {
                base.AccessibleDescription = value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        string Internal.IControl.AccessibleName
        {
            get
            {
                return base.AccessibleName;
            }
            set
            {
                base.AccessibleName = value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        System.Windows.Forms.AccessibleRole Internal.IControl.AccessibleRole
        {
            get
            {
                return base.AccessibleRole;
            }
            set
            {
                base.AccessibleRole = value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        int Internal.IControl.Bottom
        {
            get
            {
                // Bottom is Top plus Height in the parent's coordinates; it is read-only, so it
                // changes only through Top or Height.
                return base.Bottom;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        System.Drawing.Rectangle Internal.IControl.Bounds { set
        {
            // The interface exposes only the Bounds setter, so only the set accessor is written
            // here; setting it moves and resizes the control in one step.
            base.Bounds = value;
        } }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        bool Internal.IControl.CanFocus
        {
            get
            {
                // CanFocus is false while the control, or one of its parents, is hidden or
                // disabled.
                return base.CanFocus;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        bool Internal.IControl.CanSelect
        {
            get
            {
                return base.CanSelect;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        bool Internal.IControl.Capture
        {
            get
            {
                return base.Capture;
            }
            set
            {
                // Setting Capture to true sends all mouse input to this control until it is
                // released.
                base.Capture = value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        bool Internal.IControl.CausesValidation
        {
            get
            {
                return base.CausesValidation;
            }
            set
            {
                // When false, leaving the control does not raise Validating or Validated. Those
                // are the standard form events, not this class's ValidInput and InvalidInput.
                base.CausesValidation = value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        System.Drawing.Rectangle Internal.IControl.ClientRectangle
        {
            get
            {
                return base.ClientRectangle;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        System.Drawing.Size Internal.IControl.ClientSize
        {
            get
            {
                return base.ClientSize;
            }
            set
            {
                // ClientSize excludes the border, so setting it changes Size by the border width.
                base.ClientSize = value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        string Internal.IControl.CompanyName
        {
            get
            {
                // Comes from the attributes of the assembly that contains the control's type.
                return base.CompanyName;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        bool Internal.IControl.ContainsFocus
        {
            get
            {
                return base.ContainsFocus;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        System.Windows.Forms.Control.ControlCollection Internal.IControl.Controls
        {
            get
            {
                // A TextBox normally has no child controls, but the collection is still exposed so
                // that callers can treat every IControl alike.
                return base.Controls;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        bool Internal.IControl.Created
        {
            get
            {
                // False until the control has been created; until then there is no window handle.
                return base.Created;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        bool Internal.IControl.Disposing
        {
            get
            {
                // True only while Dispose is running, so a helper can skip work during teardown.
                return base.Disposing;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        bool Internal.IControl.Enabled
        {
            get
            {
                return base.Enabled;
            }
            set
            {
                // Disabling the control also affects CanFocus and CanSelect.
                base.Enabled = value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        bool Internal.IControl.HasChildren
        {
            get
            {
                return base.HasChildren;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        int Internal.IControl.Height
        {
            get
            {
                return base.Height;
            }
            set
            {
                // For a single-line TextBox with AutoSize on, the height can be fixed by the font,
                // so a value set here may not stick.
                base.Height = value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        System.Windows.Forms.ImeMode Internal.IControl.ImeMode
        {
            get
            {
                return base.ImeMode;
            }
            set
            {
                base.ImeMode = value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        bool Internal.IControl.IsAccessible
        {
            get
            {
                return base.IsAccessible;
            }
            set
            {
                base.IsAccessible = value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        bool Internal.IControl.IsDisposed
        {
            get
            {
                // After disposal, most members throw ObjectDisposedException, so callers that may
                // be late should check this first.
                return base.IsDisposed;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        bool Internal.IControl.IsHandleCreated
        {
            get
            {
                // Members that need the window handle, such as Invoke and BeginInvoke, fail while
                // this is false.
                return base.IsHandleCreated;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        bool Internal.IControl.IsMirrored
        {
            get
            {
                // True when the layout is mirrored for right-to-left display.
                return base.IsMirrored;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        int Internal.IControl.Left
        {
            get
            {
                return base.Left;
            }
            set
            {
                base.Left = value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        System.Drawing.Point Internal.IControl.Location
        {
            get
            {
                return base.Location;
            }
            set
            {
                // Location is relative to Parent; a null Parent means screen coordinates apply
                // only once the control is top-level.
                base.Location = value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        System.Windows.Forms.Padding Internal.IControl.Margin
        {
            get
            {
                return base.Margin;
            }
            set
            {
                base.Margin = value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        string Internal.IControl.Name
        {
            get
            {
                return base.Name;
            }
            set
            {
                base.Name = value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        System.Windows.Forms.Padding Internal.IControl.Padding
        {
            get
            {
                return base.Padding;
            }
            set
            {
                base.Padding = value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        System.Windows.Forms.Control Internal.IControl.Parent
        {
            get
            {
                return base.Parent;
            }
            set
            {
                // Setting Parent adds the control to that parent's Controls collection; null
                // removes it.
                base.Parent = value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        System.Drawing.Size Internal.IControl.PreferredSize
        {
            get
            {
                // PreferredSize is computed on every read and is not cached here.
                return base.PreferredSize;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        string Internal.IControl.ProductName
        {
            get
            {
                return base.ProductName;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        string Internal.IControl.ProductVersion
        {
            get
            {
                return base.ProductVersion;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        bool Internal.IControl.RecreatingHandle
        {
            get
            {
                // True while the window handle is being destroyed and created again, for example
                // after a style change; handle events fire during that time.
                return base.RecreatingHandle;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        System.Drawing.Region Internal.IControl.Region
        {
            get
            {
                return base.Region;
            }
            set
            {
                // The Region defines the drawable and clickable area; ownership of the Region
                // object passes to the control.
                base.Region = value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        int Internal.IControl.Right
        {
            get
            {
                // Read-only, like Bottom; Right is Left plus Width.
                return base.Right;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        System.Drawing.Size Internal.IControl.Size
        {
            get
            {
                return base.Size;
            }
            set
            {
                base.Size = value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        int Internal.IControl.TabIndex
        {
            get
            {
                return base.TabIndex;
            }
            set
            {
                // TabIndex orders focus only among siblings under the same Parent.
                base.TabIndex = value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        bool Internal.IControl.TabStop
        {
            get
            {
                return base.TabStop;
            }
            set
            {
                base.TabStop = value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        object Internal.IControl.Tag
        {
            get
            {
                return base.Tag;
            }
            set
            {
                // Tag is free for any caller; nothing in this class reads it.
                base.Tag = value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        int Internal.IControl.Top
        {
            get
            {
                return base.Top;
            }
            set
            {
                base.Top = value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        System.Windows.Forms.Control Internal.IControl.TopLevelControl
        {
            get
            {
                // Returns the outermost parent, or null if the control is not placed in a form.
                return base.TopLevelControl;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        bool Internal.IControl.UseWaitCursor
        {
            get
            {
                // Also applies to child controls, and a TextBox has none.
                return base.UseWaitCursor;
            }
            set
            {
                base.UseWaitCursor = value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        bool Internal.IControl.Visible
        {
            get
            {
                return base.Visible;
            }
            set
            {
                base.Visible = value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        int Internal.IControl.Width
        {
            get
            {
                return base.Width;
            }
            set
            {
                base.Width = value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event EventHandler Internal.IControl.AutoSizeChanged
        {
            add
            {
                // Every event accessor below adds to or removes from the base event's own handler
                // list, so a handler added through IControl and one added directly land in the
                // same list, and either way can remove it.
                base.AutoSizeChanged += value;
            }
            remove
            {
                base.AutoSizeChanged -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event EventHandler Internal.IControl.BackColorChanged
        {
            add
            {
                base.BackColorChanged += value;
            }
            remove
            {
                base.BackColorChanged -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event EventHandler Internal.IControl.BackgroundImageChanged
        {
            add
            {
                base.BackgroundImageChanged += value;
            }
            remove
            {
                base.BackgroundImageChanged -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event EventHandler Internal.IControl.BackgroundImageLayoutChanged
        {
            add
            {
                base.BackgroundImageLayoutChanged += value;
            }
            remove
            {
                base.BackgroundImageLayoutChanged -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event EventHandler Internal.IControl.BindingContextChanged
        {
            add
            {
                base.BindingContextChanged += value;
            }
            remove
            {
                base.BindingContextChanged -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event EventHandler Internal.IControl.CausesValidationChanged
        {
            add
            {
                // CausesValidationChanged fires when the CausesValidation property changes, not
                // when input is validated.
                base.CausesValidationChanged += value;
            }
            remove
            {
                base.CausesValidationChanged -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event UICuesEventHandler Internal.IControl.ChangeUICues
        {
            add
            {
                base.ChangeUICues += value;
            }
            remove
            {
                base.ChangeUICues -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event EventHandler Internal.IControl.Click
        {
            add
            {
                base.Click += value;
            }
            remove
            {
                base.Click -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event EventHandler Internal.IControl.ClientSizeChanged
        {
            add
            {
                base.ClientSizeChanged += value;
            }
            remove
            {
                base.ClientSizeChanged -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event EventHandler Internal.IControl.ContextMenuChanged
        {
            add
            {
                base.ContextMenuChanged += value;
            }
            remove
            {
                base.ContextMenuChanged -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event EventHandler Internal.IControl.ContextMenuStripChanged
        {
            add
            {
                base.ContextMenuStripChanged += value;
            }
            remove
            {
                base.ContextMenuStripChanged -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event ControlEventHandler Internal.IControl.ControlAdded
        {
            add
            {
                base.ControlAdded += value;
            }
            remove
            {
                base.ControlAdded -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event ControlEventHandler Internal.IControl.ControlRemoved
        {
            add
            {
                base.ControlRemoved += value;
            }
            remove
            {
                base.ControlRemoved -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event EventHandler Internal.IControl.CursorChanged
        {
            add
            {
                base.CursorChanged += value;
            }
            remove
            {
                base.CursorChanged -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event EventHandler Internal.IControl.DockChanged
        {
            add
            {
                base.DockChanged += value;
            }
            remove
            {
                base.DockChanged -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event EventHandler Internal.IControl.DoubleClick
        {
            add
            {
                base.DoubleClick += value;
            }
            remove
            {
                base.DoubleClick -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event DragEventHandler Internal.IControl.DragDrop
        {
            add
            {
                base.DragDrop += value;
            }
            remove
            {
                base.DragDrop -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event DragEventHandler Internal.IControl.DragEnter
        {
            add
            {
                base.DragEnter += value;
            }
            remove
            {
                base.DragEnter -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event EventHandler Internal.IControl.DragLeave
        {
            add
            {
                base.DragLeave += value;
            }
            remove
            {
                base.DragLeave -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event DragEventHandler Internal.IControl.DragOver
        {
            add
            {
                base.DragOver += value;
            }
            remove
            {
                base.DragOver -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event EventHandler Internal.IControl.EnabledChanged
        {
            add
            {
                base.EnabledChanged += value;
            }
            remove
            {
                base.EnabledChanged -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event EventHandler Internal.IControl.Enter
        {
            add
            {
                base.Enter += value;
            }
            remove
            {
                base.Enter -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event EventHandler Internal.IControl.FontChanged
        {
            add
            {
                base.FontChanged += value;
            }
            remove
            {
                base.FontChanged -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event EventHandler Internal.IControl.ForeColorChanged
        {
            add
            {
                base.ForeColorChanged += value;
            }
            remove
            {
                base.ForeColorChanged -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event GiveFeedbackEventHandler Internal.IControl.GiveFeedback
        {
            add
            {
                base.GiveFeedback += value;
            }
            remove
            {
                base.GiveFeedback -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event EventHandler Internal.IControl.GotFocus
        {
            add
            {
                // GotFocus and LostFocus are low-level events; for focus changes driven by user
                // navigation, Enter and Leave are the usual choice.
                base.GotFocus += value;
            }
            remove
            {
                base.GotFocus -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event EventHandler Internal.IControl.HandleCreated
        {
            add
            {
                // HandleCreated can fire more than once, whenever the handle is recreated, so
                // subscribers should expect repeated calls.
                base.HandleCreated += value;
            }
            remove
            {
                base.HandleCreated -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event EventHandler Internal.IControl.HandleDestroyed
        {
            add
            {
                base.HandleDestroyed += value;
            }
            remove
            {
                base.HandleDestroyed -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event HelpEventHandler Internal.IControl.HelpRequested
        {
            add
            {
                base.HelpRequested += value;
            }
            remove
            {
                base.HelpRequested -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event EventHandler Internal.IControl.ImeModeChanged
        {
            add
            {
                base.ImeModeChanged += value;
            }
            remove
            {
                base.ImeModeChanged -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event InvalidateEventHandler Internal.IControl.Invalidated
        {
            add
            {
                base.Invalidated += value;
            }
            remove
            {
                base.Invalidated -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event KeyEventHandler Internal.IControl.KeyDown
        {
            add
            {
                base.KeyDown += value;
            }
            remove
            {
                base.KeyDown -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event KeyPressEventHandler Internal.IControl.KeyPress
        {
            add
            {
                // KeyPress fires only for keys that produce characters, between KeyDown and KeyUp.
                base.KeyPress += value;
            }
            remove
            {
                base.KeyPress -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event KeyEventHandler Internal.IControl.KeyUp
        {
            add
            {
                base.KeyUp += value;
            }
            remove
            {
                base.KeyUp -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event LayoutEventHandler Internal.IControl.Layout
        {
            add
            {
                base.Layout += value;
            }
            remove
            {
                base.Layout -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event EventHandler Internal.IControl.Leave
        {
            add
            {
                base.Leave += value;
            }
            remove
            {
                base.Leave -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event EventHandler Internal.IControl.LocationChanged
        {
            add
            {
                base.LocationChanged += value;
            }
            remove
            {
                base.LocationChanged -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event EventHandler Internal.IControl.LostFocus
        {
            add
            {
                base.LostFocus += value;
            }
            remove
            {
                base.LostFocus -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event EventHandler Internal.IControl.MarginChanged
        {
            add
            {
                base.MarginChanged += value;
            }
            remove
            {
                base.MarginChanged -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event EventHandler Internal.IControl.MouseCaptureChanged
        {
            add
            {
                base.MouseCaptureChanged += value;
            }
            remove
            {
                base.MouseCaptureChanged -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event MouseEventHandler Internal.IControl.MouseClick
        {
            add
            {
                base.MouseClick += value;
            }
            remove
            {
                base.MouseClick -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event MouseEventHandler Internal.IControl.MouseDoubleClick
        {
            add
            {
                base.MouseDoubleClick += value;
            }
            remove
            {
                base.MouseDoubleClick -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event MouseEventHandler Internal.IControl.MouseDown
        {
            add
            {
                base.MouseDown += value;
            }
            remove
            {
                base.MouseDown -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event EventHandler Internal.IControl.MouseEnter
        {
            add
            {
                base.MouseEnter += value;
            }
            remove
            {
                base.MouseEnter -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event EventHandler Internal.IControl.MouseHover
        {
            add
            {
                base.MouseHover += value;
            }
            remove
            {
                base.MouseHover -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event EventHandler Internal.IControl.MouseLeave
        {
            add
            {
                base.MouseLeave += value;
            }
            remove
            {
                base.MouseLeave -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event MouseEventHandler Internal.IControl.MouseMove
        {
            add
            {
                base.MouseMove += value;
            }
            remove
            {
                base.MouseMove -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event MouseEventHandler Internal.IControl.MouseUp
        {
            add
            {
                base.MouseUp += value;
            }
            remove
            {
                base.MouseUp -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event MouseEventHandler Internal.IControl.MouseWheel
        {
            add
            {
                base.MouseWheel += value;
            }
            remove
            {
                base.MouseWheel -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event EventHandler Internal.IControl.Move
        {
            add
            {
                base.Move += value;
            }
            remove
            {
                base.Move -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event EventHandler Internal.IControl.PaddingChanged
        {
            add
            {
                base.PaddingChanged += value;
            }
            remove
            {
                base.PaddingChanged -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event PaintEventHandler Internal.IControl.Paint
        {
            add
            {
                base.Paint += value;
            }
            remove
            {
                base.Paint -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event EventHandler Internal.IControl.ParentChanged
        {
            add
            {
                base.ParentChanged += value;
            }
            remove
            {
                base.ParentChanged -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event QueryAccessibilityHelpEventHandler Internal.IControl.QueryAccessibilityHelp
        {
            add
            {
                base.QueryAccessibilityHelp += value;
            }
            remove
            {
                base.QueryAccessibilityHelp -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event QueryContinueDragEventHandler Internal.IControl.QueryContinueDrag
        {
            add
            {
                base.QueryContinueDrag += value;
            }
            remove
            {
                base.QueryContinueDrag -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event EventHandler Internal.IControl.RegionChanged
        {
            add
            {
                base.RegionChanged += value;
            }
            remove
            {
                base.RegionChanged -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event EventHandler Internal.IControl.Resize
        {
            add
            {
                base.Resize += value;
            }
            remove
            {
                base.Resize -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event EventHandler Internal.IControl.RightToLeftChanged
        {
            add
            {
                base.RightToLeftChanged += value;
            }
            remove
            {
                base.RightToLeftChanged -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event EventHandler Internal.IControl.SizeChanged
        {
            add
            {
                base.SizeChanged += value;
            }
            remove
            {
                base.SizeChanged -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event EventHandler Internal.IControl.StyleChanged
        {
            add
            {
                base.StyleChanged += value;
            }
            remove
            {
                base.StyleChanged -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event EventHandler Internal.IControl.SystemColorsChanged
        {
            add
            {
                base.SystemColorsChanged += value;
            }
            remove
            {
                base.SystemColorsChanged -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event EventHandler Internal.IControl.TabIndexChanged
        {
            add
            {
                base.TabIndexChanged += value;
            }
            remove
            {
                base.TabIndexChanged -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event EventHandler Internal.IControl.TabStopChanged
        {
            add
            {
                base.TabStopChanged += value;
            }
            remove
            {
                base.TabStopChanged -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event EventHandler Internal.IControl.TextChanged
        {
            add
            {
                // This is the base Text change, so it also fires when the prompt is put in or
                // taken out of Text. ValueTextChanged is the event that tracks what the user
                // actually typed.
                base.TextChanged += value;
            }
            remove
            {
                base.TextChanged -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event EventHandler Internal.IControl.Validated
        {
            add
            {
                // Validated and Validating are the standard focus-change validation events and are
                // separate from this class's ValidInput and InvalidInput.
                base.Validated += value;
            }
            remove
            {
                base.Validated -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event CancelEventHandler Internal.IControl.Validating
        {
            add
            {
                base.Validating += value;
            }
            remove
            {
                base.Validating -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        event EventHandler Internal.IControl.VisibleChanged
        {
            add
            {
                base.VisibleChanged += value;
            }
            remove
            {
                base.VisibleChanged -= value;
            }
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        IAsyncResult Internal.IControl.BeginInvoke(Delegate method)
        {
            // BeginInvoke queues the delegate to run on the thread that owns the handle and
            // returns at once; the handle must already exist.
            return base.BeginInvoke(method);
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        void Internal.IControl.BringToFront()
        {
            base.BringToFront();
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        bool Internal.IControl.Contains(Control ctl)
        {
            return base.Contains(ctl);
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        void Internal.IControl.CreateControl()
        {
            base.CreateControl();
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        Graphics Internal.IControl.CreateGraphics()
        {
            // The caller owns the returned Graphics and must dispose it.
            return base.CreateGraphics();
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        DragDropEffects Internal.IControl.DoDragDrop(object data, DragDropEffects allowedEffects)
        {
            return base.DoDragDrop(data, allowedEffects);
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        void Internal.IControl.DrawToBitmap(Bitmap bitmap, Rectangle targetBounds)
        {
            // Draws into the given bitmap area; the caller keeps ownership of the bitmap.
            base.DrawToBitmap(bitmap, targetBounds);
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        Form Internal.IControl.FindForm()
        {
            return base.FindForm();
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        bool Internal.IControl.Focus()
        {
            // Returns false when the control cannot take focus, for example when it is hidden or
            // disabled.
            return base.Focus();
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        Control Internal.IControl.GetChildAtPoint(Point pt)
        {
            return base.GetChildAtPoint(pt);
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        Control Internal.IControl.GetChildAtPoint(Point pt, GetChildAtPointSkip skipValue)
        {
            return base.GetChildAtPoint(pt, skipValue);
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        IContainerControl Internal.IControl.GetContainerControl()
        {
            return base.GetContainerControl();
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        Control Internal.IControl.GetNextControl(Control ctl, bool forward)
        {
            return base.GetNextControl(ctl, forward);
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        void Internal.IControl.Hide()
        {
            base.Hide();
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        void Internal.IControl.Invalidate()
        {
            base.Invalidate();
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        void Internal.IControl.Invalidate(bool invalidateChildren)
        {
            base.Invalidate(invalidateChildren);
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        void Internal.IControl.Invalidate(Rectangle rc)
        {
            base.Invalidate(rc);
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        void Internal.IControl.Invalidate(Region region)
        {
            base.Invalidate(region);
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        void Internal.IControl.Invalidate(Rectangle rc, bool invalidateChildren)
        {
            base.Invalidate(rc, invalidateChildren);
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        void Internal.IControl.Invalidate(Region region, bool invalidateChildren)
        {
            base.Invalidate(region, invalidateChildren);
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        object Internal.IControl.Invoke(Delegate method)
        {
            // Invoke blocks until the delegate has run on the UI thread and then returns its
            // result.
            return base.Invoke(method);
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        void Internal.IControl.PerformLayout()
        {
            base.PerformLayout();
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        void Internal.IControl.PerformLayout(Control affectedControl, string affectedProperty)
        {
            // affectedProperty names the property that caused the layout, so layout handlers can
            // react to it.
            base.PerformLayout(affectedControl, affectedProperty);
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        Point Internal.IControl.PointToClient(Point p)
        {
            return base.PointToClient(p);
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        Point Internal.IControl.PointToScreen(Point p)
        {
            return base.PointToScreen(p);
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        Rectangle Internal.IControl.RectangleToClient(Rectangle r)
        {
            return base.RectangleToClient(r);
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        Rectangle Internal.IControl.RectangleToScreen(Rectangle r)
        {
            return base.RectangleToScreen(r);
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        void Internal.IControl.ResetBindings()
        {
            base.ResetBindings();
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        void Internal.IControl.ResetImeMode()
        {
            base.ResetImeMode();
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        void Internal.IControl.ResumeLayout()
        {
            // Every SuspendLayout call has to be matched by a ResumeLayout call, or layout stays
            // suspended.
            base.ResumeLayout();
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        void Internal.IControl.ResumeLayout(bool performLayout)
        {
            base.ResumeLayout(performLayout);
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        void Internal.IControl.Scale(float ratio)
        {
            // Scales location and size by the given factors; fonts are not scaled by these
            // overloads.
            base.Scale(ratio);
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        void Internal.IControl.Scale(SizeF factor)
        {
            base.Scale(factor);
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        void Internal.IControl.Scale(float dx, float dy)
        {
            base.Scale(dx, dy);
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        void Internal.IControl.Select()
        {
            base.Select();
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        bool Internal.IControl.SelectNextControl(Control ctl, bool forward, bool tabStopOnly, bool nested, bool wrap)
        {
            // The order of the flags follows Control.SelectNextControl, and they are passed
            // through unchanged.
            return base.SelectNextControl(ctl, forward, tabStopOnly, nested, wrap);
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        void Internal.IControl.SendToBack()
        {
            base.SendToBack();
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        void Internal.IControl.SetBounds(int x, int y, int width, int height)
        {
            base.SetBounds(x, y, width, height);
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        void Internal.IControl.SetBounds(int x, int y, int width, int height, BoundsSpecified specified)
        {
            // specified limits which of the four values are applied; the others are ignored.
            base.SetBounds(x, y, width, height, specified);
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        void Internal.IControl.Show()
        {
            base.Show();
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        void Internal.IControl.SuspendLayout()
        {
            base.SuspendLayout();
        }

        /// <summary>
        /// Explicit interface implementacija IControl.
        /// </summary>
        void Internal.IControl.Update()
        {
            // Update repaints the invalidated parts at once, without waiting for the message
            // queue.
            base.Update();
        }

    
    }
}
