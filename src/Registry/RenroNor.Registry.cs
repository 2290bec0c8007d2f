using System;
using System.Collections;
using System.IO;
using System.Runtime;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Diagnostics.CodeAnalysis;
using System.Security.Permissions;
using System.Security.AccessControl;
using System.Threading;

namespace RenroNor.Registry {
  // *******************************
  // Constants, Delegates and Enums 
  // *******************************

  /// <summary>Describes how a key was created.</summary>
  [Serializable]
  public enum CreationDisposition {
    /// <summary>Newly created.</summary>
    New = 0x01, 
    /// <summary>An existing key simply opened.</summary> 
    Existing = 0x02
  }
  
  /// <summary>Reports the outcome of a search or regular expression pattern match.</summary>
  [Serializable]
  public enum MatchType {
    /// <summary>Match type definitely within a registry key name.</summary>
    Key,                      
    /// <summary>Match type definitely within a registry value name.</summary>
    Value,                    
    /// <summary>Match type may exist within data depending on registry value type.</summary> 
    /// <remarks><see cref='RegistryValueType.MultiString'/> is searched as is. 
    /// All other types, except <see cref='RegistryValueType.Dword'/>, 
    /// <see cref='RegistryValueType.DwordBigEndian'/>
    /// and <see cref='RegistryValueType.Qword'/> are searched as strings.</remarks>
    Data                      
  }

  /// <summary>Search filters applicable to key, value and data name matches.</summary>
  /// <remarks>Search filters and match types are reinforcing and always complementary.
  /// A complementary match is the result of a search in which both the 
  /// search filter and match type are selected.</remarks>
  [Serializable, Flags]
  public enum SearchFilters {
    /// <summary>Return key name matches.</summary>
    Key = 1,
    /// <summary>Return value name matches.</summary>
    Value = 2,
    /// <summary>Return data name matches.</summary>
    Data = 4
  }

  /// <summary>Defines the system key under which a given 
  /// registry key resides.</summary>
  /// <remarks>See Also:<seealso cref='RegistryKey.RootKey'/>
  /// </remarks>
  [Serializable]
  public enum RegistryRootKey {
    /// <summary>Computer/HKEY_CLASSES_ROOT.</summary>
    [SuppressMessage("Microsoft.Naming", 
      "CA1709:IdentifiersShouldBeCasedCorrectly", 
      MessageId = "ClassesRoot", 
      Justification = "Capitalization used to visually set apart abbreviation from 'ROOT'.")]
    ClassesRoot = unchecked((int)0x80000000), 
    /// <summary>Computer/HKEY_CURRENT_USER.</summary>
    [SuppressMessage("Microsoft.Naming", 
      "CA1709:IdentifiersShouldBeCasedCorrectly", 
      MessageId = "CurrentUser", 
      Justification = "Capitalization used to visually set apart abbreviation from 'USER'.")]
    CurrentUser = unchecked((int)0x80000001), 
    /// <summary>Computer/HKEY_LOCAL_MACHINE.</summary>
    LocalMachine = unchecked((int)0x80000002),
    /// <summary>Computer/HKEY_USERS.</summary>
    Users = unchecked((int)0x80000003),
    /// <summary>Computer/HKEY_PERFORMANCE_DATA</summary>
    PerformanceData = unchecked((int)0x80000004),
    /// <summary>Computer/HKEY_PERFORMACE_TEXT.</summary>
    PerformanceText = unchecked((int)0x80000050),
    /// <summary>Computer/HKEY_PERFORMANCE_NLSTEXT.</summary>
    [SuppressMessage("Microsoft.Naming", 
      "CA1709:IdentifiersShouldBeCasedCorrectly", 
      MessageId = "Nls", 
      Justification = "Specification documented in RegistrySDK.Help.")]
    PerformanceNlsText = unchecked((int)0x80000060),
    /// <summary>Computer/HKEY_CURRENT_CONFIG</summary>
    [SuppressMessage("Microsoft.Naming", 
      "CA1709:IdentifiersShouldBeCasedCorrectly", 
      MessageId = "CurrentConfig", 
      Justification = "Capitalization used to visually set apart abbreviation from 'CONFIG'.")]
    CurrentConfig = unchecked((int)0x80000005),
    /// <summary>Computer/HKEY_DYN_DATA.</summary>
    [SuppressMessage("Microsoft.Naming", 
      "CA1709:IdentifiersShouldBeCasedCorrectly", 
      MessageId = "DynData", 
      Justification = "Capitalization used to visually set apart abbreviation from 'Data'.")]
    DynData = unchecked((int)0x80000006)
  }

