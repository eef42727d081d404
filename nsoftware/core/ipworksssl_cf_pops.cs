/*
 * Declares internal callback interfaces, two public enums, and plain structs that hold raw
 * pointers, with no method bodies. The pointer structs form a chain: NodeTable keeps an array of
 * NodeEntry pointers, each NodeEntry keeps ItemRef pointers, each ItemRef points to an Entry, and
 * each Entry points to its EntryData. ContextState holds its own array of Entry pointers beside
 * handle and id arrays. Because these are structs, copying one copies its pointers, so copies
 * share the same memory.
 */
namespace nsoftware
{
namespace core
{
    /// <summary>
    /// Implementers must supply all eight members, since C# picks an overload by its argument list;
    /// the long, byte[] and bool overload is the only one here that carries raw bytes.
    /// </summary>
    internal interface IRecordHandler
    {
        void Handle(nsoftware.core.j2cs.ips62c24a name, int index, nsoftware.core.j2cs.ips62c24a value);
        
        void Handle();
        
        void Handle(int index, nsoftware.core.j2cs.ips62c24a value);
        
        void Handle(nsoftware.core.j2cs.ips62c24a name, nsoftware.core.j2cs.ips62c24a value);
        
        void Complete(int index, nsoftware.core.j2cs.ips62c24a value);
        
        void Complete();
        
        void Handle(long position, byte[] data, bool isLast);
        
        void Handle(int index, nsoftware.core.j2cs.ips62c24a value, int flags);
    }
}
}

namespace nsoftware
{
namespace core
{
    /// <summary>
    /// Entries is a pointer to an array of NodeEntry pointers, and two NodeTable copies share that
    /// array.
    /// </summary>
    internal unsafe struct NodeTable
    {
        internal int Count;
        internal ips62c24a3 Info;
        internal int Capacity;
        internal NodeEntry** Entries;
    }
    /// <summary>
    /// The fields are private and the struct declares no members, so its contents can only be
    /// reached through raw memory, such as the Extensions pointer in EntryData.
    /// </summary>
    internal unsafe struct BufferRef
    {
        private byte* data;
        private bool owned;
        private SizedHandle handle;
    }
}
}

namespace nsoftware
{
namespace core
{
    internal interface ILengthProvider
    {
        long GetLength();
    }
    internal interface IValueProvider
    {
        nsoftware.core.j2cs.ips62c24a GetValue();
    }
    internal interface IValueSink
    {
        void SetValue(nsoftware.core.j2cs.ips62c24a value);
    }
    /// <summary>
    /// The fields are private and there are no members, so only a raw memory copy or
    /// reinterpretation can read or set the two halves.
    /// </summary>
    internal struct UIntPair
    {
        private uint low;
        private uint high;
    }
}
}

namespace nsoftware
{
namespace core
{
    internal interface IEventHandler
    {
        void Handle(int index, nsoftware.core.j2cs.ips62c24a value);
        
        void Handle(nsoftware.core.j2cs.ips62c24a name, int index, nsoftware.core.j2cs.ips62c24a value);
        
        void Handle(byte[] data, bool isLast);
        
        void Begin(int index, nsoftware.core.j2cs.ips62c24a value);
        
        void End(int index, nsoftware.core.j2cs.ips62c24a value);
        
        void Handle();
    }
    /// <summary>
    /// Offset and Length sit beside a bare byte pointer, and nothing in the struct checks that
    /// Offset plus Length stays within the memory Data points to.
    /// </summary>
    internal unsafe struct ByteSpan
    {
        internal int Offset;
        internal byte* Data;
        internal int Length;
    }
    internal unsafe struct TypedValue
    {
        internal int Kind;
        internal ips62c24a7 Value;
    }
    internal unsafe struct FiveValues
    {
        internal int Value1;
        internal int Value2;
        internal int Value3;
        internal int Value4;
        internal int Value5;
    }
}
}

namespace nsoftware
{
namespace core
{
    internal interface IStatusSink
    {
        void SetStatus(int status);
    }
    /// <summary>
    /// The named values start at 1, so default(ips62c24bj) is 0, which matches no named member.
    /// </summary>
    public enum ips62c24bj
    {
        a = 1,
        
        b = 2,
        
        c = 3
    }
    /// <summary>
    /// Implementers must also provide the ITaggedObject members, and GetHandles is marked unsafe
    /// because it returns a void** pointer.
    /// </summary>
    internal interface IConfigurableObject : ITaggedObject
    {
        void SetLabel(nsoftware.core.j2cs.ips62c24a value);
        nsoftware.core.j2cs.ips62c24a GetLabel();
        
        void SetData(byte[] value);
        byte[] GetData();
        
        void SetValue(nsoftware.core.j2cs.ips62c24a value);
        nsoftware.core.j2cs.ips62c24a GetValue();
        
        void SetKind(int value);
        int GetKind();
        
        void SetSize(int value);
        int GetSize();
        
        void SetFlags(int value);
        int GetFlags();
        
        bool IsValid();
        
        bool IsOpen();
        
        bool IsReadOnly();

