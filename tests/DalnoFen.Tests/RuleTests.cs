/*
 * Checks the text formats of the custom JSON converters, how adding to a mapping parents and
 * stamps items, and how a control's type and text mode give its name and input flag. It also
 * checks how visibility conditions are evaluated. VisibleAfter builds the inputs and the target
 * control for each condition case and returns the target's visibility after evaluation.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using DalnoFen.Interfaces.Results;
using DalnoFen.JsonConverter;
using DalnoFen.Models.BriteNex;
using DalnoFen.Models.Pris;
using DalnoFen.Models.Result;
using DalnoFen.Types;
using Newtonsoft.Json;
using Xunit;

namespace DalnoFen.Tests
{
    public class RuleTests
    {
        /// <summary>
        /// Each property carries one custom converter, so one object exercises all four.
        /// </summary>
        private class Holder
        {
            [JsonConverter(typeof(ColorJsonConverter))] public Color Color { get; set; }
            [JsonConverter(typeof(DateTimeJsonConverter))] public DateTimeOffset At { get; set; }
            [JsonConverter(typeof(DecimalConverter))] public double? Amount { get; set; }
            [JsonConverter(typeof(StringGuidConverter))] public Guid Key { get; set; }
        }

        [Fact]
        public void ConvertersWriteAndReadTheirWireFormats()
        {
            // Local time is used because the converter writes the sortable form without an offset,
            // and the value read back must equal it.
            var at = new DateTimeOffset(2026, 3, 1, 12, 30, 0, TimeSpan.Zero).ToLocalTime();
            var json = JsonConvert.SerializeObject(new Holder { Color = Color.FromArgb(128, 255, 0, 16), At = at, Key = Guid.Empty });
            // Alpha comes first: 128, 255, 0 and 16 give hex 80, FF, 00 and 10.
            Assert.Contains("\"#80FF0010\"", json);
            Assert.Contains("\"" + at.ToString("s") + "\"", json);

            // Amount is added as a string with a dot grouping thousands and a comma before the
            // decimals, so 1.234,5 reads as 1234.5.
            var back = JsonConvert.DeserializeObject<Holder>(json.Replace("}", ",\"Amount\":\"1.234,5\"}"));
            Assert.Equal(Color.FromArgb(128, 255, 0, 16), back.Color);
            Assert.Equal(at, back.At);
            Assert.Equal(1234.5, back.Amount);
            // Six hex digits give an opaque color with alpha 255; without the leading # the result
            // is Color.Empty.
            Assert.Equal(Color.FromArgb(255, 0, 255, 0), ColorJsonConverter.ConvertString("#00FF00"));
            Assert.Equal(Color.Empty, ColorJsonConverter.ConvertString("00FF00"));
            Assert.Null(JsonConvert.DeserializeObject<Holder>("{\"Amount\":null}").Amount);
            // A text that is not a GUID throws FormatException straight through deserialization.
            Assert.Throws<FormatException>(() => JsonConvert.DeserializeObject<Holder>("{\"Key\":\"kein-guid\"}"));
        }

        [Fact]
        public void ModificationHelperParentsNewItemsAndStampsTheOwner()
        {
            var mapping = new Mapping();
            // Stamped a day back, so the restamp on Add is surely later.
            var before = mapping.ModifiedAt = DateTimeOffset.Now.AddDays(-1);
            var table = new Table { Name = "Kopf" };
            mapping.Tables.Add(table);
            // Adding the table sets its Parent to the mapping and stamps the mapping.
            Assert.Same(mapping, table.Parent);
            Assert.True(mapping.ModifiedAt > before);

            var stamp = DateTimeOffset.Now.AddDays(1);
            table.ModifiedAt = stamp;
            // Stamping the child copies the same value to its parent.
            Assert.Equal(stamp, mapping.ModifiedAt);
        }

        [Theory]
        [InlineData(FormControlType.Textbox, TextboxMode.IsMailInput, "E-Mail", true)]
        [InlineData(FormControlType.Textbox, TextboxMode.IsNumeric, "Zahlenfeld", true)]
        [InlineData(FormControlType.Text, TextboxMode.IsSingleLine, "Beschreibungstext", false)]
        [InlineData(FormControlType.Camera, TextboxMode.IsSingleLine, "Foto", true)]
        public void TypeAndModeDecideNameAndInput(FormControlType type, TextboxMode mode, string name, bool isInput)
        {
            var control = new FormControl(type) { TextMode = mode };
            Assert.Equal(name, control.Name);
            Assert.Equal(isInput, control.IsInputField);
        }

        private static bool VisibleAfter(LinkTypeEnum link, TextboxMode mode, params (string source, OperatorTypeEnum op, string value)[] conditions)
        {
            var inputs = new List<IInputControl>();
            foreach (var (name, content) in new[] { ("a", "10"), ("b", "x") })
            {
                // Each input's parent has the text mode under test, which decides whether values
                // compare as numbers.
                var input = new InputControl { InputName = name, Parent = new FormControl(FormControlType.Textbox) { TextMode = mode } };
                // Input a holds 10 and input b holds x.
                input.Values.Add(new ResultValue { Content = content });
                inputs.Add(input);
            }
            var target = new FormControl(FormControlType.Textbox) { VisibilityCondition = new VisibilityCondition { IsVisible = true, Link = link } };
            foreach (var (source, op, value) in conditions)
                target.VisibilityCondition.Conditions.Add(new Condition { Source = source, Operator = op, Value = value });
            target.HandleVisibilityCondition(inputs, Guid.Empty, null);
            return target.IsVisible;
        }

        [Fact]
        public void VisibilityConditionsFollowLinkAndTextMode()
        {
            Assert.True(VisibleAfter(LinkTypeEnum.AND, TextboxMode.IsSingleLine, ("b", OperatorTypeEnum.EQUALS, "x")));
            // With AND, one false condition is enough to hide the target: b is x, not y.
            Assert.False(VisibleAfter(LinkTypeEnum.AND, TextboxMode.IsSingleLine, ("b", OperatorTypeEnum.EQUALS, "x"), ("b", OperatorTypeEnum.EQUALS, "y")));
            // With OR, one true condition is enough, whatever its position.
            Assert.True(VisibleAfter(LinkTypeEnum.OR, TextboxMode.IsSingleLine, ("b", OperatorTypeEnum.EQUALS, "y"), ("b", OperatorTypeEnum.EQUALS, "x")));
            // a condition on a field that is not among the inputs gives no result and changes nothing
            Assert.True(VisibleAfter(LinkTypeEnum.AND, TextboxMode.IsSingleLine, ("fehlt", OperatorTypeEnum.EQUALS, "x")));
            // numeric text mode compares as numbers: 10 > 9
            Assert.True(VisibleAfter(LinkTypeEnum.AND, TextboxMode.IsNumeric, ("a", OperatorTypeEnum.GREATER, "9")));
            // 10 has length 2, which is not greater than 2.
            Assert.False(VisibleAfter(LinkTypeEnum.AND, TextboxMode.IsNumeric, ("a", OperatorTypeEnum.LENGTHGREATER, "2")));
        }
    }
}
