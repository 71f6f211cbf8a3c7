// Creating objects, invoking methods, reading and writing properties and fields.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using LabVIEWTests.Samples;
using NationalInstruments.LabVIEW;
using Xunit;

public unsafe class InvokeTests
{
    /// <summary>
    /// Descriptor for a kTypeIL slot; the invoke and property helpers below give every slot this
    /// descriptor.
    /// </summary>
    private static IntPtr Il { get { return (IntPtr)LabVIEWHost.Td(LabVIEWHost.kTypeIL); } }

    /// <summary>
    /// Converts each argument to an object id and pins that id array for the call. It returns the
    /// new instance's id on success or the negated status on failure, e.g. status 5 becomes -5, so
    /// callers test for a negative result.
    /// </summary>
    private static int Create(Type type, int licenseContext, LStr*** errStr, params object[] args)
    {
        int instance = 0;
        int[] ids = Array.ConvertAll(args, Entry.Id);
        fixed (int* pIds = ids)
        {
            int status = LabVIEWHost.Entry<CrossDomainServer.dCreateInstanceInDomain>(Entry.Setup->p_CreateInstanceInDomain)(
                0, LabVIEWHost.Assembly(type), LabVIEWHost.Text(type.FullName), args.Length, null, pIds, &instance, licenseContext, errStr);
            return status == 0 ? instance : -status;
        }
    }

    [Fact]
    public void CreateInstancePassesTheArguments()
    {
        // The single argument 5 goes to Sample's constructor and shows up as Value.
        Assert.Equal(5, ((Sample)Entry.Target(Create(typeof(Sample), 0, null, 5))).Value);
    }

    [Fact]
    public void LicensedComponentGetsTheKeyOfItsContext()
    {
        LStr** errStr = null;
        // With license context 0 the licensed type cannot be created, and the error text names it.
        Assert.True(Create(typeof(Licensed), 0, &errStr) < 0);
        Assert.Contains("Licensed", LabVIEWHost.ReadString(errStr));

        int context = 0;
        // A Runtime context holding the saved key lets the same creation succeed; the context is
        // destroyed afterwards.
        LabVIEWHost.Entry<CrossDomainServer.dCreateLicenseContext>(Entry.Setup->p_CreateLicenseContext)(&context, 1, null);
        LabVIEWHost.Entry<CrossDomainServer.dSetSavedLicenseKey>(Entry.Setup->p_SetSavedLicenseKey)(
            context, LabVIEWHost.Assembly(typeof(Licensed)), LabVIEWHost.Text(typeof(Licensed).FullName), Entry.NewBstr("open sesame"), null);
        Assert.IsType<Licensed>(Entry.Target(Create(typeof(Licensed), context, null)));
        LabVIEWHost.Entry<CrossDomainServer.dDestroyLicenseContext>(Entry.Setup->p_DestroyLicenseContext)(context, null);
    }

    [Fact]
    public void StructWithoutArgumentsIsItsDefault()
    {
        int instance = 0;
        // No arguments and a text list of type name, assembly name and an empty text give the
        // struct's default value.
        Assert.Equal(0, LabVIEWHost.Entry<CrossDomainServer.dCreateInstanceInDomainNew>(Entry.Setup->p_CreateInstanceInDomainNew)(
            0, 0, null, &instance, 0, null, LabVIEWHost.Texts(typeof(Point).FullName, typeof(Point).Assembly.FullName, ""), null, null));
        Assert.Equal(default(Point), Entry.Target(instance));
    }

