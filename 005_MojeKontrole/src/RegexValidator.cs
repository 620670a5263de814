using System.Text.RegularExpressions;
namespace MojeKontrole
{
	#region "RegexValidator"
	/// <summary>
	/// Abstract base class to implement validators which are based on regular
	/// expressions.  
	/// </summary>
	/// <remarks>
	/// To create a regex-based validator, 
	/// -derive from this class 
	/// -implement GetValidatingRegex() 
	/// </remarks>
	public abstract class RegexValidator : Validator
	{
		/// <summary>
		/// Returns the regex that the validated text must match.
		/// </summary>
		protected abstract Regex GetValidatingRegex();
		public override ValidationResult Validate(string text)
		{
			ValidationResult result = new ValidationResult();

			// Match succeeds on a match anywhere in the text, so patterns need ^ and $ to reject
			// extra characters; null text throws ArgumentNullException.
			Match match = GetValidatingRegex().Match(text);

			if (match.Success)
			{
				result.Success = true;

				//also see if we're autoformatting, and supply correct text
				if (SupportsAutoFormatting)
				{
					result.AutoCorrectedText = GetAutoFormattedText(text, match);
				}
			}
			else
			{
				result.Success = false;
			}
			return result;
		}
		/// <summary>
		/// While this stays false, GetAutoFormattedText is never called, so subclasses override
		/// both.
		/// </summary>
		public override bool SupportsAutoFormatting
		{
			get { return false; }
		}
		protected virtual string GetAutoFormattedText(string rawText, Match match)
		{
			return null;
		}
		protected RegexValidator()
		{
		}

	}
	#endregion  "RegexValidator"
	}
