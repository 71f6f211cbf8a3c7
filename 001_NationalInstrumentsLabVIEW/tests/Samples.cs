// Types that the tests reach through the entry points, as LabVIEW would reach a user's assembly.
using System;
using System.ComponentModel;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace LabVIEWTests.Samples
{
    /// <summary>
    /// Colour and Level are the only enums here, so they are the only classes that pass the
    /// value-type-and-enum filter.
    /// </summary>
    public enum Colour : byte { Red = 1, Green = 2, Blue = 200 }
    public enum Level : short { Low = -1, High = 1 }

    /// <summary>
    /// Point declares no constructor, so the only one listed is its implicit default.
    /// </summary>
    public struct Point
    {
        public int X;
    }

    // Its toolbox bitmap is the resource named after it (IconSample.bmp).
    public class IconSample { }

    /// <summary>
    /// Shape and IShape give the listing one abstract class and one interface.
    /// </summary>
    public abstract class Shape { }
    public interface IShape { }
    /// <summary>
    /// IWalker supplies the property and the event that IDigger's listings include.
    /// </summary>
    public interface IWalker { int Speed { get; } event EventHandler Stopped; }
    public interface IDigger : IWalker { event EventHandler Dug; }
    public class Box<T> { }

    /// <summary>
    /// Sample carries two constructors, static and instance members, an indexer, two events and an
    /// overloaded set of method kinds that the reflection tests check.
    /// </summary>
    public class Sample
    {
        public Sample() { }
        public Sample(int seed) { Value = seed; }

        public int Value { get; set; }
        public static string Name { get; set; }
        public int Field;
        public Sample Next { get; set; }
        /// <summary>
        /// Each read builds a new instance with Value 3.
        /// </summary>
        public static Sample Default { get { return new Sample(3); } }
        public static int Unit { get { return 4; } }
        /// <summary>
        /// The indexer compiles to the accessor get_Item, so reading index 5 gives 10.
        /// </summary>
        public int this[int i] { get { return i * 2; } }
        public event EventHandler Changed;
        public static event EventHandler StaticChanged;

        public int Add(int a, int b) { return Value + a + b; }
        public static int Twice(int x) { return 2 * x; }
        /// <summary>
        /// With value 7 and total 10, half becomes 3 and total becomes 17.
        /// </summary>
        public void Split(int value, out int half, ref int total) { half = value / 2; total += value; }
        /// <summary>
        /// The null-conditional call does nothing when no handler is attached.
        /// </summary>
        public void Fire() { Changed?.Invoke(this, EventArgs.Empty); }
        public static void FireStatic() { StaticChanged?.Invoke(null, EventArgs.Empty); }
        public void Fail() { throw new InvalidOperationException("broken on purpose"); }

        public class Inner { }
    }

    // A form whose property tells which thread reads it.
    public class ThreadForm : System.Windows.Forms.Form
    {
        /// <summary>
        /// The value is the ID of whichever thread reads the property.
        /// </summary>
        public int ReaderThread { get { return System.Threading.Thread.CurrentThread.ManagedThreadId; } }
    }

    // A licensed component: it is created only with the key that the licence context holds.
    [LicenseProvider(typeof(KeyLicenseProvider))]
    public class Licensed
    {
        /// <summary>
        /// LicenseManager.Validate asks the provider for a licence and throws LicenseException when
        /// none is granted.
        /// </summary>
        public Licensed() { LicenseManager.Validate(typeof(Licensed), this); }
    }

    public class KeyLicenseProvider : LicenseProvider
    {
        public override License GetLicense(LicenseContext context, Type type, object instance, bool allowExceptions)
        {
            // The saved key is looked up with no resource assembly, and only the expected key
            // grants a licence.
            if (context.GetSavedLicenseKey(type, null) == "open sesame")
            {
                return new KeyLicense();
            }
            // When exceptions are not allowed, a missing licence is reported by returning null.
            if (allowExceptions)
            {
                throw new LicenseException(type);
            }
            return null;
        }

        private sealed class KeyLicense : License
        {
            /// <summary>
            /// The licence reports the same key that the provider checks.
            /// </summary>
            public override string LicenseKey { get { return "open sesame"; } }
            public override void Dispose() { }
        }
    }
}