  /// <summary>Defines a set of valid data encodings applied to registry name-value pairs.</summary>
  /// <remarks>The following registry value types are supported.
  /// <para><b>None</b> No value type.</para>
  /// <para><see cref='RegistryValueType.String'/> Unicode nul terminated string.</para>
  /// <para><b>ExpandString</b> Unicode nul terminated string with unexpanded references to environment variables, e. g. "%PATH%".</para>
  /// <para><see cref='RegistryValueType.Binary'/> Free form collection of bits.</para>
  /// <para><b>Dword</b> 32-bit number.</para>
  /// <para><b>DwordBigEndian</b> 32-bit number, most significant byte first.</para>
  /// <para><b>Link</b> Symbolic link.</para>
  /// <para><see cref='RegistryValueType.MultiString'/> Multiple Unicode nul terminated strings.</para>
  /// <para><b>ResourceList</b> Resource list in resource map.</para>
  /// <para><b>FullResourceDescriptor</b> Resource list in hardware description.</para>
  /// <para><b>ResourceRequirementsList</b> Resource requirements list.</para>
  /// <para><b>Qword</b> 64-bit number.</para>
  /// </remarks>
  public enum RegistryValueType {
    // ***********************************
    // Note: Order below cannot be changed
    // ***********************************
    /// <summary>No value type.</summary>
    None,                   
    /// <summary>Unicode nul terminated string.</summary>
    String,                 
    /// <summary>Unicode nul terminated string with unexpanded references to environment variables, e. g. "%PATH%".</summary>
    ExpandedString,         
    /// <summary>Free form collection of bits.</summary>
    Binary,                 
    /// <summary>32-bit number.</summary>
    Dword,                  
    /// <summary>32-bit number, most significant byte first.</summary>
    DwordBigEndian,         
    /// <summary>Symbolic link.</summary>
    Link,                   
    /// <summary>Multiple Unicode nul terminated strings.</summary>
    MultiString,            
    /// <summary>Resource list in resource map.</summary>
    ResourceList,           
    /// <summary>Resource list in hardware description.</summary>
    FullResourceDescriptor, 
    /// <summary>Resource requirements list.</summary>
    ResourceRequirementsList, 
    /// <summary>64-bit number.</summary>
    Qword                     
  }

  /// <summary>Determines a repetitive watch behavior.</summary>
  /// <remarks> Note: Watch support is a forthcoming implementation.</remarks>
  [Serializable]
  [SuppressMessage("Microsoft.Design",
    "CA1027:MarkEnumsWithFlags")]
  public enum WatchState {
    /// <summary>Watch is not running.</summary>
    Unstarted = 0000, 
    /// <summary>Watch is temporarily disabled
    /// due to time counter watch type rollover and 
    /// reset to zero. Events will fire once 
    /// watch is again enabled.</summary>
    /// <remarks>Watch only.</remarks>
    [SuppressMessage("Microsoft.Design", 
      "CA1069:EnumsShouldNotHaveDuplicatedValues", 
      Justification = "Microsoft.Design:CA1027:MarkEnumsWithFlags guidelines " +
        "specifies this re-definition, 'Disabled = 0x0008'.")]
    [SuppressMessage("Microsoft.Usage",
      "CA2217:DoNotMarkEnumsWithFlags")]
    Disabled = 0x0008, 
    /// <summary>Watch is renewable and running.</summary>
    /// <remarks>Watch only.</remarks>
    Running = 0x0010,
    /// <summary>Watch is resumable and temporarily suspended via 
    /// <see cref='RegistryWatcher.Suspend'/> method.</summary>
    /// <remarks>Watch only.</remarks>
    Suspended = 0x0020, 
    /// <summary>Watch is permanently canceled via 
    /// <see cref='RegistryWatcher.Cancel'/> method.</summary>
    /// <remarks>Watch only.</remarks>
    Canceled = 0x0040, 
    /// <summary>Watch is terminated and once started cannot be re-started.</summary>
    /// <remarks>Watch only.</remarks>
    Terminated = 0x0080, 
    /// <summary>Watch is in the process of being re-started.</summary>
    /// <remarks>Watch only.</remarks>
    Restarting = 0x0100,
    /// <summary>Watch is fired.</summary>
    /// <remarks>Watch only. To return the watch to its previous state, 
    /// either call <see cref='RegistryWatcher.Start'/> 
    /// or <see cref='RegistryWatcher.Restart'/>, 
    /// but not both.</remarks>
    Fired = 0x0200
  }

