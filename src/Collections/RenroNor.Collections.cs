/*
 * Declares an enumerator contract that yields strings directly, so reading Current needs no cast.
 */
using System.Runtime;
using System.Runtime.CompilerServices;
using System.Runtime.ConstrainedExecution;
using System.Diagnostics.CodeAnalysis;

namespace RenroNor.Collections {
    public interface IStringListEnumerator {
    string Current { get; }
    bool MoveNext();
    void Reset();
  }
}
