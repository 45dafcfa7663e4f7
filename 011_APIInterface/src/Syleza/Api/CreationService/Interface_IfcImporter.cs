namespace Syleza.Api.CreationService
{
    /// <summary>
    /// enum of the Geometric types.
    /// </summary>
    public enum GeometricType
    {
        /// <summary>
        /// Undefined element
        /// </summary>
        Undefined = 0,  
        /// <summary>
        /// Represent a linear element
        /// </summary>
        Linear = 1,  
        /// <summary>
        /// Represent a area element
        /// </summary>
        Area = 2,
        /// <summary>
        /// Represent a volume element
        /// </summary>
        Volume = 3,  
        /// <summary>
        /// Represent a piece element
        /// </summary>
        Piece = 4  
    }

    /// <summary>
    /// Interface grade specified in IFC
    /// </summary>
    public interface IGrade
    {
        /// <summary>
        /// The Name of the grade
        /// </summary>
        string Name { get; } 
  
        /// <summary>
        /// The Density of the grade
        /// </summary>
        double Density { get; }  
    }

    //
    // Summary:
    //     View direction of the profile.
    public enum BmfViewType
    {
        //
        // Summary:
        //     Profile is viewed from its front plane.
        Plane = 0,
        //
        // Summary:
        //     Profile is viewed from its front and top planes.
        Dimetry = 1,
        //
        // Summary:
        //     Profile is viewed from its front, top and side planes.
        Isometry = 2
    }
}