  /// <summary>Specifies how a watch will fire and end.</summary>
  [Serializable]
  public enum WatchType {
    /// <summary>Watch indefinitely until cancelled. Repetitive. See also: <see cref="RegistryWatcher"/> and 
    /// <see cref="WatchState"/>.</summary>
    Indefinite = 0x0000, 
    /// <summary>One-shot watch; no support for repetitive renewal.</summary>
    OneShot = 0x0010,
    /// <summary>Watch expires in the specifed timespan interval. Repetitive. 
    /// See <see cref='RegistryWatcher.Expires'/> and 
    /// <see cref='RegistryWatcher.TimeSpan'/> properties.</summary>
    Timed = 0x0020
  }

  /// <summary>Indicates in what direction the outcome of a change resides.</summary>
  /// <remarks>Internal use only.</remarks>
  internal interface IComparable {
    /// <summary>
    /// Internal interface that hides System.IComparable inside this namespace, so a bare
    /// IComparable here means this type.
    /// </summary>
    int CompareTo(IComparable that);
  }
  
  /// <summary>Change watch filters.</summary>
  [Serializable, Flags]
  [SuppressMessage("Microsoft.Design", 
    "CA1714:FlagsEnumsShouldHavePluralNames")]
  public enum RegistryNotifyChangeFilters {
    /// <summary>Name change watch filter.</summary>
    Name = 0x01,
    /// <summary>Attribute change watch filter.</summary>
    Attributes = 0x02,
    /// <summary>Last set value change watch filter.</summary>
    LastSet = 0x04,
    /// <summary>Security change watch filter.</summary>
    Security = 0x08
  }

  /// <summary>Enumerates registry key strings (subkeys).</summary>
  public interface IKeyEnumerable : IEnumerable {
    /// <summary>
    /// Returns the strongly typed enumerator. A foreach over an IKeyEnumerable binds to this method
    /// instead of the non-generic IEnumerable.GetEnumerator.
    /// </summary>
    RegistryKeyEnumeratorEx GetEnumerator();
  }

  /// <summary>Change watch state and event notification.</summary>
  /// <remarks>Contains methods used in the implementation of a 
  /// <see cref="RegistryWatcher"/> watch timer.</remarks>
  public interface IWatchProvider {
    /// <summary>
    /// Returns an AutoResetEvent for the caller to wait on. The same event goes back into
    /// FindNextChange and FindCloseChange, and on failure the error text comes back through the out
    /// parameter.
    /// </summary>
    AutoResetEvent FindFirstChange(IntPtr hKey, bool watchSubTree, 
      RegistryNotifyChangeFilters filter, out string error);
    /// <summary>
    /// Rearms the wait on the same event and key with the same filter. The bool result reports
    /// whether rearming succeeded.
    /// </summary>
    bool FindNextChange(AutoResetEvent regEvent, IntPtr hKey, 
      bool watchSubTree, RegistryNotifyChangeFilters filter, out string error);
    /// <summary>
    /// Ends the change wait tied to the given event.
    /// </summary>
    bool FindCloseChange(AutoResetEvent regEvent);
  }

  /// <summary>Single registry change.</summary>
  /// <param name='sender'>A <c cref='RegistryKey'/> object.</param>
  /// <param name='e'>Event data object. See <see cref='RegistryChangedEventArgs'/>.</param>
  public delegate void RegistryChangedEventHandler(object sender, 
    RegistryChangedEventArgs e);

