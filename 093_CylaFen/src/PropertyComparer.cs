using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;

/// <summary>
/// Compares two objects by the value of a single property, which may be a dotted path such as
/// "A.B", so LINQ operators like Distinct can work on that key.
/// </summary>
public class PropertyComparer<T> : IEqualityComparer<T> {
    private PropertyInfo _PropertyInfo;
    private string _PropertyFullName;

    /// <summary>
    /// Creates a new property comparer for the given property name.
    /// </summary>
    /// <exception cref="ArgumentException">Property doesn't belong to the given type or doesn't exist.</exception>
    /// <param name="propertyName">Property name evaluated in this comparer.</param>
    public PropertyComparer(string propertyName) {
        // store the property info of this property and ensure it exists
        _PropertyInfo = (PropertyInfo)GetProperty(typeof(T), propertyName);

        // A dotted path is accepted only when every segment resolves to a public instance
        // property; otherwise GetProperty returns null and construction fails here.
        if (_PropertyInfo != null) {
            // save the name as we'll use it later
            _PropertyFullName = propertyName;
        } else {
            throw new ArgumentException(string.Format("{0} is not a property of type {1}.", propertyName, typeof(T)));
        }
    }

    public bool Equals(T x, T y) {
        object xValue = GetPropertyValue(x, _PropertyFullName);
        object yValue = GetPropertyValue(y, _PropertyFullName);

        // Two null values count as equal, and a null never equals a non-null value.
        if (xValue == null) {
            return yValue == null;
        }

        return xValue.Equals(yValue);
    }

    public int GetHashCode(T obj) {
        object propertyValue = GetPropertyValue(obj, _PropertyFullName);


        // Null maps to hash 0, which keeps the hash consistent with Equals treating two nulls as
        // equal.
        if (propertyValue == null) {
            return 0;
        } 

        return propertyValue.GetHashCode();
    }

    public object GetProperty(Type obj, string propertyName) {
        PropertyInfo propertyInfo = null;
        // Walks the path one segment at a time, with each segment looked up on the type of the
        // previous one. Once a segment is missing, every later segment yields null.
        propertyName.Split('.').Select(s => {
            propertyInfo = obj == null ? null : obj.GetProperty(s,
            BindingFlags.Public | BindingFlags.GetProperty |
            BindingFlags.Instance);
            obj = propertyInfo == null ? null : propertyInfo.PropertyType;
            return s;
        }).ToArray();


        return propertyInfo;
    }

    public object GetPropertyValue(object obj, string propertyName) {
        // Each segment is resolved on the runtime type of the current value rather than on T, so
        // derived-type properties are found; ToArray again forces the walk.
        propertyName.Split('.').Select(s => {
            obj = obj == null ? null : obj.GetType().GetProperty(s).GetValue(obj, null);
            return s;
        }).ToArray();
        return obj;
    }
}
