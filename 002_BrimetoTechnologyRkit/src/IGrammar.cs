/*
 * Defines the grammar contract: object definitions keyed by type name, plus an initialization
 * call.
 */
namespace Brimeto.Technology.Rkit {
  using System.Collections;

  public interface IGrammar {
    Hashtable Objects { get; }

    void Init();
  }
}