  /// <param name='sender'>A <c cref='RegistryKey'/> object.</param>
  /// <param name='e'>Event data object. See <see cref='RegistryCopyExceptionEventArgs'/>.</param>
  /// <summary>Delegate method to handle exceptions generated by the registry key copy method.</summary>
  public delegate void RegistryCopyExceptionEventHandler(object sender, 
    RegistryCopyExceptionEventArgs e);

  /// <param name='sender'>A <c cref='RegistryKey'/> object.</param>
  /// <param name='e'>Event data object. See <see cref='RegistryEventArgs'/>.</param>
  /// <summary>Delegate method to handle a registry key delete event.</summary>
  public delegate void RegistryDeleteEventHandler(object sender, RegistryEventArgs e);
 
  /// <summary>Delegate method to handle a registry key creation creation event.</summary>
  /// <param name='sender'>A <c cref='RegistryKey'/> object.</param>
  /// <param name='e'>Event data object. See <see cref='RegistryCreationDispositionEventArgs'/>.</param>
  public delegate void RegistryDispositionEventHandler(object sender, RegistryCreationDispositionEventArgs e);
  
  /// <param name='sender'>A <c cref='RegistryKey'/> object.</param>
  /// <param name='e'>Event data object. See <see cref='RegistryMatchEventArgs'/>.</param>
  /// <summary>Delegate method to handle a registry search or regular expression pattern match event.</summary>
  public delegate void RegistryMatchEventHandler(object sender, RegistryMatchEventArgs e);

  /// <param name='sender'>A <c cref='RegistryKey'/> object.</param>
  /// <param name='e'>Event data object. See <see cref='RegistrySearchEventArgs'/>.</param>
  /// <summary>Delegate method to handle registry search events.</summary>
  public delegate void RegistrySearchEventHandler(object sender, RegistrySearchEventArgs e);

  /// <param name='sender'>A <c cref='RegistryKey'/> object.</param>
  /// <param name='e'>Event data object. See <see cref='RegistryWatchTerminatedEventArgs'/>.</param>
  /// <summary>Delegate method to handle a watch terminated event.</summary>
  public delegate void RegistryWatchTerminatedEventHandler(object sender, 
    RegistryWatchTerminatedEventArgs e);

  /// <param name='sender'>A <c cref='RegistryWatcher'/> object.</param>
  /// <param name='e'>Event data object. See <see cref='WatcherStateChangedEventArgs'/>.</param>
  public delegate void WatcherStateChangedEventHandler(object sender, 
    WatcherStateChangedEventArgs e);
  // ******************************
  // End of Constants and Delegates 
  // ******************************
  // ***************
  // Structure Types
  // ***************

  [StructLayoutAttribute(LayoutKind.Sequential, Pack=4, CharSet=CharSet.Auto)]
  [SuppressMessage("Microsoft.Performance", 
    "CA1812:AvoidUninstantiatedInternalClasses", 
    Justification = "Binary blocked copy class. See RegistryKey.Pivot()")]
  internal struct NativeLuidAndAttributes {
    /// <summary>
    /// Field order and the Pack of 4 set the native layout, so the field order must stay as it is.
    /// </summary>
    public NativeLuid Luid;							// Privilege granted
    public int Attributes;							// Attributes of a privilege
  }

  /// <summary>
  /// Holds only the count field. Any privilege entries that follow it in native memory are reached
  /// outside this struct.
  /// </summary>
  [StructLayoutAttribute(LayoutKind.Sequential, Pack=4, CharSet=CharSet.Auto)]
  [SuppressMessage("Microsoft.Performance", 
    "CA1812:AvoidUninstantiatedInternalClasses", 
    Justification = "Binary blocked copy class. See RegistryKey.Pivot()")]
  internal struct NativeTokenPrivileges {
    public int PrivilegeCount; // Privilege count
  }

