using System;
using System.ComponentModel;
using System.Drawing;
using System.Windows.Forms;
using C1.Win.C1InputPanel;

namespace C1InputPanelExample
{
    /// <summary>
    /// A small order form: an input panel with a label, a text box, a numeric box and a button.
    /// The panel's constructor runs the licence check; this build has no licence, so the check
    /// refuses the panel and the example reports that and ends.
    /// </summary>
    internal static class Program
    {
        [STAThread]
        private static int Main()
        {
            Application.EnableVisualStyles();
            try
            {
                using (Form form = CreateForm())
                {
                    Application.Run(form);
                }
            }
            catch (LicenseException ex)
            {
                Console.WriteLine("C1InputPanel refused by its licence check: " + ex.Message);
            }
            return 0;
        }

        private static Form CreateForm()
        {
            Form form = new Form { Text = "Order", ClientSize = new Size(320, 160) };

            C1InputPanel panel = new C1InputPanel { Dock = DockStyle.Fill };
            InputLabel label = new InputLabel { Text = "Customer:" };
            InputTextBox customer = new InputTextBox { Width = 180 };
            InputLabel quantityLabel = new InputLabel { Text = "Quantity:" };
            InputNumericBox quantity = new InputNumericBox { Minimum = 1, Maximum = 999, Value = 1 };
            InputButton order = new InputButton { Text = "&Order" };
            order.Click += (s, e) => MessageBox.Show(form, customer.Text + " ordered " + quantity.Value + ".");

            panel.Items.Add(label);
            panel.Items.Add(customer);
            panel.Items.Add(quantityLabel);
            panel.Items.Add(quantity);
            panel.Items.Add(order);
            form.Controls.Add(panel);
            return form;
        }
    }
}
