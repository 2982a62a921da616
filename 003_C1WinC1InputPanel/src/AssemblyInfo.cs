// The tests of tests/C1InputPanel.Tests reach the components' internal logic (formats, XML, accelerators)
// without a panel, since the panel itself stops at its licence check.
[assembly: System.Runtime.CompilerServices.InternalsVisibleTo("C1InputPanel.Tests")]
