/*
 * Extension overloads that append two to six values to a StringBuilder by calling Append once per
 * argument, in order, so no concatenated temporary string is built.
 */
using System.Text;

namespace Brimeto.Remoting
{
	public static class StringBuilderExtensions
	{
		/// <summary>
		/// A null string argument appends nothing, as StringBuilder.Append does; the int overloads
		/// format the number through the builder's own Append(int).
		/// </summary>
		public static void Append(this StringBuilder @this, string a, string b)
		{
			@this.Append(a);
			@this.Append(b);
		}

		public static void Append(this StringBuilder @this, string a, int b)
		{
			@this.Append(a);
			@this.Append(b);
		}

		public static void Append(this StringBuilder @this, string a, string b, string c)
		{
			@this.Append(a);
			@this.Append(b);
			@this.Append(c);
		}

		public static void Append(this StringBuilder @this, string a, int b, string c)
		{
			@this.Append(a);
			@this.Append(b);
			@this.Append(c);
		}

		public static void Append(this StringBuilder @this, string a, string b, string c, string d)
		{
			@this.Append(a);
			@this.Append(b);
			@this.Append(c);
			@this.Append(d);
		}

		public static void Append(this StringBuilder @this, string a, string b, string c, string d, string e)
		{
			@this.Append(a);
			@this.Append(b);
			@this.Append(c);
			@this.Append(d);
			@this.Append(e);
		}

		public static void Append(this StringBuilder @this, string a, string b, string c, string d, string e, string f)
		{
			@this.Append(a);
			@this.Append(b);
			@this.Append(c);
			@this.Append(d);
			@this.Append(e);
			@this.Append(f);
		}
	}
}
