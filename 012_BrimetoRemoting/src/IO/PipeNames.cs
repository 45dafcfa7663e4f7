/*
 * Derives the kernel object names for a service from its base name by suffix, so "svc" gives
 * "svc$P" for the pipe; client and server must use these same rules.
 */
namespace Brimeto.Remoting.IO
{
		internal static class PipeNames
		{
				public static string GetPipeName( string name )
				{
						return name + "$P";
				}

				public static string GetNewConnectionWaitHandleName( string name )
				{
						return name + "$S";
				}

				public static string GetClientAccessSemaphoreName( string name )
				{
						return name + "$C";
				}

				public static string GetBufferSignalSemaphoreName( string name, char variant )
				{
						return $"{name}#{variant}";
				}
		}
}
