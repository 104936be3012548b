/*
 * Tests for the runtime helpers: value casting, Parameter lists and their serialized form, the
 * named object container, reflection-driven construction and member calls, the type factory and
 * the exception wrapper. Several tests build a DbPaging from its type name, so they depend on its
 * constructor taking items per page first and current page second, as the positional case shows.
 * Parameter serialization changes the same Parameter in place, flipping SerializedValue and
 * replacing Value. Serialize and deserialize must therefore be called in that order on one object.
 */
using System;
using System.Collections.Generic;
using GalviNor.Core.Data;
using GalviNor.Core.Exceptions;
using GalviNor.Core.Runtime;
using GalviNor.Core.Serialization;
using Xunit;

namespace GalviNor.Core.Tests
{
    public class RuntimeTests
    {
        /// <summary>
        /// Minimal INameable, so ObjectContainer can key its entries by Name.
        /// </summary>
        class Named : INameable
        {
            public string Name { get; set; }
        }

        [Fact]
        public void Cast_MapsDbNullNullableEnumGuidAndTrimsStrings()
        {
            // DBNull maps to null even for a non-nullable target, so callers reading database
            // columns must handle a null result.
            Assert.Null(Convert.Cast(DBNull.Value, typeof(int)));
            Assert.Equal(5, Convert.Cast("5", typeof(int?)));
            // Enums are cast from their underlying number: 2 is expected to map to Descending.
            Assert.Equal(SortDirections.Descending, Convert.Cast(2, typeof(SortDirections)));
            Guid id = Guid.NewGuid();
            Assert.Equal(id.ToString(), Convert.Cast(id, typeof(string)));
            Assert.Equal(id, Convert.Cast(id, typeof(Guid?)));
            Assert.Equal(id, Convert.Cast(id.ToString(), typeof(Guid)));
            // Strings are trimmed, and a string that trims to nothing becomes null rather than an
            // empty string.
            Assert.Equal("ab", Convert.Cast("  ab ", typeof(string)));
            Assert.Null(Convert.Cast("   ", typeof(string)));
            // A non-numeric string for int throws FormatException instead of returning null,
            // unlike DBNull.
            Assert.Throws<FormatException>(() => Convert.Cast("x", typeof(int)));
        }

        [Fact]
        public void BuildObjectValues_TakesValuesInOrder()
        {
            var parameters = new List<Parameter>
            {
                new Parameter { Name = "orderId", Type = "System.Int32", Value = 7 },
                new Parameter { Name = "user", Type = "System.String", Value = "ana" }
            };

            // Values and types come out in list order, which is the order a positional constructor
            // or method call needs. Type strings such as System.Int32 resolve to the CLR types.
            Assert.Equal(new List<object> { 7, "ana" }, Parameter.BuildObjectValues(parameters));
            Assert.Null(Parameter.BuildObjectValues(null));
            Assert.Equal(new List<Type> { typeof(int), typeof(string) }, Parameter.BuildTypes(parameters));
        }

        [Fact]
        public void SerializeValues_AndDeserializeValues_RestoreTypedValue()
        {
            var parameter = new Parameter { Name = "paging", Type = typeof(DbPaging).AssemblyQualifiedName, Value = new DbPaging(10, 2) };
            var serializer = new JsonSerializer();

            Parameter.SerializeValues(new List<Parameter> { parameter }, serializer);
            // SerializedValue marks that Value now holds the serializer's text. DeserializeValues
            // uses Type to rebuild the DbPaging and clears the flag again.
            Assert.True(parameter.SerializedValue);
            Assert.IsType<string>(parameter.Value);

            Parameter.DeserializeValues(new List<Parameter> { parameter }, serializer);
            Assert.False(parameter.SerializedValue);
            Assert.Equal(2, ((DbPaging)parameter.Value).CurrentPage);

            // An empty Type is filled from the value's own type.
            var untyped = Parameter.SerializeValue(new Parameter { Name = "paging", Value = new DbPaging(10, 3) }, serializer);
            Assert.Equal(3, ((DbPaging)Parameter.DeserializeValue(untyped, serializer).Value).CurrentPage);

            // A Type name that cannot be resolved makes deserialization throw a plain Exception
            // whose message contains the phrase checked below.
            var bad = new Parameter { Name = "x", Type = "No.Such.Type, Nowhere", Value = "1" };
            var ex = Assert.Throws<Exception>(() => Parameter.DeserializeValue(bad, serializer));
            Assert.Contains("not a valid type", ex.Message);
        }

