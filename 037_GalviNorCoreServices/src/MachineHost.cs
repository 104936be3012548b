/*
 * Declares MachineHost, an empty class with no members or behavior.
 */
namespace GalviNor.Core.Services
{
	public class MachineHost
	{		
	}
}
