namespace MojeKontrole
{
    /// <summary>
    /// Marks a control that checks its text with a <see cref="Validator"/> and raises ValidInput or InvalidInput.
    /// </summary>
    public interface IValidation
    {
    }
}
