namespace MojeKontrole
{
    /// <summary>
    /// The outcome of <see cref="Validator.Validate"/>: whether the text is valid and, where the
    /// validator formats it, the text to put in its place.
    /// </summary>
    public class ValidationResult
    {
        public bool Success { get; set; }

        /// <summary>
        /// Null when the validator gives no corrected text.
        /// </summary>
        public string AutoCorrectedText { get; set; }
    }
}
