/*
 * Holds a job's header data as private strings, each read and written through its own Get and Set
 * pair, plus the auto-properties FreeValues and Phases. Nothing in this class assigns Phases or
 * FreeValues, and the Free1 to Free5 fields are not linked to FreeValues. The constructor leaves
 * every field null; PopulateAttributes gives them values and overwrites whatever the setters
 * stored.
 */
using System.Collections.Generic;
using API_Interface.SearchLayer;
using API_Interface.FunctionalityLayer;
using API_Interface.FunctionalityLayer.StructuralConnections;
using Syleza.Steel.Api.Gateway;
using Physical_Wrapper.Storage;

namespace Syleza.Api.DOM
{
    public class Job
    {

        /// <summary>
        /// All fields start null and change only through their setters or PopulateAttributes; none
        /// is validated or trimmed.
        /// </summary>
        private string Customer;
        private string BuildObject;
        private string Site;
        private string Leader;
        /// <summary>
        /// Dates are kept as free text; nothing here parses them or checks that delivery follows
        /// start.
        /// </summary>
        private string Start_Date;
        private string Delivery_Date;
        private string Priming_Coat;
        private string Top_Coat;
        private string Galvinizing;
        private string Descaling;
        private string Material;
        /// <summary>
        /// Free1 to Free5 each have a matching _Value field; the pairs are set separately, so a
        /// name can exist without its value.
        /// </summary>
        private string Free1;
        private string Free1_Value;
        private string Free2;
        private string Free2_Value;
        private string Free3;
        private string Free3_Value;
        private string Free4;
        private string Free4_Value;
        private string Free5;
        private string Free5_Value;

        /// <summary>
        /// Getters return the stored reference as is, so an unset field reads as null.
        /// </summary>
        public string GetCustomer()
        {
            return Customer;
        }

        /// <summary>
        /// Setters store the argument unchanged, null included.
        /// </summary>
        public void SetCustomer(string mycustomer)
        {
            Customer = mycustomer;
        }

        public string GetBuildObject()
        {
            return BuildObject;
        }

        /// <summary>
        /// BuildObject and Site are plain text as well, with no link between them.
        /// </summary>
        public void SetBuildObject(string myBuildObject)
        {
            BuildObject = myBuildObject;
        }

        public string GetSite()
        {
            return Site;
        }

        public void SetSite(string mySite)
        {
            Site = mySite;
        }

        public string GetLeader()
        {
            return Leader;
        }

        public void SetLeader(string myvalue)
        {
            Leader = myvalue;
        }

        public string GetDelivery_Date()
        {
            return Delivery_Date;
        }

        public void SetDelivery_Date(string myvalue)
        {
            Delivery_Date = myvalue;
        }

        public string GetStart_Date()
        {
            return Start_Date;
        }

        public void SetStart_Date(string myvalue)
        {
            Start_Date = myvalue;
        }

        /// <summary>
        /// The coating, galvanizing, descaling and material setters follow the same plain
        /// assignment; no value list restricts them.
        /// </summary>
        public string GetPriming_Coat()
        {
            return Priming_Coat;
        }

        public void SetPriming_Coat(string myvalue)
        {
            Priming_Coat = myvalue;
        }

        public string GetTop_Coat()
        {
            return Top_Coat;
        }

        public void SetTop_Coat(string myvalue)
        {
            Top_Coat = myvalue;
        }

        public string GetGalvinizing()
        {
            return Galvinizing;
        }

        public void SetGalvinizing(string myvalue)
        {
            Galvinizing = myvalue;
        }

        public string GetDescaling()
        {
            return Descaling;
        }

        public void SetDescaling( string myvalue)
        {
            Descaling = myvalue;
        }

        public string GetMaterial()
        {
            return Material;
        }

        public void SetMaterial(string myvalue)
        {
            Material = myvalue;
        }

        /// <summary>
        /// Free accessor pairs are independent: setting Free1 does not clear or change Free1_Value.
        /// </summary>
        public string GetFree1()
        {
            return Free1;
        }

        public void SetFree1(string myvalue)
        {
            Free1 = myvalue;
        }

        public string GetFree1_Value()
        {
            return Free1_Value;
        }

        public void SetFree1_Value(string myvalue) 
        {
            Free1_Value = myvalue;
        }

        public string GetFree2()
        {
            return Free2;
        }

        public void SetFree2(string myvalue)
        {

            Free2 = myvalue;
        }

        public string GetFree2_Value()
        {
            return Free2_Value;
        }

        public void SetFree2_Value(string myvalue)
        {
            Free2_Value = myvalue;
        }


        /// <summary>
        /// Free3 to Free5 repeat the Free1 and Free2 pattern with their own fields.
        /// </summary>
        public string GetFree3()
        {
            return Free3;
        }

        public void SetFree3(string myvalue)
        {

            Free3 = myvalue;
        }

        public string GetFree3_Value()
        {
            return Free3_Value;
        }

        public void SetFree3_Value(string myvalue)
        {
            Free3_Value = myvalue;
        }

       
        public string GetFree4()
        {
            return Free4;
        }

        public void SetFree4(string myvalue)
        {

            Free4 = myvalue;
        }

        public string GetFree4_Value()
        {
            return Free4_Value;
        }

        public void SetFree4_Value(string myvalue)
        {
            Free4_Value = myvalue;
        }

      
        public string GetFree5()
        {
            return Free5;
        }

        public void SetFree5(string myvalue)
        {

            Free5 = myvalue;
        }

        public string GetFree5_Value()
        {
            return Free5_Value;
        }

        public void SetFree5_Value(string myvalue)
        {
            Free5_Value = myvalue;
        }

        /// <summary>
        /// Separate from the Free1 to Free5 fields; nothing in this class writes it, so it stays
        /// null unless a caller assigns it.
        /// </summary>
        public IDictionary<string, string> FreeValues { get; set; }

       

       

        public void ActivePhase()
        {
        }

        /// <summary>
        /// Only this class can assign Phases, and nothing in it does, so callers read null.
        /// </summary>
        public List<Phase> Phases { get; private set; }

        /// <summary>
        /// Fields stay null here; PopulateAttributes, reachable only from this assembly or derived
        /// types, fills them.
        /// </summary>
        public Job()
        {
        }

        

        /// <summary>
        /// Sets Customer to a fixed non-empty value and every other field to the empty string,
        /// replacing anything set earlier; call it before the Set methods if their values should
        /// survive.
        /// </summary>
        protected internal void PopulateAttributes()
        {
            this.Customer = "abc";
            this.BuildObject = "";
            this.Site = "";
            this.Leader = "";
            this.Start_Date = "";
            this.Delivery_Date = "";
            this.Priming_Coat = "";
            this.Top_Coat = "";
            this.Galvinizing = "";
            this.Descaling = "";
            this.Material = "";
            this.Free1 = "";
            this.Free1_Value = "";
            this.Free2 = "";
            this.Free2_Value = "";
            this.Free3 = "";
            this.Free3_Value = "";
            this.Free4 = "";
            this.Free4_Value = "";
            this.Free5 = "";
            this.Free5_Value = "";
            
        }
        public void Assign(Job that)
        {
        }

        public void ActivatePhase(Phase phase)
        {
           
        }


        /// <summary>
        /// No grid is created here, so it returns false.
        /// </summary>
        public bool CreateGrid(string gridName, string axesValues, string innerRadiusValues, string axesName, string rowValues, string rowName, string levelValues, string levelNames, int gridType, double xOffset, double yOffset)
        {
            return false;
        }



    }
}
