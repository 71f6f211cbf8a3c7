// Registering LabVIEW callbacks for .NET events.
using System;
using System.Linq;
using LabVIEWTests.Samples;
using NationalInstruments.LabVIEW;
using Xunit;

public unsafe class EventTests
{
    /// <summary>
    /// Registers or unregisters one handler: target 0 means a static event, 3 and 4 go in as type
    /// and flags, the host's EventEntryPoint is the callback, and cookie + 1000 is the user
    /// parameter, e.g. cookie 101 gives 1101.
    /// </summary>
    private static int Register(bool register, object target, string eventName, long cookie, LStr*** errStr = null)
    {
        return LabVIEWHost.Entry<CrossDomainServer.dRegisterEvent>(Entry.Setup->p_RegisterEvent)(register ? 1 : 0, LabVIEWHost.Assembly(typeof(Sample)),
            LabVIEWHost.Text(typeof(Sample).FullName), target == null ? 0 : Entry.Id(target), 3, 4, LabVIEWHost.Text(eventName),
            (void*)Entry.Host.EventEntryPoint, (void*)cookie, (void*)(cookie + 1000), errStr);
    }

    [Fact]
    public void InstanceEventCallsBackWithItsInfoAndArgumentsUntilUnregistered()
    {
        // The host and its recorded callbacks are shared by every test, so each starts from an
        // empty list.
        Entry.Host.Callbacks.Clear();
        Sample sample = new Sample();
        Assert.Equal(0, Register(true, sample, "Changed", 101));
        sample.Fire();
        var callback = Entry.Host.Callbacks.Single();
        Assert.Equal(Entry.Host.EventEntryPoint, (IntPtr)callback.Key.ViReference);
        Assert.Equal(101, (long)callback.Key.Cookie);
        Assert.Equal(1101, (long)callback.Key.UserParameter);
        Assert.Equal(3, callback.Key.Type);
        Assert.Equal(4, callback.Key.Flags);
        // The callback's arguments arrive as object ids of the sender and the EventArgs.
        Assert.Same(sample, Entry.Target(callback.Value[0]));
        Assert.IsType<EventArgs>(Entry.Target(callback.Value[1]));

        Assert.Equal(0, Register(false, sample, "Changed", 101));
        sample.Fire();
        // Still one entry: after unregistering, firing records nothing more.
        Assert.Single(Entry.Host.Callbacks);
    }

    [Fact]
    public void StaticEventCallsBack()
    {
        Entry.Host.Callbacks.Clear();
        Assert.Equal(0, Register(true, null, "StaticChanged", 111));
        Sample.FireStatic();
        Assert.Equal(111, (long)Entry.Host.Callbacks.Single().Key.Cookie);
        Assert.Equal(0, Register(false, null, "StaticChanged", 111));
    }

    [Fact]
    public void UnregisteringOneOfTwoRegistrationsLeavesTheOther()
    {
        Entry.Host.Callbacks.Clear();
        Sample sample = new Sample();
        Assert.Equal(0, Register(true, sample, "Changed", 201));
        Assert.Equal(0, Register(true, sample, "Changed", 202));
        sample.Fire();
        Assert.Equal(2, Entry.Host.Callbacks.Count);
        // Unregistering is matched by cookie, so removing 201 leaves the 202 handler on the same
        // event.
        Assert.Equal(0, Register(false, sample, "Changed", 201));
        Entry.Host.Callbacks.Clear();
        sample.Fire();
        Assert.Equal(202, (long)Entry.Host.Callbacks.Single().Key.Cookie);
        Assert.Equal(0, Register(false, sample, "Changed", 202));
    }

    [Fact]
    public void UnknownEventOrCookieIsAnError()
    {
        LStr** errStr = null;
        Assert.Equal(DNError.kDNUnknownErr, Register(true, new Sample(), "Missing", 301, &errStr));
        Assert.Contains("Missing", LabVIEWHost.ReadString(errStr));
        // Unregistering a cookie that was never registered gives kDNBadArgErr, while an unknown
        // event name gives kDNUnknownErr with the name in the text.
        Assert.Equal(DNError.kDNBadArgErr, Register(false, new Sample(), "Changed", 302, &errStr));
    }
}
