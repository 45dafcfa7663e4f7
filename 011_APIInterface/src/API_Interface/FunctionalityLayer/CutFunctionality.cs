/*
 * Holds no state or behaviour; only an empty constructor is defined.
 */
using API_Interface.Geometry;

namespace API_Interface.FunctionalityLayer
{
    class CutFunctionality
    {
        public CutFunctionality() { }
    }
}
