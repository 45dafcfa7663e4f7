/*
 * Describes one phase with read-only header properties, five settable free-text properties and
 * three element lists. The header values are set only by PopulateAttributes, which fills fixed
 * literal values; the constructor leaves the strings null and PhaseNumber at 0.
 */
using System.Collections.Generic;
using Syleza.Api.DOM;

namespace Syleza.Api.DOM
{
    public class Phase
    {
        /// <summary>
        /// These backing lists are null until the matching property getter runs.
        /// </summary>
        List<SylezaGwObject> mySingleParts;
        List<SylezaGwObject> myAssemblyParts;
        List<SylezaGwObject> myConnections;

        public int PhaseNumber { get; private set; }


        public string PhaseName { get; private set; }


        public string Designer { get; private set; }


        public string StartDateText { get; private set; }


        public string EndDateText { get; private set; }


        public string BaseCoating { get; private set; }


        public string TopCoating { get; private set; }


        public string Galvanisation { get; private set; }


        public string Scalding { get; private set; }


        public string Material { get; private set; }

        #region free variable

        /// <summary>
        /// Unlike the header properties, the free values have public setters, and
        /// PopulateAttributes overwrites them too.
        /// </summary>
        public string FreeOne { get { return freeOne; } set { freeOne = value; } }
        private string freeOne;
        public string FreeTwo { get { return freeTwo; } set { freeTwo = value; } }
        private string freeTwo;
        public string FreeThree { get { return freeThree; } set { freeThree = value; } }
        private string freeThree;
        public string FreeFour { get { return freeFour; } set { freeFour = value; } }
        private string freeFour;
        public string FreeFive { get { return freeFive; } set { freeFive = value; } }
        private string freeFive;
        #endregion //free variable

        /// <summary>
        /// Each read calls the loader, which replaces the list with a new empty one, so items added
        /// through a returned IList are gone on the next read and two reads return different
        /// objects.
        /// </summary>
        public IList<SylezaGwObject> SingleParts
        {
            get
            {
                this.LoadSingleParts();
                return mySingleParts;
            }
        }



        public IList<SylezaGwObject> Assemblies
        {
            get
            {
                LoadAssemblies();
                return myAssemblyParts;
            }
        }

        /// <summary>
        /// Connections follows the same pattern through GetConnections.
        /// </summary>
        public IList<SylezaGwObject> Connections
        {
            get
            {
                GetConnections();
                return myConnections;
            }
        }

        public Phase()
        {
        }



        /// <summary>
        /// Fills every property, PhaseNumber included as 1, replacing values set earlier through
        /// the free setters.
        /// </summary>
        protected internal void PopulateAttributes()
        {
            
            PhaseNumber = 1;
            PhaseName = "my phase";
            Designer = "my Designer";
            StartDateText = "my start date";
            EndDateText = "DTDTEN";
            BaseCoating = "DTBCOA";
            TopCoating = "DTFCOA";
            Galvanisation = "DTGALV";
            Scalding = "DTSCAL";
            Material = "DTMAT";
            FreeOne = "DTFREA";
            FreeTwo = "DTFREB";
            FreeThree = "DTFREC";
            FreeFour = "DTFRED";
            FreeFive = "DTFREE";
        }



        /// <summary>
        /// Creates an empty list each time; no elements are loaded into it.
        /// </summary>
        void LoadSingleParts()
        {
            mySingleParts = new List<SylezaGwObject>();
        }

        void LoadAssemblies()
        {
            myAssemblyParts = new List<SylezaGwObject>();
        }

        void GetConnections()
        {
            myConnections = new List<SylezaGwObject>();
        }
    }
}
