/*
 * Exposes static operations on lists, strings, integer and double values and files, each of which
 * hands its arguments to one protected static CStore instance and returns that instance's result.
 * A derived class supplies the behaviour by overriding the protected abstract methods, and it must
 * assign internalCStore before any static method is called, or each call throws
 * NullReferenceException. Only GetSlcString and two GetRscString overloads do work of their own:
 * the first re-encodes the returned text and the others build a fixed-layout search key.
 */
using System.Collections.Generic;
using System.Text;

namespace Syleza.Core
{
    /// <summary>
    /// The protected constructor means only derived classes can create instances, while callers use
    /// the static members, which act on whatever instance is stored in internalCStore.
    /// </summary>
    public abstract class CStore
    {
        /// <summary>
        /// One value is shared by every static member, so assigning a new instance redirects all
        /// later calls made through this class.
        /// </summary>
        protected static CStore internalCStore;
        protected CStore()
        {
        }

        protected abstract List<string> internalGetSlcList(int usnr, int ustp, string region);
        public static List<string> GetSlcList(int usnr, int ustp, string region)
        {
            return internalCStore.internalGetSlcList(usnr, ustp, region);
        }

        protected abstract string internalGetSlcString(int usnr, int ustp, int region, int index);
        public static string GetSlcString(int usnr, int ustp, int region, int index)
        {
            // The abstract method's string is passed unchanged to GetBytes, so a null result makes
            // GetBytes throw ArgumentNullException.
            var s = internalCStore.internalGetSlcString(usnr, ustp, region, index);
            // The text is turned into bytes with Encoding.Default and those bytes are read back as
            // UTF-8. Characters that each carry one UTF-8 byte under the default encoding
            // therefore come back as the decoded characters. When the default encoding is itself
            // UTF-8, valid text passes through unchanged.
            var bytes = Encoding.Default.GetBytes(s);
            string result = Encoding.UTF8.GetString(bytes);
            return result;
        }

        protected abstract int internalImportInt(List<int> Ivals);
        public static int ImportInt(List<int> Ivals)
        {
            return internalCStore.internalImportInt(Ivals);
        }

        protected abstract List<int> internalExportInt(int cstid);
        public static List<int> ExportInt(int cstid)
        {
            return internalCStore.internalExportInt(cstid);
        }

        protected abstract int internalImportDble(List<double> Dvals);
        public static int ImportDble(List<double> Dvals)
        {
            return internalCStore.internalImportDble(Dvals);
        }

        protected abstract List<double> internalExportDble(int cstid);
        public static List<double> ExportDble(int cstid)
        {
            return internalCStore.internalExportDble(cstid);
        }

        protected abstract int internalGetSlcIndexOfString(int usnr, int ustp, int region, string searchtext, int casesensitive);
        public static int GetSlcIndexOfString(int usnr, int ustp, int region, string searchtext, int casesensitive)
        {
            return internalCStore.internalGetSlcIndexOfString(usnr, ustp, region, searchtext, casesensitive);
        }

        protected abstract string internalGetRscString(string searchKey);
        public static string GetRscString(string searchKey)
        {
            return internalCStore.internalGetRscString(searchKey);
        }
        public static string GetRscString(int nr, int tp, string key123, int sb, int nb)
        {
            // Fields are joined by single spaces, and key123 is right-padded to 16 characters. For
            // example, nr 1, tp 2, key123 "AB", sb 0 and nb 3 give "1 2 AB", then 14 spaces, then
            // " 0 3". PadRight never shortens a longer key, and a null key123 throws.
            string searchKey = nr.ToString() + " " + tp.ToString() + " " + key123.PadRight(16) + " " + sb.ToString() + " " + nb.ToString();
            return internalCStore.internalGetRscString(searchKey);
        }
        public static string GetRscString(int nr, int tp, string key1, string key2, string key3, int sb, int nb)
        {
            // The key text is built from three padded fields of widths 4, 4 and 8, separated by
            // spaces, so this middle part is at least 18 characters wide, unlike the single
            // 16-character field of the other overload.
            string searchKey = nr.ToString() + " " + tp.ToString() + " " + key1.PadRight(4) + " " + key2.PadRight(4) + " " + key3.PadRight(8) + " " + sb.ToString() + " " + nb.ToString();
            return internalCStore.internalGetRscString(searchKey);
        }

        protected abstract void internalSetRscString(string searchKey, string value);
        public static void SetRscString(string searchKey, string value)
        {
            internalCStore.internalSetRscString(searchKey, value);
        }

        protected abstract int internalImportTxt(List<string> Texts);
        public static int ImportTxt(List<string> Texts)
        {
            return internalCStore.internalImportTxt(Texts);
        }

        protected abstract List<string> internalExportTxt(int cid);
        public static List<string> ExportTxt(int cid)
        {
            return internalCStore.internalExportTxt(cid);
        }

        protected abstract int internalExecuteDiCall(int ianz, string execCommand);
        public static int ExecuteDiCall(int ianz, string execCommand)
        {
            return internalCStore.internalExecuteDiCall(ianz, execCommand);
        }

        protected abstract int internalExecuteCallbackList(int ianz, string execCommand);
        public static int ExecuteCallbackList(int ianz, string execCommand)
        {
            return internalCStore.internalExecuteCallbackList(ianz, execCommand);
        }

        /// <summary>
        /// The file methods, this one through FreeCst, return whatever integer the instance
        /// produces; no result is checked or converted here.
        /// </summary>
        protected abstract int internalReadAscCst(int itp, int nbytes, string filename);
        public static int ReadAscCst(int itp, int nbytes, string filename)
        {
            return internalCStore.internalReadAscCst(itp, nbytes, filename);
        }

        protected abstract int internalReadCst(string filename);
        public static int ReadCst(string filename)
        {
            return internalCStore.internalReadCst(filename);
        }

        protected abstract int internalWriteCst(int cst, int ityp, string filename);
        public static int WriteCst(int cst, int ityp, string filename)
        {
            return internalCStore.internalWriteCst(cst, ityp, filename);
        }

        protected abstract int internalFreeCst(int id);
        public static int FreeCst(int id)
        {
            return internalCStore.internalFreeCst(id);
        }

        /// <summary>
        /// GetId, DelUserId, GetUserId and SetUserId likewise only forward to the instance, so the
        /// meaning of their arguments and results comes entirely from the derived class.
        /// </summary>
        protected abstract int internalGetId(int usnr, int ustp);

        public static int GetId(int usnr, int ustp)
        {
            return internalCStore.internalGetId(usnr, ustp);
        }

        protected abstract int internalDelUserId(int cstid);
        public static int DelUserId(int cstid)
        {
            return internalCStore.internalDelUserId(cstid);
        }

        protected abstract List<int> internalGetUserId(int cstid);
        public static List<int> GetUserId(int cstid)
        {
            return internalCStore.internalGetUserId(cstid);
        }

        protected abstract int internalSetUserId(int id, int usnr, int ustp);
        public static int SetUserId(int id, int usnr, int ustp)
        {
            return internalCStore.internalSetUserId(id, usnr, ustp);
        }
    }
}