        [Fact]
        public void ObjectContainer_KeepsNamedObjectsInGroups()
        {
            var container = new ObjectContainer<Named>();
            container.SetObject(new Named { Name = "a" });
            var replacement = new Named { Name = "a" };
            container.SetObject(new Named { Name = "b" });
            // The replacement is set after b, yet GetFirst returns it and the count stays 2. A
            // same-name set therefore overwrites the first slot instead of appending.
            container.SetObject(replacement);

            // Same name replaces in place.
            Assert.Same(replacement, container.GetFirst());
            Assert.Equal(2, container.GetObjectContainerContent().Count);
            // A name that is only whitespace is refused.
            Assert.Throws<Exception>(() => container.SetObject(new Named { Name = " " }));

            // A group name opens a second group. Lookups in it see only its own members, and an
            // unknown group yields default rather than throwing.
            container.SetObject("farm", new Named { Name = "c" });
            Assert.Equal("c", container.GetObject("farm", "c").Name);
            Assert.Null(container.GetObject("farm", "a"));
            Assert.Equal(default(Named), container.GetFirst("missing"));
            // With two groups, calls without a group name throw.
            Assert.Throws<Exception>(() => container.GetObject("a"));
        }

        [Fact]
        public void Class_BuildsObjectWithNamedOrPositionalArguments()
        {
            var paging = new Class
            {
                Name = "paging",
                Type = "GalviNor.Core.Data.DbPaging, GalviNor.Core.Data",
                Parameters = new List<IParameter>
                {
                    new Parameter { Name = "currentPage", Type = "System.Int32", Value = "4" },
                    new Parameter { Name = "itemsPerPage", Type = "System.Int32", Value = "25" }
                }
            };

            // With a Class, arguments are matched to constructor parameters by name, so
            // currentPage 4 and itemsPerPage 25 land correctly whatever the constructor order. The
            // strings "4" and "25" are cast using each Parameter's Type.
            var named = (DbPaging)new RuntimeObject(paging).Object;
            Assert.Equal(25, named.ItemsPerPage);
            Assert.Equal(4, named.CurrentPage);

            // Positional arguments follow the Parameters order.
            var positional = (DbPaging)new RuntimeObject(paging.Type, paging.Arguments).Object;
            // Positional passing puts the first value, 4, into the first constructor parameter,
            // which is items per page. The values swap: ItemsPerPage is 4 and CurrentPage is 25.
            Assert.Equal(4, positional.ItemsPerPage);
            Assert.Equal(25, positional.CurrentPage);

            var unknown = new Dictionary<string, object> { { "pageSize", 1 } };
            // A name that matches no constructor parameter throws instead of being ignored.
            Assert.Throws<Exception>(() => new RuntimeObject(paging.Type, unknown));
        }

        [Fact]
        public void RuntimeObject_CallsMembersByNameAndTranslatesEnums()
        {
            var runtime = new RuntimeObject("GalviNor.Core.Data.DbPaging, GalviNor.Core.Data");

            // A property setter can be called as a method through its accessor name
            // set_ItemsPerPage, and GetPropertyValue then reads the same instance.
            runtime.InvokeMethod("set_ItemsPerPage", new object[] { 30 });

            Assert.Equal(30, runtime.GetPropertyValue("ItemsPerPage"));
            Assert.Equal(System.Data.ParameterDirection.InputOutput,
                RuntimeObject.EnumTranslate<ParameterDirection, System.Data.ParameterDirection>(ParameterDirection.InputOutput));
            // GetTypeFullName must include the assembly, since Type.GetType has to resolve it back
            // to DbPaging.
            Assert.Equal(typeof(DbPaging), Type.GetType(RuntimeObject.GetTypeFullName(new DbPaging())));
            // Wrapping an existing instance lets InvokeMethod call List<int>.GetRange(1, 2), which
            // returns the elements at indexes 1 and 2: {2, 3}.
            Assert.Equal(new List<int> { 2, 3 }, new RuntimeObject(new List<int> { 1, 2, 3 }).InvokeMethod("GetRange", new object[] { 1, 2 }));
        }

        class NotASerializer
        {
            /// <summary>
            /// Static counter shared across the process. It stays 0 only if the factory checks the
            /// type before calling this constructor.
            /// </summary>
            public static int Created;
            public NotASerializer() { Created++; }
        }

        [Fact]
        public void TypeFactory_RefusesATypeOfAnotherKindBeforeCreatingIt()
        {
            Assert.IsType<JsonSerializer>(TypeFactory.Create<ISerializer>(Default.JsonSerializer));
            Assert.Throws<InvalidCastException>(() => TypeFactory.Create<ISerializer>(typeof(NotASerializer).AssemblyQualifiedName));
            Assert.Equal(0, NotASerializer.Created);
        }

        [Fact]
        public void BaseException_CopiesTheInnerChain()
        {
            var error = new BaseException(new InvalidOperationException("outer", new ArgumentException("inner")));

            Assert.Equal("outer", error.Message);
            Assert.Equal("inner", error.InnerException.Message);
            // InnerMessages numbers each exception from the outermost inward with two digits, and
            // each line ends with CRLF.
            Assert.Equal("01 - outer\r\n02 - inner\r\n", error.InnerMessages);
        }
    }
}
