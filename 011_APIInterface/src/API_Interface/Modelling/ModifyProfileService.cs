/*
 * Profile-specific modify service that adds nothing of its own; every constructor argument goes
 * unchanged to ModifyService.
 */
using API_Interface.FunctionalityLayer;
using API_Interface.Geometry;

namespace API_Interface.Modelling
{
    public class ModifyProfileService : ModifyService
    {
        
        /// <summary>
        /// Job, plane, plane coordinate type and debug value are forwarded to the base in the same
        /// order.
        /// </summary>
        public ModifyProfileService(JobFunctionality _myJob,
                                     Plane3D _plane,
                                     CoordinateType _planeCoordinateType,
                                     int _dbg)
            : base(_myJob,
                   _plane,
                   _planeCoordinateType,
                   _dbg)
        {
            
        }
        
    }
}
