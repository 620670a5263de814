/*
 * Table-driven checks of the Success results of DigitsValidator and EmailAddressValidator, each
 * case also asserting that neither validator returns corrected text.
 */
using Xunit;

namespace MojeKontrole.Tests
{
    public class ValidatorsTests
    {
        [Theory]
        [InlineData(false, "0123456789", true)]
        [InlineData(false, "12a", false)]
        [InlineData(false, "", false)]
        [InlineData(false, " 12", false)]
        [InlineData(true, "1aF", true)]
        [InlineData(true, "1g", false)]
        public void DigitsValidator(bool hex, string text, bool valid)
        {
            // Without AllowsHexDigits only decimal digits pass, and an empty string or a leading
            // space fails; with it, a to f in either case also pass, but g does not.
            var result = new DigitsValidator { AllowsHexDigits = hex }.Validate(text);
            Assert.Equal(valid, result.Success);
            Assert.Null(result.AutoCorrectedText);
        }

        [Theory]
        [InlineData("ivan.horvat@firma.hr", true)]
        [InlineData("racuni@mail.firma.com.hr", true)]
        [InlineData("nabava@odjel.uprava.firma.hr", true)]
        [InlineData("ivan.horvat@firma", false)]
        [InlineData("ivan.horvat.firma.hr", false)]
        [InlineData("ivan@firma.h", false)]
        [InlineData("ivan horvat@firma.hr", false)]
        public void EmailAddressValidator(string text, bool valid)
        {
            // Passing cases have a local part, one @ and a dotted domain. Failing ones lack the
            // dot or the @, end in a one-letter part, or contain a space.
            var result = new EmailAddressValidator().Validate(text);
            Assert.Equal(valid, result.Success);
            Assert.Null(result.AutoCorrectedText);
        }
    }
}
