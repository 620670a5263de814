using System.Drawing;

namespace MojeKontrole.Internal
{
    /// <summary>
    /// A control with an edit box: the text, its look and its selection, as the helpers use them.
    /// Text, Font, ForeColor and Focused are met by the control's own public members.
    /// </summary>
    internal interface ITextControl : IControl
    {
        string Text { get; set; }
        Font Font { get; set; }
        Color ForeColor { get; set; }
        bool Focused { get; }

        void Select(int start, int length);
        void SelectAll();
    }
}
