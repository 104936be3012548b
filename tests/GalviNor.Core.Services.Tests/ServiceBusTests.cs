/*
 * Tests that pass ServiceRequest objects straight to a ServiceBus built from the "serviceBus"
 * configuration section, with no HTTP host involved. They cover a generic method call, a parameter
 * sent as serialized JSON and an exception thrown by a service. They also cover the two ways a
 * missing section surfaces: ServiceBus throws from its constructor, while ServiceCommand reports
 * it in the result.
 */
using System;
using System.Collections.Generic;
using GalviNor.Core.Data;
using GalviNor.Core.Runtime;
using GalviNor.Core.Services;
using Xunit;

namespace GalviNor.Core.Services.Tests
{
    /// <summary>
    /// Test service registered in App.config as PairService.
    /// </summary>
    public class PairService
    {
        /// <summary>
        /// Being generic, this method needs the request to supply GenericParams to choose T.
        /// </summary>
        public T[] Pair<T>(T first, T second)
        {
            return new[] { first, second };
        }

        public int Fail(string message)
        {
            // Always throws, so tests can check that a service's exception is returned inside the
            // result.
            throw new InvalidOperationException(message);
        }
    }

    public class ServiceBusTests
    {
        [Fact]
        public void ExecuteCommand_CallsAGenericMethodWithTheGenericParams()
        {
            // GenericParams holds one parameter built from typeof(int) to close Pair<T>, and Args
            // are passed positionally as first and second.
            var request = new ServiceRequest
            {
                RequestID = "g1",
                ServiceName = "PairService",
                MethodName = "Pair",
                GenericParams = new List<Parameter> { Parameter.BuildParameter(typeof(int)) },
                Args = new List<object> { 1, 2 }
            };

            ServiceResult result = new ServiceBus("serviceBus").ExecuteCommand(request);

            Assert.Equal(new[] { 1, 2 }, result.Value);
            Assert.Equal("g1", result.RequestID);
        }

        [Fact]
        public void ExecuteCommand_DeserializesSerializedParamsToTheirType()
        {
            // The parameter's Value is a JSON string and SerializedValue is true, so the bus must
            // turn it into the named GetDataScalarArgs type before calling Script.
            var request = new ServiceRequest
            {
                ServiceName = "SqlDataScriptingService",
                MethodName = "Script",
                Params = new List<Parameter> { new Parameter { Name = "args", Type = "GalviNor.Core.Data.GetDataScalarArgs, GalviNor.Core.Data", Value = "{\"ViewName\":\"vwOrders\",\"Column\":{\"Name\":\"OrderId\"}}", SerializedValue = true } }
            };

            ServiceResult result = new ServiceBus("serviceBus").ExecuteCommand(request);

            Assert.Null(result.Exception);
            Assert.Contains("[vwOrders]", (string)result.Value);
        }

        [Fact]
        public void ExecuteCommand_ReturnsTheExceptionTheMethodThrew()
        {
            var request = new ServiceRequest { ServiceName = "PairService", MethodName = "Fail", Args = new List<object> { "no stock" } };

            ServiceResult result = new ServiceBus("serviceBus").ExecuteCommand(request);

            Assert.Null(result.Value);
            Assert.Equal("no stock", result.Exception.Message);
        }

        [Fact]
        public void ServiceBus_WithoutItsConfigurationSectionThrows()
        {
            // Assert.Throws needs the exact type, so the constructor must throw the base Exception
            // itself.
            Assert.Throws<Exception>(() => new ServiceBus("noSuchSection"));
        }

        [Fact]
        public void ServiceCommand_WithoutItsConfigurationSectionAnswersWithTheException()
        {
            var command = new ServiceCommand("noSuchSection");

            // The missing section must produce a result carrying an exception rather than an
            // exception thrown to the caller.
            ServiceResult result = command.ExecuteCommandServiceRequest(new ServiceRequest { ServiceName = "PairService", MethodName = "Pair" });

            Assert.NotNull(result.Exception);
        }
    }
}