  /// <remarks>Struct to describe a value's name and data type used by RegEnumValue.
  /// Important: The underlying layout is mapped to the WinNT.h structure "_NVALENT", 
  /// and the marshalling and memory pinning calling conventions are critical 
  /// to the correct operation of the function. This may be best observed in whole view 
  /// since the native layout is somewhat irregular.
  /// <para>See Also: Windows NT Structure Type <c>VALENT</c> in <a href='ms-help://MS.VSCC.v80/MS.MSDN.v80/MS.WIN32.winfs_sdk.v80/fs/fs/valent.htm'>WinFS.Help</a>.</para>
  /// </remarks>
  [StructLayoutAttribute(LayoutKind.Sequential, Pack=4, CharSet=CharSet.Auto)]
  [SuppressMessage("Microsoft.Performance", 
    "CA1821:RemoveEmptyFinalizers", 
    Justification = "Binary blocked copy class. See RegistryKey.Pivot()")]
  [SuppressMessage("Microsoft.Performance", 
    "CA1812:AvoidUninstantiatedInternalClasses", 
    Justification = "Binary blocked copy class. See RegistryKey.Pivot()")]
  internal struct NativeValent {	
    /// <summary>
    /// LPTStr together with CharSet.Auto marshals this name as a Unicode or ANSI pointer depending
    /// on the platform.
    /// </summary>
    [MarshalAs(UnmanagedType.LPTStr)]
    public string ve_valuename;   // Name of a value items.
    /// <summary>
    /// The sequential order of these four fields is the native layout, so reordering them breaks
    /// marshalling.
    /// </summary>
    public int ve_valuelen;       // Size of value name.
    public IntPtr ve_valueptr;    
    public int ve_type;           // Data type of value items.
  }
  
  /// <summary>Determines the file format of a storage snapshot file.</summary>
  /// <remarks>Text is tab-delimited and XML represents a standard transform.</remarks>
  [Serializable]
  public enum OutputFile {
    /// <summary>Plain Unicode tab-delimited text file.</summary>
    Text, 
    /// <summary>Unicode plain text file in XML format.</summary>
    Xml
  }
}
namespace RenroNor.Runtime.InteropServices {
  // *********************************
  // Copy Direction Input/Output Flags
  // *********************************
  /// <summary>Specifies direction of copy to or from a pointer in unmanaged memory.</summary>
  /// <remarks>Internal use only.</remarks>
  [SuppressMessage("Microsoft.Design",
    "CA1028:EnumStorageShouldBeInt32")]
  internal enum CopyDirection  {
    /// <summary>Copy data from a pointer.</summary>
    FromPointer = 0,
    /// <summary>Copy data to a pointer.</summary>
    ToPointer = 1
  }
}
namespace RenroNor.Collections {
  /// <summary>
  /// Thread-safe wrapper that forwards every call to the wrapped list while holding that list's
  /// SyncRoot, so this wrapper and any caller locking the same root serialize with each other.
  /// </summary>
  [SuppressMessage("Microsoft.Performance",
    "CA1812:AvoidUninstantiatedInternalClasses", 
    Justification = "SyncStringList.  See StringList.Synchronized()")]
  [SuppressMessage("Microsoft.Design",
    "CA1061:DoNotHideBaseClassMethods", 
    MessageId = "RenroNor.Collections.SyncStringList.CopyTo(System.Array,System.Int32)", 
    Justification = "Overload and overlay of the hidden 'CopyTo'.")]
  internal class SyncStringList : StringList {
    private StringList _list;
    private object _root;
    /// <summary>
    /// Passing 16 to the base constructor only satisfies the base class; every member overridden
    /// here reads and writes the wrapped list instead.
    /// </summary>
    internal SyncStringList(StringList list) : base(16) {
      this._list = list;
      // The wrapped list's SyncRoot is captured once here, and every method locks on it, so the
      // wrapper shares its lock with that list.
      this._root = list.SyncRoot;
    }
    
    public override int Add(string element) {
      lock (_root) { return this._list.Add(element); }
    }
    
    public override bool Contains(object element) { 
      lock (_root) { return this._list.Contains(element); }
    }

    [SuppressMessage("Microsoft.Performance", 
      "CA1820:TestForEmptyStringsUsingStringLength")]
    public override bool Contains(string element) { 
      lock (_root) { return this._list.Contains(element); }
    }

    [SuppressMessage("Microsoft.Naming", 
      "CA1716:IdentifiersShouldNotMatchKeywords",
      Justification = "Method name replies on inheritance rules.")]
    public override StringList Clone() {
      lock (_root) { return this._list.Clone(); }
    }

