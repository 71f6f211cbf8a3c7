// Converting LabVIEW data to .NET objects and back, through ConvertToDNType and ConvertToLVType.
using System;
using System.Runtime.InteropServices;
using LabVIEWTests.Samples;
using NationalInstruments.LabVIEW;
using Xunit;

public unsafe class ConvertTests
{
    /// <summary>
    /// Calls ConvertToDNType from the setup table and resolves the object id it writes back through
    /// Entry.Target. A null type passes a null assembly and name, so the descriptor alone picks the
    /// .NET type. The status is returned unchecked so that error cases can be tested.
    /// </summary>
    private static int ToDotNetStatus(void* data, IlvTypeDescriptor* td, Type type, out object value, LStr*** errStr = null)
    {
        int id = 0;
        LVAssembly* assembly = type == null ? null : LabVIEWHost.Assembly(type);
        int status = LabVIEWHost.Entry<CrossDomainServer.dConvertToDNType>(Entry.Setup->p_ConvertToDNType)(data, td, assembly, type == null ? null : LabVIEWHost.Text(type.FullName), &id, errStr);
        value = Entry.Target(id);
        return status;
    }

    private static object ToDotNet(void* data, IlvTypeDescriptor* td, Type type = null)
    {
        object value;
        Assert.Equal(0, ToDotNetStatus(data, td, type, out value));
        return value;
    }

    /// <summary>
    /// Passes the value as an object id; freeData defaults to 1, which FreeDataFreesTheIdOrKeepsIt
    /// shows releases that id after the conversion.
    /// </summary>
    private static void ToLabVIEW(object value, void* data, IlvTypeDescriptor* td, int freeData = 1)
    {
        int id = Entry.Id(value);
        Assert.Equal(0, LabVIEWHost.Entry<CrossDomainServer.dConvertToLVType>(Entry.Setup->p_ConvertToLVType)(&id, data, td, freeData, null));
    }

    /// <summary>
    /// Builds an array handle in the layout the converter reads: each dimension as a 4-byte int,
    /// then the element bytes with no gap, e.g. dims {2, 3} with 48 element bytes gives a 56-byte
    /// block.
    /// </summary>
    private static byte** ArrayHandle(int[] dims, byte[] elements)
    {
        byte** handle = (byte**)LabVIEWHost.DSNewHandle((nuint)(dims.Length * 4 + elements.Length));
        Marshal.Copy(dims, 0, (IntPtr)(*handle), dims.Length);
        Marshal.Copy(elements, 0, (IntPtr)(*handle + dims.Length * 4), elements.Length);
        return handle;
    }

    [Fact]
    public void EachNumericCodeGivesItsTypeAndComesBack()
    {
        // Each value lies outside the range of a narrower or other-signed type, e.g. 250 read as
        // an sbyte would be -6, so a wrong width or sign fails the equality; type code n pairs
        // with values[n - 1].
        object[] values = { (sbyte)-5, (short)-300, -70000, -5000000000L, (byte)250, (ushort)65000, 4000000000u, 18000000000000000000UL, 1.5f, -2.25 };
        for (int code = 1; code <= 10; code++)
        {
            // Both start zeroed and only the value's width is written at the low address, so the
            // final equality also checks that the conversion back leaves the remaining bytes zero.
            long data = 0, back = 0;
            switch (values[code - 1])
            {
                case float f: *(float*)&data = f; break;
                case double d: *(double*)&data = d; break;
                case ulong u: *(ulong*)&data = u; break;
                case uint u: *(uint*)&data = u; break;
                case ushort u: *(ushort*)&data = u; break;
                case byte u: *(byte*)&data = u; break;
                case long i: *(long*)&data = i; break;
                case int i: *(int*)&data = i; break;
                case short i: *(short*)&data = i; break;
                case sbyte i: *(sbyte*)&data = i; break;
            }
            object value = ToDotNet(&data, LabVIEWHost.Td(code));
            Assert.Equal(values[code - 1], value);
            ToLabVIEW(value, &back, LabVIEWHost.Td(code));
            Assert.Equal(data, back);
        }
    }

