using DalnoFen.Types;
using Newtonsoft.Json;
using Newtonsoft.Json.Serialization;

namespace DalnoFen.Interfaces.BriteNex
{
    /// <summary>
    /// Only the JsonObject settings apply here: no member is marked JsonProperty, so under OptIn
    /// none of these requirements are serialized, and IFormControl also ignores its Requirements
    /// property.
    /// </summary>
    [JsonObject(MemberSerialization.OptIn, ItemNullValueHandling = NullValueHandling.Ignore, NamingStrategyType = typeof(CamelCaseNamingStrategy))]
        public interface IInputRequirements
        {
            /// <summary>
            /// Gets or sets the type of the form.
            /// </summary>
            /// <value>The type of the form.</value>
            FormControlType FormType { get; set; }

            /// <summary>
            /// Gets or sets a value indicating whether this instance is double.
            /// </summary>
            /// <value><c>true</c> if this instance is double; otherwise, <c>false</c>.</value>
            bool IsDouble { get; set; }

            /// <summary>
            /// Gets or sets the max.
            /// </summary>
            /// <value>The max.</value>
            double Max { get; set; }

            /// <summary>
            /// Gets or sets the min.
            /// </summary>
            /// <value>The min.</value>
            double Min { get; set; }
            
            /// <summary>
            /// Gets or sets a value indicating whether this instance is email.
            /// </summary>
            /// <value><c>true</c> if this instance is email; otherwise, <c>false</c>.</value>
            bool IsEmail { get; set; }

            /// <summary>
            /// Gets or sets a value indicating whether this instance is number.
            /// </summary>
            /// <value><c>true</c> if this instance is number; otherwise, <c>false</c>.</value>
            bool IsNumber { get; set; }
            
            /// <summary>
            /// Gets or sets a value indicating whether this instance is numeric.
            /// </summary>
            /// <value><c>true</c> if this instance is numeric; otherwise, <c>false</c>.</value>
            bool IsNumeric { get; set; }

            /// <summary>
            /// Gets or sets a value indicating whether this instance is required.
            /// </summary>
            /// <value><c>true</c> if this instance is required; otherwise, <c>false</c>.</value>
            bool IsRequired { get; set; }

            /// <summary>
            /// Determines whether [is input valid] [the specified input].
            /// </summary>
            /// <param name="input">The input.</param>
            /// <returns><c>true</c> if [is input valid] [the specified input]; otherwise, <c>false</c>.</returns>
            bool InputIsValid(string input);

            /// <summary>
            /// Determines whether [is email valid] [the specified input].
            /// </summary>
            /// <param name="input">The input.</param>
            /// <returns><c>true</c> if [is email valid] [the specified input]; otherwise, <c>false</c>.</returns>
            bool EmailIsValid(string input);
            
            /// <summary>
            /// Determines whether [is image count valid] [the specified input].
            /// </summary>
            /// <param name="input">The input.</param>
            /// <returns><c>true</c> if [is image count valid] [the specified input]; otherwise, <c>false</c>.</returns>
            bool ImageCountIsValid(string input);

            /// <summary>
            /// Determines whether [is numeric valid] [the specified input].
            /// </summary>
            /// <param name="input">The input.</param>
            /// <returns><c>true</c> if [is numeric valid] [the specified input]; otherwise, <c>false</c>.</returns>
            bool NumericIsValid(string input);

            /// <summary>
            /// Determines whether [is options valid] [the specified input].
            /// </summary>
            /// <param name="input">The input.</param>
            /// <returns><c>true</c> if [is options valid] [the specified input]; otherwise, <c>false</c>.</returns>
            bool OptionsIsValid(string input);

            /// <summary>
            /// Determines whether [is textbox valid] [the specified input].
            /// </summary>
            /// <param name="input">The input.</param>
            /// <returns><c>true</c> if [is textbox valid] [the specified input]; otherwise, <c>false</c>.</returns>
            bool TextboxIsValid(string input);

        }
    }
