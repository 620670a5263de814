namespace MojeKontrole
{
    /// <summary>
    /// Marks a control that selects all its text when it gets the focus (AutoSelectAllWhenFocused).
    /// </summary>
    public interface IAutoSelectAll
    {
    }
}