    [Fact]
    public void BooleanCharDecimalAndEnumFollowTheirRules()
    {
        byte one = 1, two = 2;
        Assert.Equal(true, ToDotNet(&one, LabVIEWHost.Td(LabVIEWHost.kTypeBoolean)));
        // A byte of 2 reads as false, so only 1 counts as true here, and writing true stores
        // exactly 1.
        Assert.Equal(false, ToDotNet(&two, LabVIEWHost.Td(LabVIEWHost.kTypeBoolean)));
        ToLabVIEW(true, &two, LabVIEWHost.Td(LabVIEWHost.kTypeBoolean));
        Assert.Equal(1, two);

        ushort letter = 'Z';
        // With a target type given, a slot can come out as another .NET type: a 16-bit unit as
        // char, a double as decimal, a byte as an enum member.
        Assert.Equal('Z', ToDotNet(&letter, LabVIEWHost.Td(0x06), typeof(char)));
        double amount = 12.75;
        Assert.Equal(12.75m, ToDotNet(&amount, LabVIEWHost.Td(LabVIEWHost.kTypeFD), typeof(decimal)));
        byte colour = 200;
        // 200 must map to Colour.Blue and Colour.Green must write 2, so enum members travel as
        // their numeric values.
        Assert.Equal(Colour.Blue, ToDotNet(&colour, LabVIEWHost.Td(0x05), typeof(Colour)));
        ToLabVIEW(Colour.Green, &colour, LabVIEWHost.Td(0x05));
        Assert.Equal(2, colour);
    }

    [Fact]
    public void StringsUseTheAnsiCodePageAndAnEmptySlotIsEmpty()
    {
        LStr** handle = null;
        // A null string handle converts to the empty string rather than failing.
        Assert.Equal("", ToDotNet(&handle, LabVIEWHost.Td(LabVIEWHost.kTypeString)));
        handle = LabVIEWHost.NewString("héllo wörld");
        Assert.Equal("héllo wörld", ToDotNet(&handle, LabVIEWHost.Td(LabVIEWHost.kTypeString)));
        // The new text is longer than the handle's current contents, so the conversion has to grow
        // the existing handle before ReadString sees it.
        ToLabVIEW("a longer text than before", &handle, LabVIEWHost.Td(LabVIEWHost.kTypeString));
        Assert.Equal("a longer text than before", LabVIEWHost.ReadString(handle));
        LStr** created = null;
        // With a null slot the conversion creates the handle itself; an empty string still yields
        // a handle, with cnt 0.
        ToLabVIEW("", &created, LabVIEWHost.Td(LabVIEWHost.kTypeString));
        Assert.Equal(0, (*created)->cnt);
    }

    [Fact]
    public void PathsGiveTheirTextAndANonPathGivesEmpty()
    {
        PathRef* path = LabVIEWHost.NewPath("/tmp/some dir/file.txt");
        Assert.Equal("/tmp/some dir/file.txt", ToDotNet(&path, LabVIEWHost.Td(LabVIEWHost.kTypePath)));
        // After FNotAPath the slot holds a not-a-path value, which reads as an empty string;
        // converting text into that slot makes it a real path again.
        LabVIEWHost.FNotAPath(&path);
        Assert.Equal("", ToDotNet(&path, LabVIEWHost.Td(LabVIEWHost.kTypePath)));
        ToLabVIEW("/srv/other.vi", &path, LabVIEWHost.Td(LabVIEWHost.kTypePath));
        Assert.Equal("/srv/other.vi", ToDotNet(&path, LabVIEWHost.Td(LabVIEWHost.kTypePath)));
    }

