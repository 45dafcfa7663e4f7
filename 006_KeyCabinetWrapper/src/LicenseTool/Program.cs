/*
 * Reads a license and a command from the command line and builds a client from table strings plus
 * that license. One command prints the awaited validation's status, message and detailed status;
 * another writes the license into a message on standard error.
 */
using System;
using KeyCabinet;
using Microsoft.VisualBasic.CompilerServices;

namespace LicenseTool
{
	internal sealed class Program
	{
		[STAThread]
		public static void Main(string[] args)
		{
			// With fewer than two arguments, only the usage text is printed; any arguments after
			// the second are ignored.
			if (args.Length > 1)
			{
				var license = args[0];
				var command = args[1];
				var client = new KeyCabinetClient(Strings.StringTable.GetString0(), Strings.StringTable.GetString1(), Strings.StringTable.GetString2(), license, null, Strings.StringTable.GetString3(), 120);
				string text = command;
				// A false third argument makes this a binary, case-sensitive comparison, so a
				// command typed in different case falls to the final else.
				if (Operators.CompareString(text, Strings.StringTable.GetString4(), false) == 0)
				{
					var result = client.ValidateLicense().Result;
					Console.WriteLine(string.Format(Strings.StringTable.GetString6(), result.Status, result.Message, result.DetailedStatus));
				}
				else if (Operators.CompareString(text, Strings.StringTable.GetString5(), false) == 0)
				{
					Console.Error.WriteLine(string.Format(Strings.StringTable.GetString7(), license));
				}
				else
				{
					Console.Error.WriteLine(Strings.StringTable.GetString8());
				}
			}
			else
			{
				Console.Error.WriteLine(Strings.StringTable.GetString9());
			}
		}
	}
}
