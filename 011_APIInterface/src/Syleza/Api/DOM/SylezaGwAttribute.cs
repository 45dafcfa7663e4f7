/*
 * Reads integer attributes of one model element by name or index. Names map to indexes through
 * myIntDict, which holds one entry, ElmTyp at index 3, and IntAtt fetches the value through
 * ProfileFunctionality. Only Profile elements are read; every other type prints a message and
 * gives 0. The constructor reads each mapped attribute once into myInt.
 */
using Syleza.Api.DOM;
using System;
using System.Collections.Generic;
namespace Syleza.Api.DOM
{
    public class SylezaGwAttribute
    {
        /// <summary>
        /// Initializes a new instance of the<see cref="SylezaGwAttribute"/> class
        /// </summary>
        /// <param name="ident">element Ident</param>
        /// <param name="otype">element type</param>
        public SylezaGwAttribute(int ident, GwObjectType otype)
        {
            currentIdent = ident;
            objectType = otype;
            // ObjectType keeps the enum as its int, while objectType keeps the enum itself for the
            // switch in IntAtt.
            ObjectType = (int)otype;
            // The map must exist before GetAllInt, which walks it.
            InitIntList();
            GetAllInt();
        }

        /// <summary>
        /// Gets or sets the ident
        /// </summary>
        public int Ident
        {
            get { return currentIdent; }
            private set
            {
                if (Ident != currentIdent)
                {
                    currentIdent = Ident;
                }
            }
        }
        /// <summary>
        /// Gets or sets the element type
        /// </summary>
        public int ObjectType { get; private set; }

        /// <summary>
        /// Gets or sets the type
        /// </summary>
        public int Type
        {
            get { 
                // Not cached: each read queries index 3 again through IntAtt.
                return GetAttribute("ElmTyp"); 
            }
        }


        public int IntAtt(int index)
        {
            int rValue;
            switch (objectType)
            {

                case GwObjectType.Profile:
                    // A new ProfileFunctionality is built per call; IntegerIndexValue is read only
                    // after GetIndexedIntegerValue has run for this ident and index.
                    API_Interface.FunctionalityLayer.ProfileFunctionality q3AccessFunc = new API_Interface.FunctionalityLayer.ProfileFunctionality(null);
                    q3AccessFunc.GetIndexedIntegerValue(currentIdent, index);
                    return q3AccessFunc.IntegerIndexValue;
            }
            Console.WriteLine(String.Format("Object type {0} is not valid ", objectType));
            return 0;
        }
        public int GetAttribute(string attributeName)
        {
            // Get the index of the attribute
            int index = GetIndexOfGwAttribute(attributeName);
            int intAttribute = IntAtt(index);
            return intAttribute;
        }
      
        public int GetIndexOfGwAttribute(string attributeName)
        {
            // The dictionary indexer throws KeyNotFoundException for any name not in the map.
            return myIntDict[attributeName];
        }

        private int currentIdent;
        GwObjectType objectType;

        private List<int> myInt = null;
        private Dictionary<string, int> myIntDict = null;
       
        public List<int> IntList
        {
            get {
                // Rebuilt when null or empty, so assigning an empty list through the setter makes
                // the next read query the attributes again.
                if (myInt == null || myInt.Count == 0)
                {
                    this.InitIntList();
                    this.GetAllInt();
                }
                return myInt;
            }
            set { myInt = value; }
        }

        private void InitIntList()
        {
            myIntDict = new Dictionary<string, int>();
            myIntDict.Add("ElmTyp", 3);

        }

        private void GetAllInt()
        {
            this.myInt = new List<int>();
            foreach (var item in myIntDict)
            {
                // Values are added in dictionary enumeration order, one per mapped name.
                int val = IntAtt((int)item.Value);
                this.myInt.Add(val);
            }
        }


    }
}
