using System;

namespace MojeKontrole
{
    /// <summary>
    /// A control that shows a prompt while empty; ValueText is what the user entered, never the prompt.
    /// </summary>
    public interface IPromptText
    {
        string ValueText { get; set; }
        event EventHandler ValueTextChanged;
    }
}