    /// <summary>
    /// Lays out one int slot per entry in types, with slot 0 as the return value, calls the host's
    /// InvokeMethod, then reads every slot back into results.
    /// </summary>
    private static int Invoke(int invokeType, object target, string method, Type[] types, int[] flags, int[] values, out int[] results, LStr*** errStr = null,
                              int nProps = 0, char** propArr = null, int* isField = null)
    {
        byte** data = LabVIEWHost.Slots(types.Length);
        IntPtr[] tds = new IntPtr[types.Length];
        for (int i = 0; i < types.Length; i++)
        {
            *(int*)data[i] = values[i];
            tds[i] = Il;
        }
        // For a void method the return slot is cleared so there is nowhere to write a result, and
        // results[0] is then reported as 0.
        if (types[0] == typeof(void))
        {
            data[0] = null;
        }
        int status = Entry.Host.InvokeMethod(invokeType, target == null ? 0 : Entry.Id(target), typeof(Sample), method, types, flags, data, LabVIEWHost.Tds(tds), errStr, nProps, propArr, isField);
        results = new int[types.Length];
        for (int i = 1; i < types.Length; i++)
        {
            results[i] = *(int*)data[i];
        }
        results[0] = data[0] == null ? 0 : *(int*)data[0];
        return status;
    }

    [Fact]
    public void InstanceAndStaticMethodsReturnTheirValue()
    {
        int[] results;
        Type[] types = { typeof(int), typeof(int), typeof(int) };
        // Flags mark slot 0 as written after the call and the arguments as read before it;
        // Sample(5).Add(2, 3) must return 10.
        Assert.Equal(0, Invoke(LabVIEWHost.kInstance, new Sample(5), "Add", types, new[] { LabVIEWHost.kAfter, LabVIEWHost.kBefore, LabVIEWHost.kBefore }, new[] { 0, 2, 3 }, out results));
        Assert.Equal(10, results[0]);
        // A static call passes target id 0; Twice(21) must return 42.
        Assert.Equal(0, Invoke(LabVIEWHost.kStatic, null, "Twice", new[] { typeof(int), typeof(int) }, new[] { LabVIEWHost.kAfter, LabVIEWHost.kBefore }, new[] { 0, 21 }, out results));
        Assert.Equal(42, results[0]);
    }

    [Fact]
    public void VoidMethodWritesBackOutAndRefArguments()
    {
        int[] results;
        // The last argument is both read and written, as a ref. Results come out as {0, 9, 4, 10}:
        // nothing for void, the input 9 unchanged, 4 written to the out slot, and the ref slot
        // turned from 1 to 10.
        Assert.Equal(0, Invoke(LabVIEWHost.kInstance, new Sample(), "Split", new[] { typeof(void), typeof(int), typeof(int), typeof(int) },
            new[] { 0, LabVIEWHost.kBefore, LabVIEWHost.kAfter, LabVIEWHost.kBefore | LabVIEWHost.kAfter }, new[] { 0, 9, 0, 1 }, out results));
        Assert.Equal(new[] { 0, 9, 4, 10 }, results);
    }

    [Fact]
    public void MethodIsReachedThroughADottedPropertyChain()
    {
        int[] results;
        // Three empty texts stand where PropertyNode puts the type name, assembly name and an
        // empty text, followed by the chain for Next; nProps 1 and isField 0 make the method run
        // on sample.Next.
        char** propArr = LabVIEWHost.Texts(new[] { "", "", "" }.Concat(LabVIEWHost.Property("Next", typeof(Sample))).ToArray());
        int isField = 0;
        Sample sample = new Sample { Next = new Sample(100) };
        Assert.Equal(0, Invoke(LabVIEWHost.kInstance, sample, "Add", new[] { typeof(int), typeof(int), typeof(int) },
            new[] { LabVIEWHost.kAfter, LabVIEWHost.kBefore, LabVIEWHost.kBefore }, new[] { 0, 1, 2 }, out results, null, 1, propArr, &isField));
        // The call reached sample.Next, which is Sample(100), so Add(1, 2) returns 103.
        Assert.Equal(103, results[0]);
    }

    [Fact]
    public void ExceptionInTheMethodAndAMissingMethodAreErrors()
    {
        int[] results;
        LStr** errStr = null;
        // An exception thrown by the method gives kDNUnknownErr, and the text names the method and
        // carries its message.
        Assert.Equal(DNError.kDNUnknownErr, Invoke(LabVIEWHost.kInstance, new Sample(), "Fail", new[] { typeof(void) }, new[] { 0 }, new[] { 0 }, out results, &errStr));
        Assert.Contains("LabVIEWTests.Samples.Sample.Fail", LabVIEWHost.ReadString(errStr));
        Assert.Contains("broken on purpose", LabVIEWHost.ReadString(errStr));
        // Add with a single string argument finds no method to call and also gives kDNUnknownErr,
        // with the method name in the text.
        Assert.Equal(DNError.kDNUnknownErr, Invoke(LabVIEWHost.kInstance, new Sample(), "Add", new[] { typeof(int), typeof(string) }, new[] { 0, 0 }, new[] { 0, 0 }, out results, &errStr));
        Assert.Contains("Add", LabVIEWHost.ReadString(errStr));
    }

