/*
 * Checks a user's string input against the rules of one form control, and InputIsValid picks the
 * check by FormType. The text-box check then tests its flags in a fixed order: email, numeric,
 * whole number, length. A Min or Max of zero or less usually means no bound, but the numeric check
 * drops its bounds only when both are zero.
 */
using System.Net.Mail;
using DalnoFen.Interfaces.BriteNex;
using DalnoFen.Types;

namespace DalnoFen.Models.BriteNex
{
    /// <summary>
    /// What an input of a form control must meet; FormControl builds it from its own settings.
    /// </summary>
    public class InputRequirements : IInputRequirements
    {
        public FormControlType FormType { get; set; }

        public bool IsDouble { get; set; }

        public bool IsEmail { get; set; }

        public bool IsNumber { get; set; }

        public bool IsNumeric { get; set; }

        public bool IsRequired { get; set; }

        public double Max { get; set; }

        public double Min { get; set; }

        public bool EmailIsValid(string input)
        {
            return MailAddress.TryCreate(input, out _);
        }

        /// <summary>
        /// Images, audio and drawings: input is the number of items taken, within Min and Max
        /// where they are set.
        /// </summary>
        public bool ImageCountIsValid(string input)
        {
            // A failed parse leaves count at zero, so non-numeric input counts as no items. With
            // Min 1 and Max 3, "2" passes, while "4" and "" fail even when not required.
            int.TryParse(input, out var count);
            return (!IsRequired || count > 0) && (Min <= 0 || count >= Min) && (Max <= 0 || count <= Max);
        }

        public bool InputIsValid(string input)
        {
            switch (FormType)
            {
                case FormControlType.Camera:
                case FormControlType.Audio:
                case FormControlType.Drawing:
                    return ImageCountIsValid(input);
                case FormControlType.Textbox:
                    return TextboxIsValid(input);
                case FormControlType.Options:
                case FormControlType.RadioButton:
                case FormControlType.Checkbox:
                    return OptionsIsValid(input);
                // Other control types only need non-empty text when required; unlike
                // OptionsIsValid, a string of spaces counts as input here.
                default:
                    return !IsRequired || !string.IsNullOrEmpty(input);
            }
        }

        public bool NumericIsValid(string input)
        {
            // Without IsDouble a fraction is rejected: "2.5" gives 2.5 % 1 = 0.5, while "3.0"
            // passes.
            if (!double.TryParse(input, out var number) || (!IsDouble && number % 1 != 0))
                return false;
            // With Min 0 and Max 10, -1 fails, because Min 0 is still applied.
            return (Min == 0 && Max == 0) || (number >= Min && number <= Max);
        }

        public bool OptionsIsValid(string input)
        {
            return !IsRequired || !string.IsNullOrWhiteSpace(input);
        }

        public bool TextboxIsValid(string input)
        {
            if (string.IsNullOrEmpty(input))
                return !IsRequired;
            if (IsEmail)
                return EmailIsValid(input);
            if (IsNumeric || IsDouble)
                return NumericIsValid(input);
            // A whole number is only parsed as a long, and Min and Max are not checked.
            if (IsNumber)
                return long.TryParse(input, out _);
            // For plain text Max is a length limit: with Max 5, "hello" passes and "hello!" fails.
            return Max <= 0 || input.Length <= Max;
        }
    }
}
