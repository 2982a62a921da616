/*
 * Tests for standard and hex numeric formats, data navigator buttons bound to a list, and an XML
 * round trip of a split button with its child items. They reuse the base class for the invariant
 * culture and the Ready step.
 */
using System;
using System.ComponentModel;
using System.Text;
using System.Windows.Forms;
using System.Xml;
using C1.Win.C1InputPanel;
using Xunit;

namespace C1InputPanel.Tests
{
    public class NumberFormatTests : ComponentTestBase
    {
        static InputNumericBox Box(string format)
        {
            return Ready(new InputNumericBox { Minimum = -100000, Maximum = 100000, Format = format });
        }

        [Fact]
        public void StandardFormats_FollowTheCulturePatterns()
        {
            // Invariant culture: currency negative pattern 0 is "($n)", the exponent keeps two digits.
            var box = Box("C");
            box.Value = -1234.5m;
            Assert.Equal("(\u00a41,234.50)", box.Text);

            box = Box("E2");
            box.Value = -0.000123m;
            // E2 keeps two mantissa decimals: 0.000123 is 1.23 times ten to the -4, written with
            // two exponent digits as E-04.
            Assert.Equal("-1.23E-04", box.Text);
        }

        [Fact]
        public void HexFormat_ShowsAndReadsHexDigits()
        {
            var box = Box("X4");
            // X4 pads 255, which is FF in hex, to four digits.
            box.Value = 255;
            Assert.Equal("00FF", box.Text);
            // Typed text is read as hex: 1A is 16 + 10 = 26.
            box.Text = "1A";
            Assert.Equal(26m, box.Value);
        }
    }

    public class DataNavigatorTests : ComponentTestBase
    {
        static InputDataNavigator Navigator(BindingList<string> list)
        {
            var nav = new InputDataNavigator();
            ((IBindableComponent)nav).BindingContext = new BindingContext();
            nav.SetDataBinding(list, string.Empty);
            return nav;
        }

        [Fact]
        public void ButtonClick_RunsTheAction_UnlessHandled()
        {
            var nav = Navigator(new BindingList<string> { "a", "b", "c" });
            // MoveLast on three items moves to index 2.
            nav.RaiseButtonClick(InputNavigatorButton.MoveLast);
            Assert.Equal(2, nav.Position);

            // Only MoveFirst is marked handled, so that click leaves the position at 2, while
            // MovePrevious still runs and moves to 1.
            nav.ButtonClick += (s, e) => e.Handled = e.Button == InputNavigatorButton.MoveFirst;
            nav.RaiseButtonClick(InputNavigatorButton.MoveFirst);
            Assert.Equal(2, nav.Position);
            nav.RaiseButtonClick(InputNavigatorButton.MovePrevious);
            Assert.Equal(1, nav.Position);
        }

        [Fact]
        public void Delete_IsSkippedWhenConfirmDeleteCancels()
        {
            var list = new BindingList<string> { "a", "b" };
            var nav = Navigator(list);
            // Cancelling ConfirmDelete leaves both items in the list.
            nav.ConfirmDelete += (s, e) => e.Cancel = true;
            nav.RaiseButtonClick(InputNavigatorButton.Delete);
            Assert.Equal(2, list.Count);
        }
    }

    public class SplitButtonXmlTests : ComponentTestBase
    {
        [Fact]
        public void SplitButton_RoundTripsAsSplitButtonWithItsItems()
        {
            // Ready is not used here, because the test checks only the text and the items.
            var split = new InputSplitButton { Text = "Go" };
            split.Items.Add(new InputButton { Text = "One" });
            split.Items.Add(new InputSeparator());

            var sb = new StringBuilder();
            using (var writer = XmlWriter.Create(sb, new XmlWriterSettings { OmitXmlDeclaration = true }))
                split.Save(writer);
            var doc = new XmlDocument();
            doc.LoadXml(sb.ToString());

            // Create builds the component from the element, and Load then fills its text and
            // items.
            InputComponent copy = InputComponent.Create(doc.DocumentElement, null);
            copy.Load(doc.DocumentElement);
            var loaded = Assert.IsType<InputSplitButton>(copy);
            Assert.Equal("Go", loaded.Text);
            Assert.Equal(2, loaded.Items.Count);
            // The separator keeps both its type and its place as the second item.
            Assert.IsType<InputSeparator>(loaded.Items[1]);
        }
    }
}
