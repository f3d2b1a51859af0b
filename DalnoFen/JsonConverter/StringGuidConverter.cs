/*
 * Writes a Guid as its string form and reads it back, turning a null string into Guid.Empty.
 */
using DalnoFen.Models;
using System;

namespace DalnoFen.JsonConverter
{
    public class StringGuidConverter : TypeChangeJsonConverter<Guid, string>
    {
        protected override string Convert(Guid value)
        {
            return value.ToString();
        }

        protected override Guid Convert(string value)
        {
            return value == null ? Guid.Empty : new Guid(value);
        }
    }
}