    // Runs a property node on one object: each list is its dotted properties and the last one.
    private static int PropertyNode(object target, int invokeType, byte** data, int[] isRead, int[] isField, int[] listCount, LStr*** errStr, params string[][] properties)
    {
        // The text list starts with type name, assembly name and an empty text, then every
        // property chain's names in order.
        List<string> texts = new List<string> { typeof(Sample).FullName, typeof(Sample).Assembly.FullName, "" };
        foreach (string[] property in properties)
        {
            texts.AddRange(property);
        }
        // One descriptor per list, all kTypeIL; data must hold one slot per list in the same
        // order.
        IntPtr[] tds = new IntPtr[listCount.Length];
        for (int i = 0; i < tds.Length; i++)
        {
            tds[i] = Il;
        }
        // isRead has one entry per list, isField one per property name, and listCount gives the
        // length of each chain.
        fixed (int* pIsRead = isRead, pIsField = isField, pListCount = listCount)
        {
            return LabVIEWHost.Entry<CrossDomainServer.dPropNodeSetGet>(Entry.Setup->p_PropNodeSetGet)(target == null ? 0 : Entry.Id(target), invokeType, data, pIsRead, pIsField,
                listCount.Length, pListCount, LabVIEWHost.Texts(texts.ToArray()), LabVIEWHost.Tds(tds), errStr);
        }
    }

    [Fact]
    public void PropertyNodeWritesAndReadsPropertiesFieldsAndNestedOnesInOneCall()
    {
        Sample sample = new Sample(5) { Field = 6, Next = new Sample(7) };
        byte** data = LabVIEWHost.Slots(3);
        *(int*)data[0] = 11;
        // Lists are Value (written from 11), Field (read, a field) and Next.Value (read through
        // the chain); isField has four entries because the last list has two names.
        Assert.Equal(0, PropertyNode(sample, LabVIEWHost.kInstance, data, new[] { 0, 1, 1 }, new[] { 0, 1, 0, 0 }, new[] { 1, 1, 2 }, null,
            LabVIEWHost.Property("Value", typeof(int)), LabVIEWHost.Property("Field", typeof(int)), LabVIEWHost.Property("Next", typeof(Sample)), LabVIEWHost.Property("Value", typeof(int))));
        Assert.Equal(11, sample.Value);
        Assert.Equal(6, *(int*)data[1]);
        Assert.Equal(7, *(int*)data[2]);

        *(int*)data[0] = 12;
        // Writing a field uses the same call with isField 1, so 12 ends up in sample.Field.
        Assert.Equal(0, PropertyNode(sample, LabVIEWHost.kInstance, data, new[] { 0 }, new[] { 1 }, new[] { 1 }, null, LabVIEWHost.Property("Field", typeof(int))));
        Assert.Equal(12, sample.Field);
    }

    [Fact]
    public void PropertyNodeReachesStaticProperties()
    {
        // Name is a string property, so its slot holds an LStr handle carrying the text to write;
        // read is a separate empty slot for reading it back.
        byte** data = LabVIEWHost.Slots(1);
        *(LStr***)data[0] = LabVIEWHost.NewString("static name");
        byte** read = LabVIEWHost.Slots(1);
        List<string> texts = new List<string> { typeof(Sample).FullName, typeof(Sample).Assembly.FullName, "" };
        texts.AddRange(LabVIEWHost.Property("Name", typeof(string)));
        IlvTypeDescriptor** tds = LabVIEWHost.Tds((IntPtr)LabVIEWHost.Td(LabVIEWHost.kTypeString));
        int write = 0, isField = 0, count = 1, isRead = 1;
        var propertyNode = LabVIEWHost.Entry<CrossDomainServer.dPropNodeSetGet>(Entry.Setup->p_PropNodeSetGet);
        // isRead 0 writes Name from data; the second call, with isRead 1, reads it into read as a
        // new string handle.
        Assert.Equal(0, propertyNode(0, LabVIEWHost.kStatic, data, &write, &isField, 1, &count, LabVIEWHost.Texts(texts.ToArray()), tds, null));
        Assert.Equal("static name", Sample.Name);
        Assert.Equal(0, propertyNode(0, LabVIEWHost.kStatic, read, &isRead, &isField, 1, &count, LabVIEWHost.Texts(texts.ToArray()), tds, null));
        Assert.Equal("static name", LabVIEWHost.ReadString(*(LStr***)read[0]));
    }