        unsafe void** GetHandles();
    }
    internal unsafe struct PointerArray
    {
        internal uint Count;
        internal void** Items;
    }
    internal unsafe struct BufferInfo
    {
        internal byte* Data;
        internal SizedHandle Handle;
    }
    /// <summary>
    /// The values run from 1 to 5, so a zero-initialised field of this type holds none of the named
    /// members.
    /// </summary>
    public enum ips62c24bq
    {
        a = 1,
        
        b = 2,
        
        c = 3,
        
        d = 4,
        
        e = 5
    }
    /// <summary>
    /// Each array has its own count field: EntryCount goes with Entries, HandleCount with Handles,
    /// and IdCount with Ids.
    /// </summary>
    internal unsafe struct ContextState
    {
        internal uint Version;
        internal uint EntryCount;
        internal Entry** Entries;
        internal void* Context;
        internal uint HandleCount;
        internal void** Handles;
        internal uint IdCount;
        internal uint* Ids;
        internal int Mode;
        internal int State;
        internal int Options;
        internal uint Reserved1;
        internal uint Reserved2;
        internal uint Reserved3;
    }
    internal unsafe struct BlobHeader
    {
        internal int Type;
        internal uint Size;
        internal byte* Data;
    }
    /// <summary>
    /// Transform writes into an output array the caller supplies, starting at outputOffset, and
    /// returns an int. TransformFinal returns a new array. Because the interface extends
    /// IDisposable, callers should dispose each instance.
    /// </summary>
    internal interface ICipherTransform : System.IDisposable
    {
        int Transform(byte[] input, int inputOffset, int inputCount, byte[] output, int outputOffset);
        
        byte[] TransformFinal(byte[] input, int inputOffset, int inputCount);
    }
    internal interface ITaggedObject
    {
        void SetTag(object value);
        object GetTag();
        nsoftware.core.j2cs.ips62c24a GetIdentifier();
        int GetIndex();
    }
}
}

namespace nsoftware
{
namespace core
{
    internal unsafe struct BufferPair
    {
        internal BufferInfo Buffer;
        internal ByteSpan Span;
    }
    /// <summary>
    /// nint is pointer-sized, so this struct is a different size in 32-bit and 64-bit processes.
    /// </summary>
    internal unsafe struct SizedHandle
    {
        internal int Size;
        internal nint Handle;
    }
    /// <summary>
    /// ExtensionCount gives the number of elements behind the Extensions pointer, and the other
    /// fields are held inline rather than through pointers.
    /// </summary>
    internal unsafe struct EntryData
    {
        internal uint Version;
        internal SizedHandle Serial;
        internal BufferInfo Algorithm;
        internal SizedHandle Issuer;
        internal UIntPair NotBefore;
        internal UIntPair NotAfter;
        internal SizedHandle Subject;
        internal BufferPair PublicKey;
        internal ByteSpan IssuerId;
        internal ByteSpan SubjectId;
        internal uint ExtensionCount;
        internal BufferRef* Extensions;
    }
    internal unsafe struct NodeEntry
    {
        internal int Id;
        internal ips62c24a3 Info;
        internal int Count;
        internal ItemRef** Items;
        internal void* Context;
    }
    /// <summary>
    /// Length goes with the Data pointer, while Details points to a separate EntryData.
    /// </summary>
    internal unsafe struct Entry
    {
        internal int Type;
        internal byte* Data;
        internal uint Length;
        internal EntryData* Details;
        internal void* Context;
    }
    /// <summary>
    /// With the default sequential layout, padding follows each ushort so that the next uint stays
    /// 4-byte aligned.
    /// </summary>
    internal unsafe struct HeaderFields
    {
        internal uint Field1;
        internal ushort Field2;
        internal uint Field3;
        internal ushort Field4;
        internal uint Field5;
        internal ushort Field6;
        internal uint Field7;
    }
    /// <summary>
    /// Unlike the structs around it, it holds managed array references, so it is not an unmanaged
    /// type and cannot be embedded in the pointer-based layouts above.
    /// </summary>
    internal unsafe struct KeyParts
    {
        internal uint Size;
        internal byte[] Part1;
        internal byte[] Part2;
        internal byte[] Part3;
        internal byte[] Part4;
        internal byte[] Part5;
        internal byte[] Part6;
        internal byte[] Part7;
    }
}
}

namespace nsoftware
{
namespace core
{
    /// <summary>
    /// Because results is an array, Process can write its outcomes into storage the caller owns.
    /// </summary>
    internal interface IVerifier
    {
        void Initialize(nsoftware.core.j2cs.ips62c24a value);
        
        void Process(byte[] data, nsoftware.core.j2cs.ips62c24a first, nsoftware.core.j2cs.ips62c24a second, nsoftware.core.j2cs.ips62c24a third, bool[] results);
    }
    /// <summary>
    /// An ItemRef joins a NodeEntry's Items array to a single Entry through its Entry pointer.
    /// </summary>
    internal unsafe struct ItemRef
    {
        internal int Id;
        internal Entry* Entry;
        internal ips62c24a3 Info;
        internal void* Context;
    }
}
}