    [Fact]
    public void ArraysOfNumbersAndStringsKeepTheirShape()
    {
        // Descriptor for a one-dimensional array of kTypeIL elements; the three little-endian ints
        // below are 1, 2 and 3.
        IlvTypeDescriptor* ints = LabVIEWHost.Td(LabVIEWHost.kTypeArray, 1, LabVIEWHost.Td(LabVIEWHost.kTypeIL));
        byte** handle = ArrayHandle(new[] { 3 }, new byte[] { 1, 0, 0, 0, 2, 0, 0, 0, 3, 0, 0, 0 });
        Assert.Equal(new[] { 1, 2, 3 }, ToDotNet(&handle, ints));
        ToLabVIEW(new[] { 7, 8, 9, 10 }, &handle, ints);
        // Writing four elements into the three-element handle resizes it to 20 bytes: the
        // dimension 4 first, then 7 to 10.
        Assert.Equal(new[] { 4, 7, 8, 9, 10 }, new[] { ((int*)*handle)[0], ((int*)*handle)[1], ((int*)*handle)[2], ((int*)*handle)[3], ((int*)*handle)[4] });

        IlvTypeDescriptor* doubles = LabVIEWHost.Td(LabVIEWHost.kTypeArray, 2, LabVIEWHost.Td(LabVIEWHost.kTypeFD));
        byte[] elements = new byte[6 * 8];
        for (int i = 0; i < 6; i++)
        {
            BitConverter.GetBytes((double)i).CopyTo(elements, i * 8);
        }
        // Elements 0.0 to 5.0 in a 2 by 3 block: values[1, 2] reads index 1 * 3 + 2 = 5 and
        // values[0, 1] reads index 1, so the first dimension is the row, in row-major order.
        byte** matrix = ArrayHandle(new[] { 2, 3 }, elements);
        double[,] values = (double[,])ToDotNet(&matrix, doubles);
        Assert.Equal(new[] { 2, 3 }, new[] { values.GetLength(0), values.GetLength(1) });
        Assert.Equal(5.0, values[1, 2]);
        Assert.Equal(1.0, values[0, 1]);

        IlvTypeDescriptor* strings = LabVIEWHost.Td(LabVIEWHost.kTypeArray, 2, LabVIEWHost.Td(LabVIEWHost.kTypeString));
        byte** table = null;
        // The conversion creates the null table handle, and the round trip keeps the 2 by 2 shape
        // and order.
        ToLabVIEW(new[,] { { "a", "b" }, { "c", "d" } }, &table, strings);
        Assert.Equal(new[,] { { "a", "b" }, { "c", "d" } }, ToDotNet(&table, strings));

        byte** empty = null;
        // A null array handle reads as an empty array, and writing an empty array gives a handle
        // whose single dimension is 0.
        Assert.Equal(new int[0], ToDotNet(&empty, ints));
        ToLabVIEW(new int[0], &empty, ints);
        Assert.Equal(0, *(int*)*empty);
    }

    [Fact]
    public void RefnumsCarryTheObject()
    {
        Sample sample = new Sample();
        int refnum = Entry.Id(sample);
        // A refnum is the object id itself, so converting gives the very same instance, not a
        // copy.
        Assert.Same(sample, ToDotNet(&refnum, LabVIEWHost.Td(LabVIEWHost.kTypeRefnum)));
        int back = 0;
        ToLabVIEW(sample, &back, LabVIEWHost.Td(LabVIEWHost.kTypeRefnum));
        Assert.Same(sample, Entry.Target(back));
    }

    [Fact]
    public void AnUnsupportedCodeIsAnErrorNamingIt()
    {
        long data = 0;
        LStr** errStr = null;
        object value;
        // A descriptor code the converter does not handle gives kDNUnknownErr, and the error text
        // must quote the code in hex.
        Assert.Equal(DNError.kDNUnknownErr, ToDotNetStatus(&data, LabVIEWHost.Td(0x50), null, out value, &errStr));
        Assert.Contains("0x50", LabVIEWHost.ReadString(errStr));
    }

    [Fact]
    public void FreeDataFreesTheIdOrKeepsIt()
    {
        Sample sample = new Sample();
        int kept = Entry.Id(sample), data = 0;
        // freeData 0 leaves the id in place, so it still resolves to the same object after the
        // conversion.
        Assert.Equal(0, LabVIEWHost.Entry<CrossDomainServer.dConvertToLVType>(Entry.Setup->p_ConvertToLVType)(&kept, &data, LabVIEWHost.Td(LabVIEWHost.kTypeRefnum), 0, null));
        Assert.Same(sample, Entry.Target(kept));
        // The id is made in a separate, non-inlined method so no local of this frame keeps the
        // string alive; only the id could still hold it after the collection.
        WeakReference weak = FreedAfterConversion();
        GC.Collect();
        GC.WaitForPendingFinalizers();
        Assert.False(weak.IsAlive);
    }

    [System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)]
    private static WeakReference FreedAfterConversion()
    {
        // Built from chars rather than written as a literal, since an interned literal would stay
        // reachable and the weak reference could never die.
        object value = new string(new[] { '4', '2' });
        int id = Entry.Id(value), data = 0;
        // Converting the string under kTypeIL writes 42 into the int slot, and freeData 1 releases
        // the id.
        Assert.Equal(0, LabVIEWHost.Entry<CrossDomainServer.dConvertToLVType>(Entry.Setup->p_ConvertToLVType)(&id, &data, LabVIEWHost.Td(LabVIEWHost.kTypeIL), 1, null));
        Assert.Equal(42, data);
        return new WeakReference(value);
    }
}
