/*
 * Accepts an address only if the whole string matches one regular expression; RegexValidator
 * supplies the matching.
 */
using System.Text.RegularExpressions;

namespace MojeKontrole
{
	public class EmailAddressValidator : RegexValidator
	{
        protected override Regex GetValidatingRegex()
        {
            return new Regex(@"^([\w\d\-\.]+)@{1}(([\w\d\-]{1,67})|((?:[\w\d\-]+\.)+[\w\d\-]{1,67}))\.(([a-zA-Z]{2,4})(\.[a-zA-Z\d]{2})?)$");       
        }
    }
}
