/*
 * Unit tests that drive input components directly, without a panel, under the invariant culture.
 * They cover number, date and time formatting and parsing, combo selection, XML save and load,
 * range checks and accelerator keys. Each class deriving from the base gets the invariant culture
 * in its constructor and the old culture back in Dispose. Ready is called after Format is set so
 * that the formats take effect.
 */
using System;
using System.ComponentModel;
using System.Globalization;
using System.IO;
using System.Text;
using System.Threading;
using System.Xml;
using C1.Win.C1InputPanel;
using Xunit;

// WinForms and GDI+ under Mono are not thread-safe: the tests run one at a time.
[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace C1InputPanel.Tests
{
    // Components are created without a panel: the panel is refused by its licence check.
    // Without a panel a component counts as initializing, so each test does, after setting the
    // format, what the panel's EndInit does for its components: UpdateCultureInfo.
    public abstract class ComponentTestBase : IDisposable
    {
        /// <summary>
        /// Field initializers run before the constructor body, so this captures the culture in
        /// place before it is swapped.
        /// </summary>
        readonly CultureInfo _saved = Thread.CurrentThread.CurrentCulture;

        protected ComponentTestBase()
        {
            // Fixes the separators the expected strings rely on, such as ',' for grouping and '.'
            // for decimals in 12,345.50.
            Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture;
        }

        public void Dispose()
        {
            // xUnit builds a fresh instance for each test and disposes it afterwards, so each test
            // restores the culture it found.
            Thread.CurrentThread.CurrentCulture = _saved;
        }

        /// <summary>
        /// Returns the same instance, so it can wrap an object initializer that has already set
        /// Format.
        /// </summary>
        protected static T Ready<T>(T component) where T : InputComponent
        {
            component.XInputElement.UpdateCultureInfo();
            return component;
        }
    }

    public class LicenceTests
    {
        [Fact]
        public void NewPanel_IsRefusedByTheLicenceCheck()
        {
            Assert.Throws<LicenseException>(() => new C1.Win.C1InputPanel.C1InputPanel());
        }
    }

    public class NumericBoxTests : ComponentTestBase
    {
        static InputNumericBox Box(string format)
        {
            // The range is widened to ±100000 because values such as -12345.5 lie outside the
            // default range, which ConstraintTests shows refusing 101.
            return Ready(new InputNumericBox { Minimum = -100000, Maximum = 100000, Format = format });
        }

        [Fact]
        public void CustomFormat_GroupsDigits_AndUsesTheNegativeSection()
        {
            // The section after ';' formats negatives: -12345.5 loses its sign, is wrapped as
            // (12,345.50), and .00 pads .5 to .50.
            var box = Box("#,##0.00;(#,##0.00)");
            box.Value = -12345.5m;
            Assert.Equal("(12,345.50)", box.Text);
            box.Value = 12345.5m;
            Assert.Equal("12,345.50", box.Text);
        }

        [Fact]
        public void PercentFormat_ScalesTheValue()
        {
            var box = Box("0.0%");
            // The % in the format multiplies by 100, so 0.125 becomes 12.5 with one decimal,
            // followed by the sign.
            box.Value = 0.125m;
            Assert.Equal("12.5%", box.Text);
        }

        [Fact]
        public void Text_IsParsedThroughTheCustomFormat()
        {
            var box = Box("#,##0.00;(#,##0.00)");
            // The text is replayed as typed keys: '-' negates, the group separator is skipped.
            box.Text = "-1,234.5";
            Assert.Equal(-1234.5m, box.Value);
        }
    }

    public class DateTimeTests : ComponentTestBase
    {
        [Fact]
        public void DatePicker_ShowsItsValueInTheCustomFormat_AndReadsTypedText()
        {
            var picker = Ready(new InputDatePicker { Format = "dd.MM.yyyy" });
            picker.Value = new DateTime(2024, 3, 5);
            Assert.Equal("05.03.2024", picker.Text);

            // Typed text in month/day/year order is still accepted, and the text is then rebuilt
            // through the custom format.
            picker.Text = "12/31/2023";
            Assert.Equal(new DateTime(2023, 12, 31), picker.Value);
            Assert.Equal("31.12.2023", picker.Text);
        }

        [Fact]
        public void TimePicker_ShowsItsValueInTheCustomFormat_AndReadsTypedText()
        {
            // The quoted 'h' is kept as literal text, and seconds are not shown, so 13:05:07 reads
            // as 13 h 05.
            var picker = Ready(new InputTimePicker { Format = "HH 'h' mm" });
            picker.Value = new TimeSpan(13, 5, 7);
            Assert.Equal("13 h 05", picker.Text);

            picker.Text = "07:08:00";
            Assert.Equal(new TimeSpan(7, 8, 0), picker.Value);
            Assert.Equal("07 h 08", picker.Text);
        }

        [Fact]
        public void BoundValue_ThatIsNoDateOrTime_ClearsThePicker()
        {
            var date = Ready(new InputDatePicker());
            date.Value = new DateTime(2024, 3, 5);
            // A string that is no date and an int both clear the value instead of throwing. The
            // value is set again in between so that each assignment starts from a non-null state.
            date.BoundValue = "no date";
            Assert.True(date.ValueIsNull);
            date.Value = new DateTime(2024, 3, 5);
            date.BoundValue = 5;
            Assert.True(date.ValueIsNull);

            var time = Ready(new InputTimePicker());
            time.Value = new TimeSpan(7, 8, 0);
            time.BoundValue = "no time";
            Assert.True(time.ValueIsNull);
        }
    }

    public class ComboBoxTests : ComponentTestBase
    {
        [Fact]
        public void SelectingAnItem_ShowsItsText_AndOutOfRangeIndexIsRefused()
        {
            var combo = Ready(new InputComboBox());
            combo.Items.Add(new InputOption("red"));
            var green = new InputOption("green");
            combo.Items.Add(green);

            // Index 1 is the second item added, green.
            combo.SelectedIndex = 1;
            Assert.Same(green, combo.SelectedOption);
            Assert.Equal("green", combo.Text);

            // Index 2 equals the item count, one past the end, so the setter throws and the
            // selection stays at 1.
            Assert.Throws<IndexOutOfRangeException>(() => combo.SelectedIndex = 2);
            Assert.Equal(1, combo.SelectedIndex);
        }
    }

    public class XmlTests : ComponentTestBase
    {
        /// <summary>
        /// Writes one component to a string without an XML declaration, then reparses it so that
        /// tests can read attributes from the root element.
        /// </summary>
        static XmlElement Save(InputComponent component)
        {
            var sb = new StringBuilder();
            using (var writer = XmlWriter.Create(sb, new XmlWriterSettings { OmitXmlDeclaration = true }))
                component.Save(writer);
            var doc = new XmlDocument();
            doc.LoadXml(sb.ToString());
            return doc.DocumentElement;
        }

        [Fact]
        public void NumericBox_RoundTrip_WritesOnlyChangedValues()
        {
            // Only the properties set here differ from a fresh box, and the asserts below expect
            // only those to appear as attributes.
            var box = Ready(new InputNumericBox());
            box.Maximum = 1000;
            box.Value = 250;
            box.Format = "#,##0.00";
            box.SpinButtonPressDelay = 300;
            box.ShowSpinButtons = false;

            XmlElement xml = Save(box);
            Assert.Equal("1000", xml.GetAttribute("maximum"));
            Assert.Equal("300", xml.GetAttribute("spinButtonPressDelay"));
            Assert.Equal("False", xml.GetAttribute("showSpinButtons"));
            // Properties left at their defaults are not written.
            Assert.False(xml.HasAttribute("minimum"));
            Assert.False(xml.HasAttribute("spinButtonPressInterval"));
            Assert.False(xml.HasAttribute("readOnly"));
            Assert.False(xml.HasAttribute("decimalPlaces"));

            var copy = Ready(new InputNumericBox());
            copy.Load(xml);
            Assert.Equal(1000m, copy.Maximum);
            Assert.Equal(250m, copy.Value);
            Assert.Equal("#,##0.00", copy.Format);
            Assert.Equal(300, copy.SpinButtonPressDelay);
            Assert.False(copy.ShowSpinButtons);
            // The interval was never written, so the copy keeps its fresh value of 150.
            Assert.Equal(150, copy.SpinButtonPressInterval);
        }

        [Fact]
        public void MaskedTextBox_RoundTrip_KeepsResetOnSpace()
        {
            // Mask and ResetOnSpace travel through Save and Load into a freshly made box.
            var box = Ready(new InputMaskedTextBox { Mask = "000-0000", ResetOnSpace = false });
            var copy = Ready(new InputMaskedTextBox());
            copy.Load(Save(box));
            Assert.Equal("000-0000", copy.Mask);
            Assert.False(copy.ResetOnSpace);
        }
    }

    public class ConstraintTests : ComponentTestBase
    {
        [Fact]
        public void OutOfRangeValues_AreRefused_AndTheOldValueKept()
        {
            var box = Ready(new InputNumericBox());
            box.Value = 50;
            // The default range ends below 101, and the refused assignment leaves 50 in place.
            Assert.Throws<ArgumentOutOfRangeException>(() => box.Value = 101);
            Assert.Equal(50m, box.Value);

            var combo = Ready(new InputComboBox());
            // Zero drop-down items is refused.
            Assert.Throws<ArgumentOutOfRangeException>(() => combo.MaxDropDownItems = 0);

            var track = Ready(new InputTrackBar());
            Assert.Throws<ArgumentOutOfRangeException>(() => track.StepFrequency = 0);
            // The refused 0 leaves the step frequency at 1.
            Assert.Equal(1, track.StepFrequency);
        }
    }

    public class AcceleratorTests
    {
        [Fact]
        public void Accelerator_IsTheCharacterAfterASingleAmpersand()
        {
            // A single & marks the next character, which is returned upper-case even though the
            // text has a lowercase v.
            Assert.Equal('V', InputUtil.GetAccelerator("Sa&ve"));
            // && is an escaped ampersand, so no accelerator is found and char.MinValue signals
            // none.
            Assert.Equal(char.MinValue, InputUtil.GetAccelerator("Salt && Pepper"));
            // After the && pair is skipped, the later single & marks P.
            Assert.Equal('P', InputUtil.GetAccelerator("Salt && &Pepper"));
        }

        [Fact]
        public void AddAccelerator_TakesAFreeWordStart_AndKeepsAnExistingOne()
        {
            var table = new InputUtil.AcceleratorTable();
            // Marking 's' as taken makes AddAccelerator skip the S of Save and take the next word
            // start, f.
            table['s'] = null;
            Assert.Equal("Save &file", InputUtil.AddAccelerator("Save file", false, table));
            // Text that already carries an accelerator comes back unchanged.
            Assert.Equal("Sa&ve", InputUtil.AddAccelerator("Sa&ve", false, table));
            // With the markup flag set, tags and entities such as &amp; are not taken as
            // accelerators, and & goes before N inside the tag.
            Assert.Equal("<b>&Name</b> &amp; more", InputUtil.AddAccelerator("<b>Name</b> &amp; more", true, table));
        }
    }
}
