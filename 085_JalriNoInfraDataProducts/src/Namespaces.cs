// Namespaces that ProductsWorkerRoleRepository names in using directives
// (an Azure worker-role runtime, a transient-fault library and a shared data folder that no
// package or folder here serves). It uses no type from them, so they hold none.
namespace JalriNo.Infra.Data.Shared { }
namespace Microsoft.Practices.TransientFaultHandling { }
namespace Microsoft.WindowsAzure.ServiceRuntime { }
