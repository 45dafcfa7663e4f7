using API_Interface.Geometry;

namespace Syleza.Api.CreationService
{
    /// <summary>
    /// This enum defines the main profile types
    /// </summary>
    public enum ProfileTypeID
    {
        /// <summary>
        /// Undefined profile
        /// </summary>
        Undefined = 0,
        /// <summary>
        /// I profile
        /// </summary>
        IProfile = 1,
        /// <summary>
        /// L profile
        /// </summary>
        LProfile = 2,
        /// <summary>
        /// Z profile
        /// </summary>
        ZProfile = 3,
        /// <summary>
        /// U profile
        /// </summary>
        UProfile = 4,
        /// <summary>
        /// Plate
        /// </summary>
        Plate = 5,
        /// <summary>
        /// Solid round profile
        /// </summary>
        RoundBar = 6,
        /// <summary>
        /// Round hollow profile
        /// </summary>
        RoundHollow = 7,
        /// <summary>
        /// Rectangular hollow profile
        /// </summary>
        RectHollow = 8,
        /// <summary>
        /// C profile
        /// </summary>
        CProfile = 9,
        /// <summary>
        /// T profile
        /// </summary>
        TProfile = 10,
        /// <summary>
        /// I profile with different flange widths
        /// </summary>
        IProfileUnequalFlange = 13,
        /// <summary>
        /// Flat solid rectangular profile
        /// </summary>
        Bar = 14,
        /// <summary>
        /// Solid square profile
        /// </summary>
        Square = 15,
        /// <summary>
        /// Linear element
        /// </summary>
        LinearElement = 100,
        /// <summary>
        /// Area element
        /// </summary>
        AreaElement = 101,
        /// <summary>
        /// Volume element
        /// </summary>
        VolumeElement = 102,
        /// <summary>
        /// Piece element
        /// </summary>
        PieceElement = 103
    }

    /// <summary>
    /// enum of the possible detailing types
    /// </summary>
    public enum DetailingType
    {
        /// <summary>
        /// Perform end cut
        /// </summary>
        ENDCUT = 1,
        /// <summary>
        /// Perform intersect cut
        /// </summary>
        INTERSECT = 2,
        /// <summary>
        /// Perform cut outs
        /// </summary>
        CUTOUT = 3,
        /// <summary>
        /// Perform nodge
        /// </summary>
        NODGE = 4,
        /// <summary>
        /// Perform adapt
        /// </summary>
        ADAPT = 5,
        /// <summary>
        /// Perform transportation extension
        /// </summary>
        EXTEND = 6,
        /// <summary>
        /// Perform move
        /// </summary>
        MOVE = 7,
        /// <summary>
        /// Perform mirror
        /// </summary>
        MIRROR = 8,
        /// <summary>
        /// Perform return
        /// </summary>
        RETOUR = 9,
        /// <summary>
        /// Perform union cut
        /// </summary>
        UNION = 10,
        /// <summary>
        /// Perform open bend
        /// </summary>
        BENDO = 11,
        /// <summary>
        /// Perform notched bend
        /// </summary>
        BENDN = 12,
        /// <summary>
        /// Perform cross section
        /// </summary>
        CRSSCTN = 13,
    }
    /// <summary>
    /// Interface to the profile creation service
    /// </summary>
    public interface IElementCreation
    {
        /// <summary>
        /// Create new linear profiles is based on added values for type of profile, its geometry and profile parameters.
        /// </summary>
        bool CreateLinearProfile();
    }
}
