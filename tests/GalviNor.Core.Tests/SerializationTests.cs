/*
 * Tests for the JSON and binary serializers, run against a service request and result built the
 * same way each time. BuildRequest and BuildResult produce the objects. AssertRequest and
 * AssertResult check the fields that must survive a round trip, including a DateTime parameter, a
 * parameter direction and a two-level exception chain. The default type-name constants are also
 * checked to create working serializers and an encoder through TypeFactory.
 */
using System;
using System.Collections.Generic;
using GalviNor.Core.Data;
using GalviNor.Core.Exceptions;
using GalviNor.Core.Runtime;
using GalviNor.Core.Serialization;
using GalviNor.Core.Services;
using GalviNor.Core.Text;
using Xunit;

namespace GalviNor.Core.Tests
{
    public class SerializationTests
    {
        static ServiceRequest BuildRequest()
        {
            return new ServiceRequest
            {
                Session = new ServiceSession { SessionId = "s1", UserId = "u1", Culture = "es-CO" },
                RequestID = "r-1",
                ServiceName = "Sales",
                MethodName = "GetOrders",
                SerializerType = Default.JsonSerializer,
                Params = new List<Parameter>
                {
                    new Parameter { Name = "from", Type = "System.DateTime", Value = new DateTime(2024, 5, 1, 8, 30, 0) },
                    new Parameter { Name = "farms", Type = "System.String", Value = "F1,F2", Direction = ParameterDirection.InputOutput }
                }
            };
        }

        static ServiceResult BuildResult()
        {
            // The result takes identifying fields such as RequestID and MethodName from the
            // request passed to its constructor, and AssertResult checks them after the round
            // trip.
            return new ServiceResult(BuildRequest())
            {
                Value = new DateTime(2024, 5, 2),
                Exception = new BaseException(new Exception("failed", new Exception("timeout")))
            };
        }

        static void AssertRequest(ServiceRequest request)
        {
            // FullName joins the session id, NOSYSTEMCLIENT and the service name with @ for this
            // request, so SessionId and ServiceName must both survive deserialization.
            Assert.Equal("s1@NOSYSTEMCLIENT@Sales", request.FullName);
            Assert.Equal("es-CO", request.Session.Culture);
            Assert.Equal(2, request.Params.Count);
            Assert.Equal(new DateTime(2024, 5, 1, 8, 30, 0), request.Params[0].Value);
            Assert.Equal(ParameterDirection.InputOutput, request.Params[1].Direction);
            // Args mirrors Params by position, so index 1 is the farms value.
            Assert.Equal("F1,F2", request.Args[1]);
        }

        static void AssertResult(ServiceResult result)
        {
            Assert.Equal("r-1", result.RequestID);
            Assert.Equal("GetOrders", result.MethodName);
            Assert.Equal(new DateTime(2024, 5, 2), result.Value);
            // Only the inner message is checked, so the whole wrapped chain must survive
            // serialization, not just the top message.
            Assert.Equal("timeout", result.Exception.InnerException.Message);
        }

        [Fact]
        public void Default_TypeNamesCreateSerializersAndEncoder()
        {
            Assert.IsType<JsonSerializer>(TypeFactory.Create<ISerializer>(Default.JsonSerializer));
            Assert.IsType<BinarySerializer>(TypeFactory.Create<ISerializer>(Default.BinarySerializer));
            IEncoding encoding = TypeFactory.Create<IEncoding>(Default.Encoder);
            // The encoder must round trip non-ASCII text such as ñ.
            Assert.Equal("año", encoding.Decode(encoding.Encode("año")));
        }

        [Fact]
        public void Json_RoundTripsRequestAndResult()
        {
            var serializer = new JsonSerializer();

            AssertRequest(serializer.Deserialize<ServiceRequest>(serializer.Serialize(BuildRequest())));
            // A ServiceResult's ToString output is used as the JSON text here, so Deserialize is
            // expected to accept it.
            AssertResult((ServiceResult)serializer.Deserialize(BuildResult().ToString(), typeof(ServiceResult)));
            // Null input deserializes to null instead of throwing.
            Assert.Null(serializer.Deserialize<ServiceRequest>(null));
        }

        [Fact]
        public void Binary_RoundTripsRequestAndResult()
        {
            var serializer = new BinarySerializer();

            AssertRequest(serializer.Deserialize<ServiceRequest>(serializer.Serialize(BuildRequest())));
            AssertResult((ServiceResult)serializer.Deserialize(serializer.Serialize(BuildResult()), typeof(ServiceResult)));
        }

        [Fact]
        public void Binary_RoundTripsNestedObjectsListsAndDictionaries()
        {
            var serializer = new BinarySerializer();
            var request = BuildRequest();
            // These parameters have no Type set, so the binary format must carry enough type data
            // to rebuild a DbPaging, a List<int> and a Dictionary<string, int>. They sit at
            // indexes 2 to 4, after the two parameters from BuildRequest.
            request.Params.Add(new Parameter { Name = "paging", Value = new DbPaging(20, 3) });
            request.Params.Add(new Parameter { Name = "ids", Value = new List<int> { 4, 5 } });
            request.Params.Add(new Parameter { Name = "boxes", Value = new Dictionary<string, int> { { "F1", 10 }, { "F2", 0 } } });

            var copy = serializer.Deserialize<ServiceRequest>(serializer.Serialize(request));

            Assert.Equal(3, ((DbPaging)copy.Params[2].Value).CurrentPage);
            Assert.Equal(new List<int> { 4, 5 }, copy.Params[3].Value);
            Assert.Equal(new Dictionary<string, int> { { "F1", 10 }, { "F2", 0 } }, copy.Params[4].Value);
        }

        [Fact]
        public void ExcludedType_IsRefused()
        {
            // excludingTypes is a public field, and listing a type in it makes Serialize throw for
            // that type.
            var serializer = new JsonSerializer { excludingTypes = new[] { typeof(DbPaging) } };

            Assert.Throws<Exception>(() => serializer.Serialize(new DbPaging()));
        }
    }
}
