using System.IO;
using System.Collections.Generic;
using System;
using System.Linq;
namespace API_Interface.FunctionalityLayer
{

    /// <summary>
    /// Finds job folders by looking under each direct subfolder of FolderLocation for an imaboc.log
    /// whose path contains boc3db.
    /// </summary>
    public class JobLocationFunctionality
    {
        /// <summary>
        /// List of jobs that were found using the FolderLocation variable
        /// </summary>
        public List<string> ListofJobs;
        private string[] ListofFolders;
        private List<string> ValidJobLcations;
        private string[] SecondListofFolders;
        private string[] InternalValidJobLocation;

        /// <summary>
        /// Detects a valid inspector file location using the entries in FolderLocation
        /// </summary>
        public void GetListofJobs()
        {
            ListofJobs = new List<string>();
            // String.Replace returns a new string, so neither replaceString nor FolderLocation
            // changes; the raw FolderLocation is what gets searched.
            string replaceString = FolderLocation;
            replaceString.Replace("/", @"\");
            // Throws if FolderLocation does not exist, so a missing or placeholder location ends
            // the scan with an exception rather than an empty list.
            ListofFolders = Directory.GetDirectories(FolderLocation);
            for (int i = 0; i < ListofFolders.Length; i++)
            {
                // Recursive search of every subfolder; a large tree can take a long time, and an
                // unreadable subfolder throws.
                SecondListofFolders = Directory.GetFiles(ListofFolders[i], "imaboc.log", SearchOption.AllDirectories);
                for (int j = 0; j < SecondListofFolders.Length; j++)
                {
                    if (SecondListofFolders[j].Contains("boc3db"))
                    {
                        string ValidFileLocation = SecondListofFolders[j];
                        int IndexofString = ValidFileLocation.IndexOf("boc3db");
                        // Cuts off "boc3db" and the separator before it, so the job is the folder
                        // holding boc3db, e.g. "D:\Jobs\A\boc3db\imaboc.log" gives "D:\Jobs\A".
                        ValidFileLocation = ValidFileLocation.Substring(0, IndexofString-1);
                        ListofJobs.Add(ValidFileLocation);
                    }
                }
            }
            //Distinct out the ListofJobs
            ListofJobs = ListofJobs.Distinct().ToList();
        }
        /// <summary>
        /// Detects a valid inspector file location using the entries in FolderLocation
        /// </summary>
        public bool DetectAValidJob()
        {
            string replaceString = FolderLocation;
            replaceString.Replace("/", @"\");
            // Same scan as GetListofJobs, but the result goes to a private list and only its
            // emptiness is reported.
            ListofFolders = Directory.GetDirectories(replaceString);
            ValidJobLcations = new List<string>();
            for (int i = 0; i < ListofFolders.Length; i++)
            {
                InternalValidJobLocation = Directory.GetFiles(ListofFolders[i], "imaboc.log", SearchOption.AllDirectories);
                for (int j = 0; j < InternalValidJobLocation.Length; j++)
                {
                    if (InternalValidJobLocation[j].Contains("boc3db"))
                    {
                        string ValidFileLocation = InternalValidJobLocation[j];
                        int IndexofString = ValidFileLocation.IndexOf("boc3db");
                        ValidFileLocation = ValidFileLocation.Substring(0, IndexofString-1);
                        ValidJobLcations.Add(ValidFileLocation);
                    }
                }
            }
            // Several logs in one boc3db tree map to the same job folder, so duplicates are
            // removed.
            ValidJobLcations = ValidJobLcations.Distinct().ToList();
            //Check that there is more than 0 entries in the list.
            if (ValidJobLcations.Count == 0)
                return false;
            else
                return true;
        }
        /// <summary>
        /// The job location which shall be added 
        /// </summary>
        public string FolderLocation = "location";
    }
}
