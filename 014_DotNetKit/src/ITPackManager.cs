/*
 * Declares one query that returns a list of additional search path strings.
 */
using System.Collections.Generic;

namespace DotNetKit;

public interface ITPackManager
{
    List<string> GetAdditionSearchPaths();
}
