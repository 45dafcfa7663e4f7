// The namespace Syleza/Api/DOM/Job.cs imports; no type of it is used in the code.
namespace API_Interface.FunctionalityLayer.StructuralConnections
{
}
