using Syleza.Api.DOM;

namespace Syleza.Api.DOM
{
    /// <summary>
    /// Thin wrapper that delegates attribute reads to a SylezaGwAttribute built for the same ident
    /// and type.
    /// </summary>
    public class SylezaGwObject
    {
        private readonly SylezaGwAttribute BoGA = null;

        /// <summary>
        /// Initializes a new instance of the<see cref="SylezaGwObject"/> class
        /// </summary>
        /// <param name="ident">element Ident</param>
        /// <param name="otype">element type</param>
        public SylezaGwObject(int ident, GwObjectType otype)
        {
            this.currentIdent = ident; this.objectType = otype;
             // Building the attribute object already reads every attribute once, in its
             // constructor.
             this.BoGA = new SylezaGwAttribute(ident, otype);
        }

        private int currentIdent;
        private GwObjectType objectType;

        ///<summary>
        ///Gets or sets the ident
        ///</summary>
        public int Ident { get { return currentIdent; } }
        ///<summary>
        ///Gets or sets the element type
        ///</summary>
        public GwObjectType ObjectType { get {return SylezaGwTypeConverter.GetDomObjectType(this.BoGA.Type);   } }

        /// <summary>
        /// returns the object type
        /// </summary>
        public int Type { get { return this.BoGA.Type; } }


        /// <summary>
        /// Gets the attribute
        /// </summary>
        public int GetAttribute(string attributeName)
        {
            return BoGA.GetAttribute(attributeName);
        }

        public int IntAtt(int index)
        {
            return BoGA.IntAtt(index);
        }
    }
}