    public override int[] IndexOfAll(string element) {
      lock (_root) { return this._list.IndexOfAll(element); }
    }

    public override int[] IndexOfAll(string element, int startIndex) {
      lock (_root) { return this._list.IndexOfAll(element, startIndex); }
    }

    [SuppressMessage("Microsoft.Naming",
      "CA1720:IdentifiersShouldNotContainTypeNames",
      MessageId = "int", 
      Justification = "Intentional.")]
    public override int IndexOf(string element) {
      lock (_root) { return _list.IndexOf(element); }
    }

    public override bool IsReadOnly {
      // Read without taking the lock, unlike the other getters.
      get { return this._list.IsReadOnly; }
    }
    
    public override bool IsFixedSize {
      // Read without taking the lock, unlike the other getters.
      get { return this._list.IsFixedSize; }
    }

    public override void Clear() {
      lock (this._root) { this._list.Clear(); }
    }

    public override void Insert(int index, string element) {
      lock (this._root) { this._list.Insert(index, element); }
    }

    public override void Remove(string element) {
      lock (this._root) { this._list.Remove(element); }
    }

    public override void RemoveAt(int index) {
      lock (this._root) { this._list.RemoveAt(index); }
    }

    public override void RemoveAll() {
      lock (this._root) { this._list.RemoveAll(); }
    }
    
    public override bool IsSynchronized {
      // Always true, so callers checking IsSynchronized treat this wrapper as locked, even though
      // some members read the wrapped list without the lock.
      get { return true; }
    }
    
    public override object SyncRoot { 
      // Returns the wrapped list's root rather than a separate object, so code that locks SyncRoot
      // for a multi-step operation blocks the other wrapper calls.
      get { return this._root; }
    }
    
    public override void CopyTo(Array dest, int index) {
      lock (this._root) { this._list.CopyTo(dest, index); }
    }
    
    public override int Capacity {
      get {
        lock (_root) { return this._list.Capacity; }
      }
      set {
        lock (this._root) { this._list.Capacity = value; }
      }
    }
    
    public override int Count {
      get {  
        lock (_root) { return this._list.Count; }
      }
    }
    
    [SuppressMessage("Microsoft.Naming", 
      "CA1720:IdentifiersShouldNotContainTypeNames",
      MessageId = "int", 
      Justification = "Intentional.")]
    public override string this[int index] {
      get {
        lock (_root) { return this._list[index]; }
      }
      
      set {
        lock (this._root) { this._list[index] = value; }
      }
    }     
    
    public override string[] ToArray() {        
      lock (_root) { return this._list.ToArray(); }
    }
    
    public override void TrimToSize() {
      lock (this._root) { this._list.TrimToSize(); }
    }
    
    public override void Sort() {
      lock (this._root) { this._list.Sort(); }
    }
    
    public override void Sort(IComparer comparer) {
      lock (this._root) { this._list.Sort(comparer); }
    }
    
    public override void Sort(int index, int length) {
      // This overload passes the wrapper itself as the comparer, so the sort calls back into
      // Compare below while the lock is held. C# locks are reentrant on the same thread, so that
      // nested lock on the same root does not deadlock.
      lock (this._root) { this._list.Sort(index, length, this); }
    }
    
    public override void Sort(int index, int length, IComparer comparer) {
      lock (this._root) { this._list.Sort(index, length, comparer); }
    }
    
    public override StringListEnumerator GetEnumerator() {
      // Only creating the enumerator is locked. Moving through it later happens outside the lock,
      // so a caller who needs a stable view has to lock SyncRoot for the whole loop.
      lock (this._root) { return this._list.GetEnumerator(); }
    }
    
    [SuppressMessage("Microsoft.Naming", 
      "CA1716:IdentifiersShouldNotMatchKeywords",
      MessageId="Return")]
    public override int Compare(string key1, string key2) {
      // Forwards to the wrapped list's Compare, which the sort at index and length relies on for
      // ordering.
      lock (_root) { return this._list.Compare(key1, key2); }
    }
  }  // End of SyncStringList class
}
