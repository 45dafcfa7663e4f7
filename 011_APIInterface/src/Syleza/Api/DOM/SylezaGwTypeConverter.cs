/*
 * Translates between GwObjectType values and integer element-type codes in two directions that are
 * not inverses. GetElementType collapses types into coarse groups, for example Profile, Plate,
 * Assembly and SteelPart all to 1, and returns -999 for types without a case. GetDomObjectType
 * maps its own distinct codes, such as 1001 for Plate, and returns Unknown for any code without a
 * case; SylezaGwObject applies it to the element's ElmTyp value.
 */
using Syleza.Api.DOM;

namespace Syleza.Api.DOM
{
    class SylezaGwTypeConverter
    {
        internal static int GetElementType(GwObjectType type)
        {
            // Starts at 0, but every path assigns it before the return.
            int returnValue = 0;
            switch (type)
            {
                case GwObjectType.Job://4;;
                     returnValue = 4;
                    break;

                // Round-trip example: Profile gives 1 and 1 converts back to Profile, while Plate
                // also gives 1 and therefore comes back as Profile.
                case GwObjectType.Profile://1;;
                     returnValue = 1;
                    break;

                case GwObjectType.Plate://1;;
                     returnValue = 1;
                    break;

                // Weld, Bolt and StructuralConnection share 2, and 2 converts back to Bolt; Weld's
                // own reverse code is 1002.
                case GwObjectType.Weld://2;;
                     returnValue = 2;
                    break;
                    

                case GwObjectType.Bolt://2;;
                     returnValue = 2;
                    break;
                   

                // Hole gives 3, which GetDomObjectType has no case for, so it comes back as
                // Unknown.
                case GwObjectType.Hole://3;;
                     returnValue = 3;
                    break;
                  

                case GwObjectType.StructuralConnection://2;;
                     returnValue = 2;
                    break;

                // Job and Phase both give 4, and 4 converts back to Job.
                case GwObjectType.Phase://4;;
                     returnValue = 4;
                    break;

                case GwObjectType.Assembly://1;;
                     returnValue = 1;
                    break;

                // Grid, Plane, GridEL and GridFA all give 6, which converts back to Grid.
                case GwObjectType.Grid://6;;
                     returnValue = 6;
                    break;
                 

                case GwObjectType.Plane://6;;
                     returnValue = 6;
                    break;

                // Node and the three design and fabrication types give 0, and 0 converts back to
                // Node.
                case GwObjectType.Node://0;;
                      returnValue = 0;
                    break;

                case GwObjectType.SteelPart://1;;
                     returnValue = 1;
                    break;

                case GwObjectType.DetailingStatus://5;;
                     returnValue = 5;
                    break;

                case GwObjectType.FabricationGeometryElement://0;;
                   returnValue = 0;
                    break;
                  

                case GwObjectType.DesignDataElement://0;;
                      returnValue = 0;
                    break;
                   

                case GwObjectType.DesignDataSet://0;;
                     returnValue = 0;
                    break;
                   
                // Point maps to 7 both ways; the only types that survive a round trip are Job,
                // Profile, Bolt, Grid, Node, DetailingStatus and Point.
                case GwObjectType.Point://7;;
                    returnValue = 7;
                    break;

                case GwObjectType.GridEL:
                    returnValue = 6;
                    break;
                case GwObjectType.GridFA:
                    returnValue = 6;
                    break;
                default:
                    // Any type without a case, Unknown among them, yields -999.
                    returnValue = -999;
                    break;
            }
            return returnValue;
        }

        internal static GwObjectType GetDomObjectType(int elmtype)
        {
            GwObjectType returnValue;
            // DesignDataElement and DesignDataSet have no code of their own here; 999 maps to
            // FabricationGeometryElement.
            switch (elmtype)
            {
                case 4://Job;
                     returnValue = GwObjectType.Job;
                    break;

                case 1://Profile;
                    returnValue = GwObjectType.Profile;
                    break;

                case 1001://Plate;
                     returnValue = GwObjectType.Plate;
                    break;

                case 2://Bolt;
                     returnValue = GwObjectType.Bolt;
                    break;

                case 1002://Weld;
                    returnValue = GwObjectType.Weld;
                    break;

                case 2002://Hole;
                     returnValue = GwObjectType.Hole;
                    break;

                case 3002://StructuralConnection;
                     returnValue = GwObjectType.StructuralConnection;
                    break;

                case 1003://Assembly;
                    returnValue = GwObjectType.Assembly;
                    break;

                // Phase has its own code 1004 in this direction, unlike its shared 4 above.
                case 1004://Phase;
                     returnValue = GwObjectType.Phase;
                    break;

                
                case 6://Grid;
                   returnValue = GwObjectType.Grid;
                    break;

               
                case 1006://Plane;
                      returnValue = GwObjectType.Plane;
                    break;


                case 0://Node;
                     returnValue = GwObjectType.Node;
                    break;

                case 1005://SteelPart;
                    returnValue = GwObjectType.SteelPart;
                    break;

                case 5://DetailingStatus;
                   returnValue = GwObjectType.DetailingStatus;
                    break;

                
                case 999://FabricationGeometryElement;
                   returnValue = GwObjectType.FabricationGeometryElement;
                    break;

               
                case 2006:
                    returnValue = GwObjectType.GridEL;
                    break;
                case 3006:
                    returnValue = GwObjectType.GridFA;
                    break;

                case 7:
                    returnValue = GwObjectType.Point;
                    break;
                default:
                     // Covers 3, -999 and any other code without a case, so feeding GetElementType
                     // results back in can yield Unknown.
                     returnValue = GwObjectType.Unknown;
                    break;
            }
            return returnValue;
            
        }

    }
}