    [Fact]
    public void StaticPropertyAfterANestedOneIsStillStatic()
    {
        byte** data = LabVIEWHost.Slots(2);
        // Target id 0 with kStatic: the first list follows Default.Value, and the second list,
        // Unit, must still be read statically after that nested chain; they give 3 and 4.
        Assert.Equal(0, PropertyNode(null, LabVIEWHost.kStatic, data, new[] { 1, 1 }, new[] { 0, 0, 0 }, new[] { 2, 1 }, null,
            LabVIEWHost.Property("Default", typeof(Sample)), LabVIEWHost.Property("Value", typeof(int)), LabVIEWHost.Property("Unit", typeof(int))));
        Assert.Equal(3, *(int*)data[0]);
        Assert.Equal(4, *(int*)data[1]);
    }

    [Fact]
    public void BadPropertyIsReportedWithItsArgumentNumber()
    {
        LStr** errStr = null;
        byte** data = LabVIEWHost.Slots(2);
        // The second list names a missing property, so the status is PropertyToInvokeNotFound and
        // the text begins with its 1-based position, (Arg :2).
        Assert.Equal((int)LabVIEWErrorCode.PropertyToInvokeNotFound, PropertyNode(new Sample(), LabVIEWHost.kInstance, data, new[] { 1, 1 }, new[] { 0, 0 }, new[] { 1, 1 }, &errStr,
            LabVIEWHost.Property("Value", typeof(int)), LabVIEWHost.Property("Missing", typeof(int))));
        Assert.StartsWith("(Arg :2)", LabVIEWHost.ReadString(errStr));
    }

    [Fact]
    public void ControlPropertyIsReadOnTheControlsThread()
    {
        ThreadForm form = null;
        ManualResetEvent shown = new ManualResetEvent(false);
        // The form is created and run on its own thread with a message loop, and that thread owns
        // the form's handle.
        Thread ui = new Thread(() =>
        {
            form = new ThreadForm();
            form.Shown += (sender, e) => shown.Set();
            System.Windows.Forms.Application.Run(form);
        });
        ui.Start();
        // Waits up to 30 seconds for Shown, so the form exists and its loop runs before the
        // property is read.
        Assert.True(shown.WaitOne(30000));
        byte** data = LabVIEWHost.Slots(1);
        List<string> texts = new List<string> { typeof(ThreadForm).FullName, typeof(ThreadForm).Assembly.FullName, "" };
        texts.AddRange(LabVIEWHost.Property("ReaderThread", typeof(int)));
        int isRead = 1, isField = 0, count = 1;
        Assert.Equal(0, LabVIEWHost.Entry<CrossDomainServer.dPropNodeSetGet>(Entry.Setup->p_PropNodeSetGet)(Entry.Id(form), LabVIEWHost.kInstance, data, &isRead, &isField, 1, &count,
            LabVIEWHost.Texts(texts.ToArray()), LabVIEWHost.Tds(Il), null));
        // ReaderThread must report the UI thread's id, so the get was carried out on the control's
        // own thread rather than the test's.
        Assert.Equal(ui.ManagedThreadId, *(int*)data[0]);
        // The form belongs to the UI thread, so it is closed through Invoke, which ends
        // Application.Run and lets the thread finish.
        form.Invoke(new Action(form.Close));
        ui.Join(30000);
    }
}
