using System;

namespace GalviNor.Core.Services.Host
{
    /// <summary>
    /// Stand-in for the remote forwarder service that 102_part's ForwarderWinWebServiceCommandClient
    /// calls (005's remote printing): this host runs the binary ServiceRequest on its own service bus.
    /// </summary>
    public class ForwarderWinWebServiceCommand : IForwarderWinWebServiceCommand
    {
        public byte[] ExecuteCommandBytes(byte[] messageBytes)
        {
            return new WebServiceCommandHandler().ExecuteCommand(messageBytes);
        }

        public byte[] ExecuteCommandBytesFromXml(byte[] messageBytes)
        {
            throw new NotSupportedException("This host answers ExecuteCommandBytes only.");
        }

        public byte[] ExecuteCommandBigBytesFromXml(byte[] messageBytes)
        {
            throw new NotSupportedException("This host answers ExecuteCommandBytes only.");
        }
    }
}
