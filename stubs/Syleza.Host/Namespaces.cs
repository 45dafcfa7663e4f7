// Stand-ins for host API namespaces that 011_APIInterface imports but whose members it never
// calls: Syleza.Steel.Api.Gateway, Syleza.Core.Extensions.BoundingVolumes and
// Physical_Wrapper.Storage. One empty marker type each, so the namespaces exist.
namespace Syleza.Steel.Api.Gateway { public static partial class GatewayNamespace { } }
namespace Syleza.Core.Extensions.BoundingVolumes { public static partial class BoundingVolumesNamespace { } }
namespace Physical_Wrapper.Storage { public static partial class StorageNamespace { } }
