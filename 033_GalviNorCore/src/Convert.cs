/*
 * Converts a loosely typed value, such as a field read from a data record, into a requested type,
 * and maps null or DBNull to null. Nullable targets are first reduced to their underlying type,
 * and string results are trimmed.
 */
using System;

namespace GalviNor.Core
{
    public class Convert
    {
        /// <summary>
        /// This flag is static, so it is shared by every caller in the process. While it is false,
        /// Cast returns null instead of a string that is empty after trimming.
        /// </summary>
        public static bool AllowEmptyStrings = false;

        public static object Cast(object value, Type type)
        {
            Type resultType = null;
            object resultObject = null;

            if (value == null || value == DBNull.Value)
            {
                resultObject = null;
            }
            else
            {
                // For an int? target the underlying int is used, because ChangeType cannot produce
                // a Nullable type.
                Type underlyingType = Nullable.GetUnderlyingType(type);

                if (underlyingType == null)
                    resultType = type;
                else
                    resultType = underlyingType;

                // Guids go through their text form, since ChangeType cannot convert to or from a
                // Guid; a List<string> is read from text as its items separated by ";".
                if (value is Guid || resultType == typeof(Guid))
                    resultObject = resultType == typeof(Guid) ? new Guid(value.ToString()) : System.Convert.ChangeType(value.ToString(), resultType, null);
                else if (value is string && resultType == typeof(System.Collections.Generic.List<string>))
                    resultObject = new System.Collections.Generic.List<string>(((string)value).Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries));
                else if (resultType.IsEnum)
                    resultObject = Enum.ToObject(resultType, value);
                else
                    resultObject = System.Convert.ChangeType(value, resultType, null);

                // Both converted and passed-through strings are trimmed, so " abc " comes back as
                // "abc".
                if (resultObject is string)
                {
                    resultObject = resultObject.ToString().Trim();

                    if (!AllowEmptyStrings)
                        if (resultObject.ToString().Trim() == "") resultObject = null;
                }
            }
            return resultObject;
        }
    }
}
